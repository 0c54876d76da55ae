/*
 * Shows one IHistoryProcessingTask as a row with a description label, a status label with progress
 * and a remove button. OnInitialize subscribes to the task's state and progress events. OnPopulate
 * fills the labels by calling those same handlers with the task's current values. A remove click
 * raises TaskRemoveButtonClick with the task, and the listener decides what to do with it. Dispose
 * unsubscribes and drops the task reference.
 */
namespace HistoricalSymbolsManagerScreenPlugin.ViewControllers;

using System;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

internal sealed class ImportTaskViewController : TemplateViewController
{
    private IHistoryProcessingTask importHistoryTask;

    public event Action<IHistoryProcessingTask> TaskRemoveButtonClick;

    private readonly LabelViewController descriptionLabel;

    private readonly LabelViewController statusLabel;

    private readonly ButtonViewController removeTaskButtonViewController;

    public ImportTaskViewController(IHtmlBindable bindedObject, string templateName, IHistoryProcessingTask importHistoryTask)
        : base(bindedObject, templateName, null)
    {
        this.importHistoryTask = importHistoryTask;

        // Child element ids append :label and :state to this row's id, while the remove button
        // binds to the row id itself.
        descriptionLabel = new LabelViewController(this.BindedObject, this.ElementId + ":label");
        statusLabel = new LabelViewController(this.BindedObject, this.ElementId + ":state");
        removeTaskButtonViewController = new(this.BindedObject, this.ElementId);
    }

    public override void Dispose()
    {
        // Unsubscribing matters because the task can outlive the row, for example while it stays
        // in the container's static storage.
        importHistoryTask.TaskStateChanged -= this.ImportHistoryTask_TaskStateChanged;
        importHistoryTask.ProgressChanged -= this.ImportHistoryTask_ProgressChanged;
        importHistoryTask = null;

        removeTaskButtonViewController.Click -= this.RemoveTaskButtonViewController_Click;
        removeTaskButtonViewController.Dispose();
        base.Dispose();
    }

    protected override void OnInitialize()
    {
        base.OnInitialize();

        importHistoryTask.TaskStateChanged += this.ImportHistoryTask_TaskStateChanged;
        importHistoryTask.ProgressChanged += this.ImportHistoryTask_ProgressChanged;

        descriptionLabel.Initialize();
        statusLabel.Initialize();
        removeTaskButtonViewController.Initialize();
        removeTaskButtonViewController.Click += this.RemoveTaskButtonViewController_Click;
    }

    protected override void OnPopulate()
    {
        base.OnPopulate();

        descriptionLabel.Populate();
        descriptionLabel.Text = importHistoryTask.Description;
        statusLabel.Populate();
        removeTaskButtonViewController.Populate();

        // Replaying the current state and progress lets a row created in the middle of a run show
        // an up-to-date status without waiting for the next event.
        this.ImportHistoryTask_TaskStateChanged(importHistoryTask.TaskState);
        this.ImportHistoryTask_ProgressChanged(importHistoryTask.ProgressValue);
    }

    private void ImportHistoryTask_TaskStateChanged(HistoryTaskStateEnum obj)
    {
        statusLabel.Text = loc._(obj.GetDescription());

        if (obj == HistoryTaskStateEnum.Loading)
        {
            statusLabel.AddClass("loading");
        }
        else
        {
            statusLabel.RemoveClass("loading");
        }
    }

    private void ImportHistoryTask_ProgressChanged(string obj)
    {
        // Rebuilds the text from the task's current state rather than the last state event,
        // falling back to empty if localization returns null.
        var status = loc._(importHistoryTask.TaskState.GetDescription()) ?? "";

        if (importHistoryTask.TaskState == HistoryTaskStateEnum.Loading)
        {
            // The progress is appended only while loading, giving text like "<state>: 25.00 %";
            // other states show just their description.
            status += ": " + obj;
        }

        statusLabel.Text = status;
    }

    private void RemoveTaskButtonViewController_Click(object sender, EventArgs e)
    {
        TaskRemoveButtonClick?.Invoke(importHistoryTask);
    }
}
