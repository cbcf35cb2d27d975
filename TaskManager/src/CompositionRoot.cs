/*
 * Builds the plugin's object graph and hands the host its entry points. A Ninject kernel loaded
 * with InjectModule receives the four host-supplied services as constants. The two message
 * adapters and the two document factories are then resolved once and kept in fields.
 * GetMessageConsumersV2 and GetDocumentFactoryV2 yield those stored instances. The constructor
 * also installs a view locator that maps presenter type names to view type names, and adds a
 * TreeDataGrid theme to the running application's styles when one exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Avalonia.Controls.Templates;
using TaskManager.Infrastructure.Adapters;
using TaskManager.Infrastructure.Details.Views;
using AgentModel.Contract;
using EditorModule.MessageSystem;
using TaskManager.Application;
using Ninject;
using Ninject.Parameters;
using Avalonia;
using Avalonia.Markup.Xaml.Styling;

namespace TaskManager;

public class CompositionRoot : PluginCompositionRoot
{
    private readonly TaskMessageAdapter _taskMessageAdapter;
    private readonly TaskManagerMessageAdapter _taskManagerMessageAdapter;
    private readonly TaskDocumentFactory _taskDocumentFactory;
    private readonly TaskManagerDocumentFactory _taskManagerDocumentFactory;

    public CompositionRoot(
        IAgent<Exception> errorHandler,
        IAgent<LogMessage> logAgent,
        IEventHandler eventHandler,
        IUserScenarioCoordinator scenarioCoordinator)
    {
        // The kernel is only a local; everything the host needs is resolved inside this
        // constructor, so the host bindings below must be registered before the Get calls.
        var kernel = new StandardKernel(new InjectModule());
        kernel.Bind<IAgent<LogMessage>>().ToConstant(logAgent).InSingletonScope();
        kernel.Bind<IAgent<Exception>>().ToConstant(errorHandler).InSingletonScope();
        kernel.Bind<IEventHandler>().ToConstant(eventHandler).InSingletonScope();
        kernel.Bind<IUserScenarioCoordinator>().ToConstant(scenarioCoordinator).InSingletonScope();

        // Resolving eagerly means a missing binding fails construction of the plugin. Since
        // InjectModule binds these types in singleton scope, the stored instances are the ones
        // injected elsewhere in this kernel's graph.
        _taskMessageAdapter = kernel.Get<TaskMessageAdapter>();
        _taskManagerMessageAdapter = kernel.Get<TaskManagerMessageAdapter>();
        _taskDocumentFactory = kernel.Get<TaskDocumentFactory>();
        _taskManagerDocumentFactory = kernel.Get<TaskManagerDocumentFactory>();

        // Names outside the adapters namespace return null. Otherwise
        // "TaskManager.Infrastructure.Adapters.TaskPresenter" becomes
        // "TaskManager.Infrastructure.Details.Views.TaskView"; Replace changes every "Presenter",
        // so a segment such as "PresenterManagers" would turn into "ViewManagers" too.
        ViewLocator = new CachedViewLocator(s =>
        {
            if (!s.Contains("TaskManager.Infrastructure.Adapters"))
                return null;

            return s.Replace("TaskManager.Infrastructure.Adapters", "TaskManager.Infrastructure.Details.Views")
                .Replace("Presenter", "View");
        });

        // Tap runs the lambda with the wrapped URI; the null-conditional skips the style add when
        // no Avalonia application is current.
        FunctionalProgramming.Prelude.Some(new Uri("avares://Avalonia.Controls.TreeDataGrid/Themes/Fluent.axaml"))
            .Tap(uri =>
            {
                Avalonia.Application.Current?.Styles.Add(new StyleInclude(uri) { Source = uri });
            });
    }

    /// <summary>
    /// Both methods are iterators, so they read the fields on each enumeration and yield the same
    /// instances every time.
    /// </summary>
    public override IEnumerable<IMessageConsumer> GetMessageConsumersV2()
    {
        yield return _taskMessageAdapter;
        yield return _taskManagerMessageAdapter;
    }

    public override IEnumerable<IDocumentFactoryV2> GetDocumentFactoryV2()
    {
        yield return _taskDocumentFactory;
        yield return _taskManagerDocumentFactory;
    }

    public override IDataTemplate ViewLocator { get; }
}
