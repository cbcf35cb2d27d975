/*
 * Declares every Ninject binding the composition root's kernel loads: message adapters,
 * presenters, document factories, application services, repositories and agents. Most are
 * singletons; the presenters and the confirming message dispatcher are transient, so each resolve
 * yields a new object. The event store, domain handlers and dispatcher are built by Agents factory
 * methods that pull the error and log agents from the kernel, so the host must bind those before
 * any of these is first resolved. Three agent bindings carry metadata that sets them apart.
 */
namespace TaskManager;

using AgentModel;
using AgentModel.Contract;
using AgentModel.Implementations;
using Ninject;
using Ninject.Modules;
using TaskManager.DAL;
using TaskManager.Infrastructure.Adapters;
using TaskManager.Infrastructure.Adapters.PresenterManagers;
using Application;
using TaskManager.Infrastructure.Details;
using TargetParser;

internal class InjectModule : NinjectModule
{
    public override void Load()
    {
        // This key labels the three agent bindings below, each with its own InjectingAgentType
        // value, so bindings that share IAgent and IReplyAgent can be told apart by metadata.
        var injectBinding = typeof(InjectAgentAttribute).FullName!;
        Bind<TaskMessageAdapter>().ToSelf().InSingletonScope();
        Bind<TaskManagerMessageAdapter>().ToSelf().InSingletonScope();

        // Transient scope: each resolve creates a new presenter.
        Bind<TaskManagerPresenter>().ToSelf().InTransientScope();
        Bind<TaskPresenter>().ToSelf().InTransientScope();

        Bind<TaskDocumentFactory>().ToSelf().InSingletonScope();
        Bind<TaskManagerDocumentFactory>().ToSelf().InSingletonScope();

        Bind<IAddNewTaskService>().To<AddNewTaskService>().InSingletonScope();
        Bind<IAddNewProgramServiceFactory>().To<AddNewProgramServiceFactory>().InSingletonScope();
        Bind<IAddNewTaskManagerService>().To<AddNewTaskManagerService>().InSingletonScope();
        Bind<IResetAllService>().To<ResetAllService>().InSingletonScope();
        Bind<IOpenTaskManagerService>().To<OpenTaskManagerInEditorService>().InSingletonScope();
        Bind<IOpenTaskInEditorService>().To<OpenTaskInEditorService>().InSingletonScope();
        Bind<AddTaskToManagerSaga.IAddTaskToManagerServiceFactory>().To<AddTaskToManagerSaga.AddTaskToManagerServiceFactory>().InSingletonScope();
        Bind<ILinkProgramsToTaskService>().To<LinkProgramsToTaskService>().InSingletonScope();
        Bind<ISaveTaskOrchestratorFactory>().To<SaveTaskOrchestratorFactory>().InSingletonScope();
        Bind<IRenameTaskService>().To<RenameTaskService>().InSingletonScope();

        // The three repositories are singletons, so every consumer in this kernel shares one
        // instance per aggregate type.
        Bind<IRepositoryAgent<Application.Domain.Task.TaskAggregate>>().To<TaskRepository>().InSingletonScope();
        Bind<IRepositoryAgent<Application.Domain.TaskManager>>().To<TaskManagerRepository>().InSingletonScope();
        Bind<IRepositoryAgent<Application.Domain.Program.Program>>().To<ProgramRepository>().InSingletonScope();

        // ToMethod combined with singleton scope runs the factory only on first resolve, so one
        // event store, with one worker, is started per kernel.
        Bind<IEventStore>().ToMethod(c =>
                Agents.StartEventStore(c.Kernel.Get<IAgent<Exception>>(), c.Kernel.Get<IAgent<LogMessage>>(), numberOfWorkers: 1))
            .InSingletonScope();

        Bind<IDomainHandlers>().ToMethod(c =>
                Agents.StartDomainHandlers(
                    c.Kernel.Get<IAgent<Exception>>(),
                    c.Kernel.Get<IAgent<LogMessage>>()))
            .InSingletonScope();

        // One binding covers three services, so a request for IAgent, IReplyAgent or the concrete
        // manager type returns the same singleton.
        Bind<IAgent, IReplyAgent, TaskPresenterManager>().To<TaskPresenterManager>().InSingletonScope().WithMetadata(injectBinding, InjectingAgentType.Main);
        Bind<IAgent, IReplyAgent, TaskManagerPresenterManager>().To<TaskManagerPresenterManager>().InSingletonScope().WithMetadata(injectBinding, InjectingAgentType.Manager);

        // Transient scope starts a fresh dispatcher on every resolve; each one is given a 7000 ms
        // wait and a null task scheduler.
        Bind<IMessageDispatcherWithConfirmation>().ToMethod(c =>
                Agents.StartMessageDispatcherWithConfirmation(
                    c.Kernel.Get<IAgent<Exception>>(),
                    c.Kernel.Get<IAgent<LogMessage>>(),
                    waitingTimInMs: 7000,
                    taskScheduler: null))
            .InTransientScope();

        // Unlike the two presenter managers, TaskSerializer is bound only as IAgent and
        // IReplyAgent, never as its own type.
        Bind<IAgent, IReplyAgent>().To<TaskSerializer>().InSingletonScope().WithMetadata(injectBinding, InjectingAgentType.Serializer);

        Bind<IRemoveTaskService>().To<RemoveTaskService>().InSingletonScope();

        Bind<IRemoveProgramOrchestratorFactory>().To<RemoveProgramOrchestratorFactory>().InSingletonScope();
        Bind<IRenameProgramOrchestratorFactory>().To<RenameProgramOrchestratorFactory>().InSingletonScope();

        Bind<IOpenTaskFromFileService>().To<OpenTaskFromFileService>().InSingletonScope();
        Bind<ITargetParser>().To<Parser>().InSingletonScope();
        Bind<IFileSystemService>().To<FileSystemService>().InSingletonScope();
        Bind<IBuildTaskService>().To<BuildTaskService>().InSingletonScope();
        Bind<IChangeTaskParameterOrchestratorFactory>().To<ChangeTaskParameterOrchestratorFactory>().InSingletonScope();
        Bind<IRollbackTaskOrchestratorFactory>().To<RollbackTaskOrchestratorFactory>().InSingletonScope();
        Bind<IUnlinkProgramFromTaskService>().To<UnlinkProgramFromTaskService>().InSingletonScope();
        Bind<IVerifyTaskOrchestratorFactory>().To<VerifyTaskOrchestratorFactory>().InSingletonScope();
    }
}
