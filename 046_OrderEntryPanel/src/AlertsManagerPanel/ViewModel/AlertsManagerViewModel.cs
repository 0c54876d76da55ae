/*
 * Presents the platform's alert monitors as a bindable list and routes the table's row commands to
 * them. Populate copies the current alerts into an observable collection. The Updated subscription
 * made in the constructor then adds or removes entries as the platform reports new or deleted
 * monitors, so Populate has to run before any update arrives, because the handler uses the
 * collection it builds. Add, edit and clone all open an alert screen chosen by GetScreenName. Each
 * passes its data under the "PARAMETER" key: default parameters, the live monitor, or parameters
 * copied from it. Delete turns its argument into an array of monitors and may ask for confirmation
 * first.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc;
using TradingPlatform.PresentationLayer.Plugins.Utils;
using TradingPlatform.PresentationLayer.Renderers.Table;
using ApplicationCommand = TradingPlatform.PresentationLayer.Plugins.ApplicationCommand;

namespace AlertsManagerPanel.ViewModel
{
  public class AlertsManagerViewModel : BindableEntity
  {
    /// <summary>
    /// Stays null until Populate assigns it.
    /// </summary>
    private ObservableCollection<IAlertMonitor> alertMonitors;
    [Bindable("items")]
    private ObservableCollection<IAlertMonitor> AlertMonitors
    {
      get => this.alertMonitors;
      set
      {
        // The panel's items comparer decides whether a newly assigned collection counts as a
        // change for the binding.
        this.SetValue<ObservableCollection<IAlertMonitor>>(ref this.alertMonitors, value, (IEqualityComparer<ObservableCollection<IAlertMonitor>>) AlertsManagerPanel.ItemsEqualityComparer);
      }
    }

    [Bindable("addCommand")]
    private ICommand AddCommand { get; }

    [Bindable("command")]
    private ICommand ActionCommand { get; }

    [Bindable("editCommand")]
    private ICommand EditCommand { get; }

    [Bindable("deleteCommand")]
    private ICommand DeleteCommand { get; }

    [Bindable("cloneCommand")]
    private ICommand CloneCommand { get; }

    public AlertsManagerViewModel()
    {
      // No can-execute predicate is given, so each handler checks the type of its argument itself
      // and does nothing when it doesn't match.
      this.AddCommand = (ICommand) new BindingCommand(new Action<object>(this.OnAdd), (Predicate<object>) null);
      this.ActionCommand = (ICommand) new BindingCommand(new Action<object>(this.OnAction), (Predicate<object>) null);
      this.EditCommand = (ICommand) new BindingCommand(new Action<object>(this.OnEdit), (Predicate<object>) null);
      this.DeleteCommand = (ICommand) new BindingCommand(new Action<object>(this.OnDelete), (Predicate<object>) null);
      this.CloneCommand = (ICommand) new BindingCommand(new Action<object>(this.OnClone), (Predicate<object>) null);
      // Keeps the list in step with the platform after the first Populate.
      Application.Instance.Alerts.Updated += new EventHandler<AlertsManagerEventArgs>(this.AlertsOnUpdated);
    }

    public void Populate()
    {
      // Takes a snapshot of the current alerts; assigning a new collection replaces the one the
      // view was bound to.
      this.AlertMonitors = new ObservableCollection<IAlertMonitor>((IEnumerable<IAlertMonitor>) Application.Instance.Alerts);
    }

    private void AlertsOnUpdated(object sender, AlertsManagerEventArgs e)
    {
      // Only the New and Delete lifecycle values change the list; any other value leaves it as is.
      if (e.Lifecycle == EntityLifecycle.New)
        this.AlertMonitors.Add(e.AlertMonitor);
      if (e.Lifecycle != EntityLifecycle.Delete)
        return;
      this.AlertMonitors.Remove(e.AlertMonitor);
    }

    private void OnAdd(object obj)
    {
      // Any argument that isn't an AlertMonitorType is ignored.
      if (!(obj is AlertMonitorType alertMonitorType))
        return;
      AlertMonitorParameters monitorDefaultParameters = AlertMonitorFactory.Instance.CreateDefaultAlertMonitorParameters(alertMonitorType);
      Application.Instance.SendCommand((ApplicationCommand) new ApplicationCommandOpenPlugin()
      {
        // For example, Advanced opens "AdvancedAlertScreen" and any non-advanced type opens
        // "SimpleAlertScreen".
        Name = AlertsManagerViewModel.GetScreenName((object) alertMonitorType),
        Parameters = new PluginParameters("PARAMETER", (object) monitorDefaultParameters)
      });
    }

    private void OnAction(object obj)
    {
      // The table argument must carry a single monitor; multi-row selections are ignored here.
      if (!(obj is TableCommandParameters tableCommandParameters) || !(tableCommandParameters.Arg is IAlertMonitor arg))
        return;
      // Running goes to Pause, Paused to Restart and Stopped to Start; any other status does
      // nothing.
      switch (arg.Status)
      {
        case AlertMonitorStatus.Running:
          arg.Pause();
          break;
        case AlertMonitorStatus.Paused:
          arg.Restart();
          break;
        case AlertMonitorStatus.Stopped:
          arg.Start();
          break;
      }
    }

    private void OnEdit(object obj)
    {
      if (!(obj is TableCommandParameters tableCommandParameters) || !(tableCommandParameters.Arg is IAlertMonitor arg))
        return;
      Application.Instance.SendCommand((ApplicationCommand) new ApplicationCommandOpenPlugin()
      {
        Name = AlertsManagerViewModel.GetScreenName((object) arg),
        Parameters = new PluginParameters("PARAMETER", (object) arg)
      });
    }

    private void OnDelete(object obj)
    {
      if (!(obj is TableCommandParameters tableCommandParameters))
        return;
      object obj1 = tableCommandParameters.Arg;
      // The argument can be one monitor, an array of monitors, or selected table rows whose
      // DataObject is cast to IAlertMonitor; a row holding anything else makes the cast throw
      // InvalidCastException.
      switch (obj1)
      {
        case IAlertMonitor alertMonitor:
          DeleteAlertMonitors(new IAlertMonitor[1]
          {
            alertMonitor
          });
          break;
        case IAlertMonitor[] alertMonitors:
          DeleteAlertMonitors(alertMonitors);
          break;
        case TableItem[] tableItems:
          DeleteAlertMonitors(((IEnumerable<TableItem>) tableItems).Select<TableItem, object>((Func<TableItem, object>) (i => i.DataObject)).Cast<IAlertMonitor>().ToArray<IAlertMonitor>());
          break;
      }

      void DeleteAlertMonitors(IAlertMonitor[] items)
      {
        // Only a boxed true triggers the prompt; a missing or non-boolean setting deletes at once.
        if (Application.Instance.Settings.GetSettingValue("ConfirmToRemoveAlerts") is true)
        {
          MessageBoxParameters parameters = new MessageBoxParameters()
          {
            Message = string.Format(loc._("Are you sure you want to delete {0} alerts?"), (object) items.Length),
            Buttons = MessageBoxButton.YesNo,
            AllowShowNextTime = true,
            NotShowNextTime = false
          };
          // The setting is saved before the answer is checked, so ticking "don't show again" and
          // answering No still turns off future prompts.
          parameters.Callback = (MessageBoxCallback) (result =>
          {
            Application.Instance.Settings.SetSettingValue("ConfirmToRemoveAlerts", (object) !parameters.NotShowNextTime);
            if (result != MessageBoxResult.Yes)
              return;
            // Deletion goes by UniqueId; this method never touches the bound list, which changes
            // only through AlertsOnUpdated.
            foreach (IAlertMonitor alertMonitor in items)
              Application.Instance.Alerts.Delete(alertMonitor.UniqueId);
          });
          Application.Instance.Notifications.ShowMessageBox(parameters);
        }
        else
        {
          foreach (IAlertMonitor alertMonitor in items)
            Application.Instance.Alerts.Delete(alertMonitor.UniqueId);
        }
      }
    }

    private void OnClone(object obj)
    {
      if (!(obj is TableCommandParameters tableCommandParameters) || !(tableCommandParameters.Arg is IAlertMonitor arg))
        return;
      // Unlike OnEdit, the screen receives parameters rather than the monitor. The actions are
      // rebuilt as new wrappers from each action's Settings, and the current Description becomes
      // the custom description.
      AlertMonitorParameters monitorDefaultParameters = new AlertMonitorParameters()
      {
        AlertMonitorType = arg.Type,
        ExpressionContainer = arg.ExpressionContainer,
        Actions = arg.Actions.Select<ICustomAction, ActionWrapper>((Func<ICustomAction, ActionWrapper>) (a => new ActionWrapper(a.Settings))).ToArray<ActionWrapper>(),
        UseCustomDescription = arg.UseCustomDescription,
        CustomDescription = arg.Description,
        AfterExecutionAction = arg.AfterExecutionAction
      };
      Application.Instance.SendCommand((ApplicationCommand) new ApplicationCommandOpenPlugin()
      {
        Name = AlertsManagerViewModel.GetScreenName((object) arg),
        Parameters = new PluginParameters("PARAMETER", (object) monitorDefaultParameters)
      });
    }

    /// <summary>
    /// Accepts a monitor, a monitor type, or anything else; anything else, null included, falls
    /// back to Advanced and gives "AdvancedAlertScreen".
    /// </summary>
    internal static string GetScreenName(object args)
    {
      AlertMonitorType alertMonitorType;
      switch (args)
      {
        case IAlertMonitor alertMonitor:
          alertMonitorType = alertMonitor.Type;
          break;
        case AlertMonitorType _:
          alertMonitorType = (AlertMonitorType) args;
          break;
        default:
          alertMonitorType = AlertMonitorType.Advanced;
          break;
      }
      // a saved advanced monitor (037) names its type ADVANCED, a new one Advanced
      return alertMonitorType is not (AlertMonitorType.Advanced or AlertMonitorType.ADVANCED) ? "SimpleAlertScreen" : "AdvancedAlertScreen";
    }
  }
}
