/*
 * Manages user accounts that exist both in the local database and on a remote auth server reached
 * through ServerAuthClient. Methods trim and lower-case email input before comparing it. Sign-in
 * asks the server first and falls back to the locally stored salted hash when the server cannot be
 * reached. Each successful server sign-in rewrites that hash, so offline sign-in accepts the
 * latest password. Profile pictures are copied or downloaded into one app-data folder under unique
 * names, and the previous file is deleted once its replacement is recorded.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Threading.Tasks;
using Microsoft.EntityFrameworkCore;
using TaskManager.Data;
using TaskManager.Models;

namespace TaskManager.Services;

public class AuthService
{
    /// <summary>
    /// Avatar files sit under the roaming application-data folder and are named from the user id
    /// plus a fresh GUID, so a new picture never overwrites the one it replaces.
    /// </summary>
    private static readonly string AvatarsDirectory = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TaskManager", "avatars");
    /// <summary>
    /// A single static client serves every avatar download; the 20-second timeout bounds how long a
    /// sign-in can wait on the picture, since LoginAsync awaits the refresh.
    /// </summary>
    private static readonly HttpClient AvatarDownloadClient = new() { Timeout = TimeSpan.FromSeconds(20) };

    private readonly AppDbContext _db;
    private readonly ServerAuthClient _serverAuth;

    public AuthService(AppDbContext db, ServerAuthClient serverAuth)
    {
        _db = db;
        _serverAuth = serverAuth;
    }

    /// <summary>
    /// Checks run in order: name, email shape, password length, local duplicate, server duplicate.
    /// The server account is created before the local row, and the returned token is stored without
    /// being checked.
    /// </summary>
    public async Task<AuthResult> RegisterAsync(string name, string email, string password, string? sourcePicturePath)
    {
        email = email.Trim().ToLowerInvariant();

        if (string.IsNullOrWhiteSpace(name)) return AuthResult.Fail("الرجاء إدخال الاسم");
        if (string.IsNullOrWhiteSpace(email) || !email.Contains('@')) return AuthResult.Fail("البريد الإلكتروني غير صالح");
        if (password.Length < 6) return AuthResult.Fail("كلمة المرور يجب أن تكون 6 أحرف على الأقل");

        if (await _db.Users.AnyAsync(u => u.Email == email)) return AuthResult.Fail("يوجد حساب مسجل بهذا البريد الإلكتروني بالفعل");

        // A null answer from the server counts the same as "not taken".
        if (await EmailExistsOnServerAsync(email)) return AuthResult.Fail("يوجد حساب مسجل بهذا البريد الإلكتروني بالفعل");

        var serverToken = await _serverAuth.RegisterVerifiedAsync(email, password, name.Trim());

        var (hash, salt) = PasswordHasher.Hash(password);
        var user = new User
        {
            Name = name.Trim(),
            Email = email,
            PasswordHash = hash,
            PasswordSalt = salt,
            ServerAccessToken = serverToken
        };
        _db.Users.Add(user);
        await _db.SaveChangesResilientlyAsync();

        // The picture is handled after the first save because its file name uses user.Id, which
        // that save fills in; a second save then records the path.
        if (!string.IsNullOrWhiteSpace(sourcePicturePath) && File.Exists(sourcePicturePath))
        {
            user.ProfilePicturePath = SaveAvatar(user.Id, sourcePicturePath, user.ProfilePicturePath);
            await _db.SaveChangesResilientlyAsync();
        }

        return AuthResult.Ok(user);
    }

    public User? GetUserById(int id) => _db.Users.Find(id);

    public async Task<bool> EmailExistsAsync(string email)
    {
        email = email.Trim().ToLowerInvariant();
        return await _db.Users.AnyAsync(u => u.Email == email);
    }

    public async Task<bool> EmailExistsOnServerAsync(string email)
    {
        var exists = await _serverAuth.CheckEmailExistsAsync(email.Trim().ToLowerInvariant());
        // Collapses the nullable answer: both false and null give false.
        return exists == true;
    }

    /// <summary>
    /// Changes only the local hash; the server password is left as it was.
    /// </summary>
    public async Task<AuthResult> ResetPasswordAsync(string email, string newPassword)
    {
        email = email.Trim().ToLowerInvariant();

        if (newPassword.Length < 6) return AuthResult.Fail("كلمة المرور يجب أن تكون 6 أحرف على الأقل");

        var user = await _db.Users.FirstOrDefaultAsync(u => u.Email == email);
        if (user == null) return AuthResult.Fail("لا يوجد حساب مسجل بهذا البريد الإلكتروني");

        var (hash, salt) = PasswordHasher.Hash(newPassword);
        user.PasswordHash = hash;
        user.PasswordSalt = salt;
        await _db.SaveChangesResilientlyAsync();

        return AuthResult.Ok(user);
    }

    public Task<bool> HasServerAccountAsync(string email) => EmailExistsOnServerAsync(email);

    public Task<bool> RequestServerRecoveryAsync(string email)
        => _serverAuth.RequestRecoveryAsync(email.Trim().ToLowerInvariant());

    public Task<string?> VerifyServerRecoveryAsync(string email, string code)
        => _serverAuth.VerifyRecoveryAsync(email.Trim().ToLowerInvariant(), code);

    /// <summary>
    /// Expects a token from VerifyServerRecoveryAsync. The server password update is awaited before
    /// any local change, and its result is not inspected.
    /// </summary>
    public async Task<AuthResult> CompleteServerRecoveryAsync(string email, string recoveryAccessToken, string newPassword)
    {
        email = email.Trim().ToLowerInvariant();

        if (newPassword.Length < 6) return AuthResult.Fail("كلمة المرور يجب أن تكون 6 أحرف على الأقل");

        await _serverAuth.UpdatePasswordAsync(recoveryAccessToken, newPassword);

        var (hash, salt) = PasswordHasher.Hash(newPassword);
        var user = await _db.Users.FirstOrDefaultAsync(u => u.Email == email);
        // With no local row, a new user is created with the email standing in as the display name,
        // because no name is available here.
        if (user == null)
        {
            // يُسجَّل تلقائياً بعد تغيير كلمة المرور من نسيان كلمة المرور على الخادم
            // فقط (الحساب كان موجوداً على الخادم لكن ليس على هذا الجهاز).
            user = new User
            {
                Name = email,
                Email = email,
                PasswordHash = hash,
                PasswordSalt = salt,
                ServerAccessToken = recoveryAccessToken
            };
            _db.Users.Add(user);
        }
        else
        {
            user.PasswordHash = hash;
            user.PasswordSalt = salt;
            user.ServerAccessToken = recoveryAccessToken;
        }
        await _db.SaveChangesResilientlyAsync();

        return AuthResult.Ok(user);
    }

    public async Task<AuthResult> LoginAsync(string email, string password)
    {
        email = email.Trim().ToLowerInvariant();

        // The server is asked first; the outcome decides whether the local hash is rewritten, used
        // for verification, or migrated.
        var (outcome, serverName, accessToken, avatarUrl) = await _serverAuth.LoginAsync(email, password);

        switch (outcome)
        {
            case ServerAuthClient.LoginOutcome.Success:
                {
                    // Hashing the password the server just accepted keeps the NetworkError branch
                    // able to verify the same password later.
                    var (hash, salt) = PasswordHasher.Hash(password);
                    var user = await _db.Users.FirstOrDefaultAsync(u => u.Email == email);
                    if (user == null)
                    {
                        user = new User
                        {
                            Name = serverName ?? email,
                            Email = email,
                            PasswordHash = hash,
                            PasswordSalt = salt,
                            ServerAccessToken = accessToken
                        };
                        _db.Users.Add(user);
                    }
                    else
                    {
                        user.PasswordHash = hash;
                        user.PasswordSalt = salt;
                        user.ServerAccessToken = accessToken;
                    }
                    await _db.SaveChangesResilientlyAsync();
                    // The profile the server keeps (name and picture) comes along with the sign-in.
                    await RefreshProfileFromServerAsync(user.Id, serverName, avatarUrl);
                    return AuthResult.Ok(user);
                }

            case ServerAuthClient.LoginOutcome.InvalidPassword:
                return AuthResult.Fail("البريد الإلكتروني أو كلمة المرور غير صحيحة");

            case ServerAuthClient.LoginOutcome.Unverified:
                return AuthResult.Fail("الحساب غير مُفعّل بعد، يرجى التواصل مع الدعم");

            case ServerAuthClient.LoginOutcome.NotFound:
                // الحساب غير موجود على الخادم، وقد يكون مُسجَّلاً محلياً قبل ترحيله.
                {
                    // The local password must match before anything goes to the server; the token
                    // from RegisterVerifiedAsync may be null and is stored as is.
                    var user = await _db.Users.FirstOrDefaultAsync(u => u.Email == email);
                    if (user != null && PasswordHasher.Verify(password, user.PasswordHash, user.PasswordSalt))
                    {
                        user.ServerAccessToken = await _serverAuth.RegisterVerifiedAsync(email, password, user.Name);
                        await _db.SaveChangesResilientlyAsync();
                        return AuthResult.Ok(user);
                    }
                    return AuthResult.Fail("البريد الإلكتروني أو كلمة المرور غير صحيحة");
                }

            // NetworkError and any unlisted outcome fall back to verifying against the local hash
            // only.
            case ServerAuthClient.LoginOutcome.NetworkError:
            default:
                {
                    var user = await _db.Users.FirstOrDefaultAsync(u => u.Email == email);
                    if (user == null || !PasswordHasher.Verify(password, user.PasswordHash, user.PasswordSalt))
                        return AuthResult.Fail("البريد الإلكتروني أو كلمة المرور غير صحيحة");
                    return AuthResult.Ok(user);
                }
        }
    }

    /// <summary>
    /// Does nothing when the user already has a token or no password is given. If the email already
    /// exists on the server, the token is not linked and the method returns. A null token from
    /// registration also leaves the user unchanged.
    /// </summary>
    public async Task EnsureMigratedAsync(User user, string password)
    {
        if (!string.IsNullOrEmpty(user.ServerAccessToken) || string.IsNullOrEmpty(password)) return;

        if (await EmailExistsOnServerAsync(user.Email))
            return;

        var token = await _serverAuth.RegisterVerifiedAsync(user.Email, password, user.Name);
        if (token == null) return;

        user.ServerAccessToken = token;
        await _db.SaveChangesResilientlyAsync();
    }

    public async Task<AuthResult> ChangeEmailAsync(User user, string newEmail)
    {
        newEmail = newEmail.Trim().ToLowerInvariant();

        // The user's own row is excluded, so only other local accounts block the change.
        if (await _db.Users.AnyAsync(u => u.Email == newEmail && u.Id != user.Id))
            return AuthResult.Fail("هذا البريد مستخدم من قبل حساب آخر");

        if (await EmailExistsOnServerAsync(newEmail))
            return AuthResult.Fail("هذا البريد مستخدم من قبل حساب آخر");

        // Users without a token change their email locally only.
        if (!string.IsNullOrEmpty(user.ServerAccessToken))
            await _serverAuth.UpdateEmailAsync(user.ServerAccessToken, newEmail);

        user.Email = newEmail;
        user.IsEmailVerified = true;
        _db.AttachEdited(user);
        await _db.SaveChangesResilientlyAsync();
        return AuthResult.Ok(user);
    }

    /// <summary>
    /// The name and picture are saved locally first. With a token, the name is then sent to the
    /// server, and the picture file is uploaded whenever one exists on disk, even if it was not
    /// changed in this call.
    /// </summary>
    public async Task UpdateProfileAsync(User user, string name, string? sourcePicturePath)
    {
        var trimmedName = name.Trim();
        user.Name = trimmedName;
        if (!string.IsNullOrWhiteSpace(sourcePicturePath) && File.Exists(sourcePicturePath))
            user.ProfilePicturePath = SaveAvatar(user.Id, sourcePicturePath, user.ProfilePicturePath);
        _db.AttachEdited(user);
        await _db.SaveChangesResilientlyAsync();

        if (!string.IsNullOrEmpty(user.ServerAccessToken))
        {
            await _serverAuth.UpdateNameAsync(user.ServerAccessToken, trimmedName);
            if (!string.IsNullOrWhiteSpace(user.ProfilePicturePath) && File.Exists(user.ProfilePicturePath))
            {
                await _serverAuth.UploadAvatarAsync(user.ServerAccessToken, user.ProfilePicturePath);
            }
        }
    }

    public async Task DeleteAccountAsync(User user)
    {
        var userId = user.Id;
        // Subtasks link to tasks by TaskItemId rather than by user, so the task ids are collected
        // first and the subtasks deleted before their tasks. ExecuteDeleteAsync runs each delete
        // against the database straight away, outside the final SaveChanges.
        var taskIds = await _db.Tasks.Where(t => t.UserId == userId).Select(t => t.Id).ToListAsync();
        await _db.SubTasks.Where(s => taskIds.Contains(s.TaskItemId)).ExecuteDeleteAsync();
        await _db.Tasks.Where(t => t.UserId == userId).ExecuteDeleteAsync();
        await _db.Projects.Where(p => p.UserId == userId).ExecuteDeleteAsync();
        await _db.Folders.Where(f => f.UserId == userId).ExecuteDeleteAsync();
        await _db.StickyNotes.Where(n => n.UserId == userId).ExecuteDeleteAsync();
        await _db.Appointments.Where(a => a.UserId == userId).ExecuteDeleteAsync();
        await _db.AiConversations.Where(c => c.UserId == userId).ExecuteDeleteAsync();
        await _db.TimeEntries.Where(t => t.UserId == userId).ExecuteDeleteAsync();
        await _db.PausedTimeSessions.Where(p => p.UserId == userId).ExecuteDeleteAsync();
        await _db.FolderFiles.Where(f => f.UserId == userId).ExecuteDeleteAsync();
        // Removes the user's file-store folder recursively; any error, such as a missing folder,
        // is ignored.
        try { Directory.Delete(FileStore.DirFor(userId), true); } catch { }

        if (!string.IsNullOrWhiteSpace(user.ProfilePicturePath) && File.Exists(user.ProfilePicturePath))
        {
            try { File.Delete(user.ProfilePicturePath); } catch { }
        }

        _db.Users.Remove(user);
        await _db.SaveChangesResilientlyAsync();
    }

    /// <summary>
    /// Returns null when the id has no user. A blank name keeps the current one. If the download or
    /// write fails, the picture is left unchanged but the name is still saved.
    /// </summary>
    public async Task<(string name, string? avatarPath)?> RefreshProfileFromServerAsync(int userId, string? name, string? avatarUrl)
    {
        var user = await _db.Users.FindAsync(userId);
        if (user == null) return null;

        if (!string.IsNullOrWhiteSpace(name)) user.Name = name;

        if (!string.IsNullOrWhiteSpace(avatarUrl))
        {
            try
            {
                var bytes = await AvatarDownloadClient.GetByteArrayAsync(avatarUrl);
                // The extension comes from the URL path alone, so "…/pic.png?v=2" yields ".png"; a
                // path without one gets ".jpg".
                var ext = Path.GetExtension(new Uri(avatarUrl).AbsolutePath);
                if (string.IsNullOrWhiteSpace(ext)) ext = ".jpg";

                Directory.CreateDirectory(AvatarsDirectory);
                var destination = Path.Combine(AvatarsDirectory, $"{userId}_{Guid.NewGuid():N}{ext}");
                await File.WriteAllBytesAsync(destination, bytes);

                var previous = user.ProfilePicturePath;
                user.ProfilePicturePath = destination;

                // The old file is deleted only after the new one is written and recorded, so a
                // failed delete leaves an orphan file rather than a missing picture.
                if (!string.IsNullOrWhiteSpace(previous) && File.Exists(previous) && previous != destination)
                {
                    try { File.Delete(previous); } catch { }
                }
            }
            catch
            {
                // نتجاهل فشل تحميل الصورة — الاسم يُحدّث على أي حال
            }
        }

        await _db.SaveChangesResilientlyAsync();
        return (user.Name, user.ProfilePicturePath);
    }

    /// <summary>
    /// Keeps the source file's extension, even if it is empty. File.Copy failures propagate to the
    /// caller, while failure to delete the previous file is ignored.
    /// </summary>
    private static string SaveAvatar(int userId, string sourcePath, string? previousPath)
    {
        Directory.CreateDirectory(AvatarsDirectory);
        var extension = Path.GetExtension(sourcePath);
        var destination = Path.Combine(AvatarsDirectory, $"{userId}_{Guid.NewGuid():N}{extension}");
        File.Copy(sourcePath, destination);

        if (!string.IsNullOrWhiteSpace(previousPath) && File.Exists(previousPath) && previousPath != destination)
        {
            try { File.Delete(previousPath); } catch { }
        }

        return destination;
    }
}
