/*
 * Lists the processing tasks of the selected historical symbol. The tasks are kept in the static
 * TasksStorage keyed by symbol Id, so they outlast controller instances and selection changes.
 * Setting HistoricalSymbol rebuilds the list, disposing the old rows and creating one
 * ImportTaskViewController for each stored task. A remove click stops the task, drops it from
 * storage and rebuilds the list, asking for confirmation first if the task is still loading.
 */
namespace HistoricalSymbolsManagerScreenPlugin.ViewControllers;

using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

internal sealed class ImportTasksContainerViewController : ViewController
{
    private readonly List<ViewController> tasksControllers;

    /// <summary>
    /// Shared by every instance of this controller; a symbol with no entry simply shows no rows.
    /// </summary>
    public static Dictionary<string, List<IHistoryProcessingTask>> TasksStorage = new();

    private HistoricalSymbol historicalSymbol;

    public HistoricalSymbol HistoricalSymbol
    {
        get
        {
            return historicalSymbol;
        }

        set
        {
            historicalSymbol = value;
            // Every assignment repopulates, even if the same symbol is assigned again.
            Populate();
        }
    }

    public ImportTasksContainerViewController(IHtmlBindable bindedObject, string elementId)
        : base(bindedObject, elementId)
    {
        tasksControllers = [];
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();
        // Clears the container before the rows are recreated.
        this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.InnerText, string.Empty);

        this.ClearControllers();
        if (historicalSymbol != null && TasksStorage.TryGetValue(historicalSymbol.Id, out List<IHistoryProcessingTask> tasks))
        {
            tasks.ForEach(x =>
            {
                ImportTaskViewController newController = new(this.BindedObject, "import_task", x);
                newController.Initialize();
                newController.Populate();

                newController.TaskRemoveButtonClick += this.NewController_TaskRemoveButtonClick;
                this.tasksControllers.Add(newController);
            });
        }

        // The none class is added on the no_export_tasks element when at least one row exists and
        // removed when the list is empty.
        this.BindedObject.UpdateHtml("no_export_tasks", tasksControllers.Any() ? HtmlAction.Add : HtmlAction.Remove, "none");
    }

    private void NewController_TaskRemoveButtonClick(IHistoryProcessingTask obj)
    {
        if (historicalSymbol == null)
        {
            return;
        }

        // hTasks is the list held in storage, so removing from it changes storage directly.
        if (!TasksStorage.TryGetValue(historicalSymbol.Id, out List<IHistoryProcessingTask> hTasks))
        {
            return;
        }

        // Stop runs before removal so a running task is cancelled rather than left working with no
        // row to show it.
        Action removeAction = new(() =>
        {
            obj.Stop();
            hTasks.Remove(obj);
            this.Populate();
        });

        // Only a loading task needs confirmation; tasks in any other state are removed at once.
        if (obj.TaskState == HistoryTaskStateEnum.Loading)
        {
            Application.Instance.Notifications.ShowConfirmation("Task was not completed yet.<br>Are you sure you want to remove it?", (x) =>
            {
                if (x == MessageBoxResult.Yes)
                {
                    removeAction();
                }
            });
        }
        else
        {
            removeAction();
        }
    }

    private void ClearControllers()
    {
        foreach (ViewController controller in tasksControllers)
        {
            controller.Dispose();
        }
        tasksControllers.Clear();
    }
}
