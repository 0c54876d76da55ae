/*
 * Runs a panel for creating, starting and stopping history export tasks, each of which writes
 * history data for one symbol to a CSV file in the default export folder. Tasks live in a static
 * list shared by every instance of the panel, while each instance keeps its own row controllers
 * for the tasks it added. A new task comes back through a callback passed to a separate setup
 * plugin, and AddTask then registers it, subscribes to its state changes and builds its row. Every
 * task state change, add and remove recomputes the button states, the completed counter and the
 * empty-block or toolbar view from the shared list. Initialize must run before Populate, Localize
 * or Dispose, because those members dereference its fields with the null-forgiving operator.
 */
#nullable enable
using HistoryExporterPlugin.ViewControllers;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;

namespace HistoryExporterPlugin
{
    public sealed class HistoryExporterPlugin : Plugin, ILocalizable
    {
        /// <summary>
        /// Limit on Downloading tasks at which the create button is disabled: with 150 downloading,
        /// 150 &lt; 150 is false, so no new task can be started from the panel.
        /// </summary>
        private const int MAX_ACTIVE_TASKS_COUNT = 150;
        /// <summary>
        /// Static, so every open instance of the panel sees and controls the same tasks; it is
        /// filled only through AddTask and emptied only through RemoveTask.
        /// </summary>
        private static readonly List<ImportHistoryTask> tasks;
        private ButtonViewController? createButton;
        private ButtonViewController? openFolderButton;
        private ButtonViewController? stopAllButton;
        private ButtonViewController? startAllButton;
        private ButtonViewController? createTaskFromEmptyBlock;
        private LabelViewController? loadAnimationLabel;
        private LabelViewController? noDataCaptionLabel;
        private LabelViewController? noDataTextLabel;
        private LabelViewController? tableTasksLabel;
        private LabelViewController? tableSettingsLabel;
        private LabelViewController? tableStatusLabel;
        private LabelViewController? tableOptionsLabel;
        /// <summary>
        /// Holds one row per task added by this instance and is created in Initialize, so it is
        /// null until then.
        /// </summary>
        private List<HistoryExportTaskViewController> exportViewControllers;

        /// <summary>
        /// Builds the plugin descriptor: its name, localized title, Utils group, short name, a
        /// native window with a visible header, and one custom flag.
        /// </summary>
        public static PluginInfo GetInfo()
        {
            return new()
            {
                Name = "HistoryExporterPlugin",
                Title = loc.key("History exporter"),
                Group = PluginGroup.Utils,
                ShortName = "HEx",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
                {
                    CachingBehavior = CachingBehavior.Hide,
                    HeaderVisible = true
                },
                CustomProperties = new Dictionary<string, object>()
                {
                    {"ALLOW_MANUAL_CREATION",true }
                }
            };
        }

        public override Size DefaultSize => new(488, 455);

        static HistoryExporterPlugin()
        {
            tasks = new List<ImportHistoryTask>();
        }

        /// <summary>
        /// Binds each controller to a browser element by its id and wires its click handler, then
        /// chooses between the empty block and the toolbar and sets all texts.
        /// </summary>
        public override void Initialize()
        {
            base.Initialize();

            exportViewControllers = new List<HistoryExportTaskViewController>();

            createButton = new ButtonViewController(Window.Browser, "createTask");
            createButton.Initialize();
            createButton.Click += CreateButton_Click;

            openFolderButton = new ButtonViewController(Window.Browser, "openFolder");
            openFolderButton.Initialize();
            openFolderButton.Click += OpenFolderButton_Click;

            stopAllButton = new ButtonViewController(Window.Browser, "stopAll");
            stopAllButton.Initialize();
            stopAllButton.Click += StopAllButton_Click;

            startAllButton = new ButtonViewController(Window.Browser, "startAll");
            startAllButton.Initialize();
            startAllButton.Click += StartAllButton_Click;

            loadAnimationLabel = new LabelViewController(Window.Browser, "loadAnimationText");
            loadAnimationLabel.Initialize();

            // Uses the same handler as createButton, so the button in the empty block opens the
            // same setup flow.
            createTaskFromEmptyBlock = new ButtonViewController(Window.Browser, "createFromEmptyBlock");
            createTaskFromEmptyBlock.Initialize();
            createTaskFromEmptyBlock.Click += CreateButton_Click;

            noDataCaptionLabel = new LabelViewController(Window.Browser, "no_data_caption");
            noDataCaptionLabel.Initialize();

            noDataTextLabel = new LabelViewController(Window.Browser, "no_data_text");
            noDataTextLabel.Initialize();

            tableTasksLabel = new LabelViewController(Window.Browser, "table_tasks");
            tableTasksLabel.Initialize();

            tableSettingsLabel = new LabelViewController(Window.Browser, "table_settings");
            tableSettingsLabel.Initialize();

            tableStatusLabel = new LabelViewController(Window.Browser, "table_status");
            tableStatusLabel.Initialize();

            tableOptionsLabel = new LabelViewController(Window.Browser, "table_options");
            tableOptionsLabel.Initialize();

            SetPanelState();
            Localize();
        }

        /// <summary>
        /// Repopulates the fixed controls and this instance's rows, then refreshes enabled states,
        /// because tasks may have changed state in the meantime.
        /// </summary>
        public override void Populate(PluginParameters? args = null)
        {
            base.Populate(args);

            createButton!.Populate();
            stopAllButton!.Populate();
            startAllButton!.Populate();
            loadAnimationLabel!.Populate();
            createTaskFromEmptyBlock!.Populate();
            noDataCaptionLabel!.Populate();
            noDataTextLabel!.Populate();
            tableTasksLabel!.Populate();
            tableSettingsLabel!.Populate();
            tableStatusLabel!.Populate();
            tableOptionsLabel!.Populate();
            this.exportViewControllers.ForEach(c => c.Populate());

            UpdateControlsState();
        }

        /// <summary>
        /// Only the rows are detached here; the shared tasks stay in the static list, and the
        /// TaskStateChanged handlers of this instance are removed from the tasks it added.
        /// </summary>
        public override void Dispose()
        {
            createButton!.Click -= CreateButton_Click;
            createButton.Dispose();

            openFolderButton!.Click -= OpenFolderButton_Click;
            openFolderButton.Dispose();

            stopAllButton!.Click -= StopAllButton_Click;
            stopAllButton.Dispose();

            startAllButton!.Click -= StartAllButton_Click;
            startAllButton.Dispose();

            loadAnimationLabel!.Dispose();

            createTaskFromEmptyBlock!.Click -= CreateButton_Click;
            createTaskFromEmptyBlock.Dispose();

            // Unhooks each row from both this panel and its task before disposing it, so a later
            // state change on a shared task does not call back into this disposed instance.
            foreach (var exportViewController in exportViewControllers)
            {
                exportViewController!.OnRemove -= TaskViewController_OnRemove;
                exportViewController.exportTask.TaskStateChanged -= ExportHistoryTask_TaskStateChanged;
                exportViewController!.Dispose();
            }

            base.Dispose();
        }

        /// <summary>
        /// Row controllers localize their own texts, and UpdateTitle runs last so the window title
        /// matches the new language.
        /// </summary>
        public override void Localize()
        {
            base.Localize();
            createButton!.Text = loc._("create task");
            createButton!.Tooltip = loc._("Create new task");

            openFolderButton!.Text = loc._("Open folder");
            openFolderButton!.Tooltip = loc._("Open folder with exported files");

            stopAllButton!.Text = loc._("Stop all");
            stopAllButton!.Tooltip = loc._("Stop all tasks");

            startAllButton!.Text = loc._("START ALL");
            startAllButton!.Tooltip = loc._("Start all tasks");

            createTaskFromEmptyBlock!.Text = loc._("CREATE TASK");

            noDataCaptionLabel!.Text = loc._("No tasks yet");
            noDataTextLabel!.Text = loc._("Add some task first and then control it’s activity");
            tableTasksLabel!.Text = loc._("Tasks");
            tableSettingsLabel!.Text = loc._("Settings");
            tableStatusLabel!.Text = loc._("Status");
            tableOptionsLabel!.Text = loc._("Options");
            this.exportViewControllers.ForEach(c => c.Localize());

            this.UpdateTitle();
        }

        /// <summary>
        /// The new state itself is ignored; everything is recomputed from the shared list.
        /// </summary>
        private void ExportHistoryTask_TaskStateChanged(HistoryTaskStateEnum obj)
        {
            UpdateControlsState();
        }

        private void CreateButton_Click(object? sender, EventArgs e)
        {
            this.CreateNewTask();
        }

        private void OpenFolderButton_Click(object? sender, EventArgs e)
        {
            // Opens Windows Explorer at the folder where every task's CSV file is created.
            Process.Start("explorer.exe", FilesHelper.HistoryExportDefaultFolderPath);
        }

        private void StopAllButton_Click(object? sender, EventArgs e)
        {
            // Acts on the shared list, so it also stops tasks that another instance of the panel
            // added.
            tasks.ForEach(c => c.Stop());
        }

        private void StartAllButton_Click(object? sender, EventArgs e)
        {
            tasks.ForEach(c => c.Start());
        }

        /// <summary>
        /// Handles a row's own remove request: the task is removed from the shared list and
        /// disposed first, then the row is dropped from this instance, unhooked and disposed, and
        /// the buttons are refreshed once the row is gone.
        /// </summary>
        private void TaskViewController_OnRemove(HistoryExportTaskViewController obj)
        {
            this.RemoveTask(obj.exportTask);
            this.exportViewControllers.Remove(obj);
            obj.OnRemove -= TaskViewController_OnRemove;
            obj.Dispose();
            UpdateControlsState();
        }

        /// <summary>
        /// Creates no task directly: it sends a command that opens TaskSetupPlugin marked with this
        /// panel's ID, passing default parameters (one-minute time aggregation of Last prices with
        /// forced reload), the aggregation kinds "Time" and "Tick", a symbol filter flag and a
        /// callback that builds and adds the task.
        /// </summary>
        private void CreateNewTask()
        {
            var application = Application.Instance;
            var cmd = new ApplicationCommandOpenPlugin
            {
                Name = "TaskSetupPlugin",
                Marker = this.ID,
                Parameters = new PluginParameters()
                .Add("PARAMETER", new HistoryRequestParameters()
                {
                    Aggregation = new HistoryAggregationTime(Period.MIN1, HistoryType.Last),
                    ForceReload = true
                })
                .Add("PARAMETER2", new[] { "Time", "Tick" })
                .Add("filterHistoryTypesBySymbol", true)
                .Add("CALLBACK", new Action<HistoryRequestParameters>((historyRequestParameters) =>
                {
                    // Chooses the item type written to the CSV: tick aggregation of Last gives
                    // HistoryItemLast and of Tick gives HistoryItemTick, while tick bars and time
                    // aggregation both give HistoryItemBar. Any other case throws, and then no
                    // task is added.
                    Type type = historyRequestParameters.Aggregation switch
                    {
                        var x when x is HistoryAggregationTick historyAggregationTick => historyAggregationTick.HistoryType switch
                        {
                            HistoryType.Last => typeof(HistoryItemLast),
                            HistoryType.Tick => typeof(HistoryItemTick),
                            _ => throw new Exception($"Unsupported history type {historyAggregationTick.HistoryType}")
                        },
                        var x when x is HistoryAggregationTickBars => typeof(HistoryItemBar),
                        var x when x is HistoryAggregationTime => typeof(HistoryItemBar),
                        _ => throw new Exception("Unsupported aggregation " + historyRequestParameters.Aggregation.Name)
                    };

                    // Readable name made of the symbol, its connection, the aggregation name and
                    // text, and the from-to range shown in the selected time zone with the
                    // platform culture. Symbol is dereferenced here, so the parameters must carry
                    // one.
                    var taskName =
                        $"{historyRequestParameters?.Symbol?.Name} {historyRequestParameters.Symbol!.Connection.Name}, {historyRequestParameters.Aggregation.Name} - {historyRequestParameters.Aggregation}, {historyRequestParameters.FromTime.ToSelectedTimeZone().ToString(Core.Instance.TimeUtils.CultureInfo)}-{historyRequestParameters.ToTime.ToSelectedTimeZone().ToString(Core.Instance.TimeUtils.CultureInfo)}";

                    var invalidChars = Path.GetInvalidFileNameChars();

                    // The name plus a new GUID keeps two tasks with the same settings from sharing
                    // a file. '/' from date formats becomes '_' before invalid file-name
                    // characters are dropped, so the separator survives, while a ':' in a time
                    // such as 10:00 is simply removed.
                    var guidFileName = new string(
                        $"{taskName}_{Guid.NewGuid()}.csv"
                            .Replace("/", "_"
                            )
                            .Where(m => !invalidChars.Contains(m)).ToArray());

                    // The provider is built from the chosen symbol and parameters, and the
                    // receiver writes to the generated file with the item type chosen above.
                    var provider = new HistoryDataSymbolProvider(historyRequestParameters.Symbol!, historyRequestParameters);

                    var receiver = new ExportHistoryCsvFile(Path.Combine(
                        FilesHelper.HistoryExportDefaultFolderPath,
                        guidFileName),
                        type);

                    // Description keeps the readable name without the GUID, which appears only in
                    // the file name.
                    var newImportHistoryTask = new ImportHistoryTask(provider, receiver)
                    {
                        Description = taskName
                    };

                    this.AddTask(newImportHistoryTask);
                }))
            };

            application.SendCommand(cmd);
        }

        /// <summary>
        /// Shows the "notfound" empty block when the shared list is empty and the toolbar
        /// otherwise; it runs after every add and remove, so adding the first task or removing the
        /// last one switches the view.
        /// </summary>
        private void SetPanelState()
        {
            if (tasks.Any())
            {
                Window.Browser!.UpdateHtml("notfound", HtmlAction.Hide, "none");
                Window.Browser!.UpdateHtml("toolbar", HtmlAction.Show, "none");
            }
            else
            {
                Window.Browser!.UpdateHtml("notfound", HtmlAction.Show, "none");
                Window.Browser!.UpdateHtml("toolbar", HtmlAction.Hide, "none");
            }

        }

        /// <summary>
        /// Start all is enabled while any task is Ready, stop all while any task is Downloading,
        /// and create while fewer than MAX_ACTIVE_TASKS_COUNT tasks are downloading.
        /// </summary>
        private void UpdateControlsState()
        {
            //Enable continue task button if any ready tasks exists

            startAllButton!.Enabled = tasks.Any(c => c.TaskState == HistoryTaskStateEnum.Ready);

            //Enable pause task button if any running tasks exists
            stopAllButton!.Enabled = tasks.Any(c => c.TaskState == HistoryTaskStateEnum.Downloading);

            //Enable create button while running tasks count is below the limit
            createButton!.Enabled = tasks.Count(c => c.TaskState == HistoryTaskStateEnum.Downloading) < MAX_ACTIVE_TASKS_COUNT;

            var tasksCount = tasks.Count;

            // The counter shows completed tasks over all tasks, so 2 completed out of 5 reads
            // "2/5"; with no tasks it is hidden rather than showing "0/0".
            if (tasksCount > 0)
            {
                loadAnimationLabel!.Visible = true;
                var completed = tasks.Count(c => c.TaskState == HistoryTaskStateEnum.Completed);
                loadAnimationLabel.Text = $"{completed}/{tasksCount}";
            }
            else
            {
                loadAnimationLabel!.Visible = false;
            }

            // Passes "true" or "false" to the loadAnimation element depending on whether any task
            // is Downloading.
            Window.Browser!.UpdateHtml("loadAnimation", HtmlAction.ToggleClass, tasks.Any(c => c.TaskState == HistoryTaskStateEnum.Downloading) ? "true" : "false");
        }

        /// <summary>
        /// The task joins the shared list and is subscribed before its row exists, so the state
        /// refresh at the end already counts it. The row is placed under the "TemplatesParent"
        /// element, and its remove request is routed to TaskViewController_OnRemove.
        /// </summary>
        private void AddTask(ImportHistoryTask newImportHistoryTask)
        {
            tasks.Add(newImportHistoryTask);
            newImportHistoryTask.TaskStateChanged += ExportHistoryTask_TaskStateChanged;

            var taskViewController = new HistoryExportTaskViewController(Window.Browser, newImportHistoryTask, "TemplatesParent");
            taskViewController.Initialize();
            taskViewController.Populate();
            taskViewController.OnRemove += TaskViewController_OnRemove;
            exportViewControllers.Add(taskViewController);
            UpdateControlsState();

            SetPanelState();
        }

        /// <summary>
        /// Removes the task from the shared list, unsubscribes and disposes it, and refreshes the
        /// controls and panel. The task's row is detached and disposed by the caller,
        /// TaskViewController_OnRemove.
        /// </summary>
        private void RemoveTask(ImportHistoryTask newImportHistoryTask)
        {
            tasks.Remove(newImportHistoryTask);
            newImportHistoryTask.TaskStateChanged -= ExportHistoryTask_TaskStateChanged;

            newImportHistoryTask.Dispose();
            UpdateControlsState();

            SetPanelState();
        }
    }
}
