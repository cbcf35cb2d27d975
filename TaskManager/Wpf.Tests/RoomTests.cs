/*
 * Covers room membership and room sharing between two accounts registered on the test server. Each
 * account lives in its own AppHarness, built after the previous one has signed up. RoomSyncService
 * calls report a RoomCallOutcome, and the tests walk it through joining, leaving, rejoining,
 * listing and removal, plus the sign-in requirement. GroupSyncService turns a local project or
 * task into a DTO with ToDto and pushes it to a room. ApplyTo copies a fetched DTO onto a blank
 * entity on the other member's side.
 */
using TaskManager.Models;
using TaskManager.Services;
using Xunit;

namespace TaskManager.Wpf.Tests;

/// <summary>
/// Two members, each with the app's services and an account on the stand-in: RoomSyncService for
/// the room itself, GroupSyncService for what is shared in it. RoomMembershipService (a
/// DispatcherTimer) can't be built here; its calls are RoomSyncService's. Each member's harness is
/// built after the one before has signed up, as the database path is process-wide.
/// </summary>
[Collection("Server")]
public class RoomTests
{
    /// <summary>
    /// Each call makes a new eight-character code, keeping rooms apart on a server whose state
    /// outlives each test.
    /// </summary>
    private static string NewRoomCode() => Guid.NewGuid().ToString("N")[..8].ToUpperInvariant();

    [Fact]
    public async Task JoinStatusLeaveMembersAndRemoval()
    {
        using var owner = new AppHarness(userName: null);
        await ServerFixture.SignUpAsync(owner, "ريم");
        using var member = new AppHarness(userName: null);
        await ServerFixture.SignUpAsync(member, "خالد");
        var ownerRooms = owner.Get<RoomSyncService>();
        var memberRooms = member.Get<RoomSyncService>();
        var room = NewRoomCode();

        // The first account to join a code is reported as its owner. The other account gets
        // NotMember until it joins too.
        var (outcome, status) = await ownerRooms.JoinAsync(room);
        Assert.Equal(RoomCallOutcome.Success, outcome);
        Assert.Equal((true, "ريم"), (status!.IsOwner, status.OwnerName));
        Assert.Equal(RoomCallOutcome.NotMember, (await memberRooms.StatusAsync(room)).Outcome);

        (outcome, status) = await memberRooms.JoinAsync(room);
        Assert.Equal(RoomCallOutcome.Success, outcome);
        Assert.Equal((false, "ريم"), (status!.IsOwner, status.OwnerName));
        // A guest who leaves is no longer a member, and may join again.
        Assert.True(await memberRooms.LeaveAsync(room));
        Assert.Equal(RoomCallOutcome.NotMember, (await memberRooms.StatusAsync(room)).Outcome);
        await memberRooms.JoinAsync(room);

        // The owner's member list holds only the guest, once, even after he left and joined again.
        var listed = Assert.Single(await ownerRooms.GetMembersAsync(room));
        Assert.Equal("خالد", listed.Name);

        // Removal is not leaving: a removed member gets Removed from both status and join, so
        // unlike a guest who left, he cannot come back.
        Assert.True(await ownerRooms.RemoveMemberAsync(room, listed.Id));
        Assert.Equal(RoomCallOutcome.Removed, (await memberRooms.StatusAsync(room)).Outcome);
        Assert.Equal(RoomCallOutcome.Removed, (await memberRooms.JoinAsync(room)).Outcome);
    }

    [Fact]
    public async Task WithoutAServerAccountRoomCallsAskForASignIn()
    {
        using var app = new AppHarness();
        // This harness never signs up on the server, so the join returns LoginRequired instead of
        // reaching the room.
        Assert.Equal(RoomCallOutcome.LoginRequired, (await app.Get<RoomSyncService>().JoinAsync(NewRoomCode())).Outcome);
    }

    [Fact]
    public async Task ATaskAndAProjectSharedInARoomAreReadByAnotherMember()
    {
        using var owner = new AppHarness(userName: null);
        await ServerFixture.SignUpAsync(owner, "ريم");
        using var member = new AppHarness(userName: null);
        await ServerFixture.SignUpAsync(member, "خالد");
        var room = NewRoomCode();
        await owner.Get<RoomSyncService>().JoinAsync(room);
        await member.Get<RoomSyncService>().JoinAsync(room);
        // RemoteId is set by hand because the shared copies carry it and the delete below
        // addresses the task by it.
        var project = new Project { Name = "الإطلاق", Description = "المرحلة الأولى", Color = "#F59E0B", Deadline = new DateTime(2030, 5, 1), RemoteId = Guid.NewGuid().ToString() };
        var task = new TaskItem
        {
            Title = "كتابة الخطة", Description = "مسودة أولى", DueDate = new DateTime(2030, 4, 1, 9, 30, 0),
            Priority = TaskPriority.High, Status = TaskState.InProgress, Project = project, RemoteId = Guid.NewGuid().ToString()
        };
        var sharing = owner.Get<GroupSyncService>();
        await sharing.PushProjectAsync(GroupSyncService.ToDto(project, room, "ريم"));
        await sharing.PushTaskAsync(GroupSyncService.ToDto(task, room, "ريم"));

        var reading = member.Get<GroupSyncService>();
        var readProject = new Project { Id = 0 };
        // ApplyTo fills an entity with Id 0 from the fetched DTO. The checks show the sharer's
        // name landing in OwnerName (and in LastEditedBy for the task), and the task's project
        // coming back as a Project with its name.
        GroupSyncService.ApplyTo(Assert.Single(await reading.GetProjectsAsync(room)), readProject);
        Assert.Equal((project.RemoteId, "ريم", "الإطلاق", "المرحلة الأولى", "#F59E0B", project.Deadline),
            (readProject.RemoteId, readProject.OwnerName, readProject.Name, readProject.Description, readProject.Color, readProject.Deadline));
        var ghost = new TaskItem { Id = 0 };
        GroupSyncService.ApplyTo(Assert.Single(await reading.GetTasksAsync(room)), ghost);
        Assert.Equal((task.RemoteId, "ريم", "ريم", "كتابة الخطة", "مسودة أولى", task.DueDate, TaskPriority.High, TaskState.InProgress, "الإطلاق"),
            (ghost.RemoteId, ghost.OwnerName, ghost.LastEditedBy, ghost.Title, ghost.Description, ghost.DueDate, ghost.Priority, ghost.Status, ghost.Project?.Name));
        // A code nobody shared into returns no tasks, so reads stay inside the given room.
        Assert.Empty(await reading.GetTasksAsync(NewRoomCode()));

        // Deleting by RemoteId removes the task for the other member as well.
        await sharing.DeleteTaskAsync(task.RemoteId!);
        Assert.Empty(await reading.GetTasksAsync(room));
    }
}
