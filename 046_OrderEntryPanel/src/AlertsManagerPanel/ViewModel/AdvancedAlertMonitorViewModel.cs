/*
 * Edits an alert monitor together with a list of custom actions, and adds that list to the base
 * class's editing flow. Either Populate overload fills the Actions collection after the base
 * fields are set. The add and delete commands then change that collection in place. When the user
 * saves, CreateAlertMonitorParameters copies the current list into the parameters that the base
 * class sends on.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace AlertsManagerPanel.ViewModel
{
    public class AdvancedAlertMonitorViewModel : AlertMonitorViewModel
    {
        /// <summary>
        /// Null until one of the Populate overloads runs, so the add and delete commands expect
        /// Populate to have been called first.
        /// </summary>
        private ObservableCollection<ActionWrapper> actions;

        [Bindable("items")]
        private ObservableCollection<ActionWrapper> Actions
        {
            get => actions;
            set => SetValue(ref actions, value);
        }

        [Bindable("addCommand")]
        private ICommand AddActionCommand { get; }

        [Bindable("deleteCommand")]
        private ICommand DeleteActionCommand { get; }

        public AdvancedAlertMonitorViewModel(Action<object> onCancel) : base(onCancel)
        {
            AddActionCommand = new BindingCommand(OnAddAction);
            DeleteActionCommand = new BindingCommand(OnDeleteAction);
        }

        public override void Populate(IAlertMonitor alertMonitor)
        {
            base.Populate(alertMonitor);

            // Each action of the existing monitor is wrapped by its Settings; a monitor whose
            // Actions is null gives an empty list instead of failing.
            Actions = new ObservableCollection<ActionWrapper>(
                alertMonitor.Actions?.Select(a => new ActionWrapper(a.Settings)) ?? Array.Empty<ActionWrapper>());
        }

        public override void Populate(AlertMonitorParameters alertMonitorParameters)
        {
            base.Populate(alertMonitorParameters);

            Actions = new ObservableCollection<ActionWrapper>(alertMonitorParameters.Actions);
        }

        private void OnAddAction(object arg)
        {
            // Every new action starts from the message action's default settings, and the user
            // edits it afterwards.
            var action = new ActionWrapper(MessageCustomAction.DefaultSettings);
            Actions.Add(action);
        }

        private void OnDeleteAction(object arg)
        {
            // The argument has to be a ViewController whose Tag holds the ActionWrapper; any other
            // argument is ignored. Remove does nothing if the wrapper is no longer in the list.
            if (arg is not ViewController { Tag: ActionWrapper action })
                return;

            Actions.Remove(action);
        }

        protected override AlertMonitorParameters CreateAlertMonitorParameters()
        {
            // Takes the base parameters and adds an array copy of the actions, so later changes to
            // the bindable collection do not change parameters that were already built.
            return base.CreateAlertMonitorParameters() with
            {
                Actions = Actions.ToArray()
            };
        }
    }
}
