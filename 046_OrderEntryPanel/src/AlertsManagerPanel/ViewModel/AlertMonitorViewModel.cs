/*
 * Holds the editable state of one alert monitor, filled either from an existing monitor or from a
 * set of parameters. Which overload fills it decides whether the view model is editing or
 * creating. When an existing monitor was given, the alertMonitor field keeps it, so save edits and
 * restarts that monitor and delete can remove it. When the model was filled from parameters, the
 * field is null, so save creates and starts a new monitor and delete does nothing. Save and delete
 * both end by running the cancel callback passed in by the owner. Subclasses add their own fields
 * through CreateAlertMonitorParameters.
 */
using System;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace AlertsManagerPanel.ViewModel
{
    public abstract class AlertMonitorViewModel : BindableEntity
    {
        private IExpressionContainer expressionContainer;

        [Bindable("container")]
        protected IExpressionContainer ExpressionContainer
        {
            get => expressionContainer;
            set => SetValue(ref expressionContainer, value);
        }

        private bool useCustomDescription;

        [Bindable("useCustomDescription")]
        protected bool UseCustomDescription
        {
            get => useCustomDescription;
            set
            {
                // SetValue returns false when the value has not changed, so the description is
                // regenerated only when the flag actually flips.
                if (!SetValue(ref useCustomDescription, value))
                    return;

                UpdateDescription();
            }
        }

        private string description;

        [Bindable("description")]
        protected string Description
        {
            get => description;
            set => SetValue(ref description, value);
        }

        private AlertMonitorAfterExecutionAction afterExecutionAction;

        [Bindable("afterExecutionAction")]
        protected AlertMonitorAfterExecutionAction AfterExecutionAction
        {
            get => afterExecutionAction;
            set => SetValue(ref afterExecutionAction, value);
        }

        private bool isEditingNow;

        [Bindable("isEditingNow")]
        private bool IsEditionNow
        {
            get => isEditingNow;
            set => SetValue(ref isEditingNow, value);
        }

        [Bindable("deleteCommand")]
        private ICommand DeleteCommand { get; }

        [Bindable("saveCommand")]
        private ICommand SaveCommand { get; }

        [Bindable("cancelCommand")]
        protected ICommand CancelCommand { get; }

        /// <summary>
        /// Null when creating a new alert. It decides whether OnSave edits or creates and whether
        /// OnDelete does anything.
        /// </summary>
        private IAlertMonitor alertMonitor;
        private AlertMonitorType alertMonitorType;

        protected AlertMonitorViewModel(Action<object> onCancel)
        {
            DeleteCommand = new BindingCommand(OnDelete);
            SaveCommand = new BindingCommand(OnSave);
            CancelCommand = new BindingCommand(onCancel);
        }

        /// <summary>
        /// Description is assigned after UseCustomDescription, so the stored description replaces
        /// any text that the flag's setter generated from the expression.
        /// </summary>
        public virtual void Populate(IAlertMonitor alertMonitor)
        {
            this.alertMonitor = alertMonitor;

            alertMonitorType = alertMonitor.Type;
            ExpressionContainer = alertMonitor.ExpressionContainer;
            UseCustomDescription = alertMonitor.UseCustomDescription;
            Description = alertMonitor.Description;
            AfterExecutionAction = alertMonitor.AfterExecutionAction;
            // True only on this path; the parameters overload clears it, so the bound view can
            // tell editing an existing monitor apart from creating a new one.
            IsEditionNow = true;
        }

        public virtual void Populate(AlertMonitorParameters alertMonitorParameters)
        {
            // Clearing the field makes a later save create a new monitor, even if this view model
            // edited one before.
            alertMonitor = null;

            alertMonitorType = alertMonitorParameters.AlertMonitorType;
            ExpressionContainer = alertMonitorParameters.ExpressionContainer;
            UseCustomDescription = alertMonitorParameters.UseCustomDescription;
            Description = alertMonitorParameters.CustomDescription;
            AfterExecutionAction = alertMonitorParameters.AfterExecutionAction;
            IsEditionNow = false;
        }

        /// <summary>
        /// With a custom description, or with no expression yet, the current text is kept;
        /// otherwise the description follows the expression's ToString.
        /// </summary>
        public virtual void UpdateDescription()
        {
            if (UseCustomDescription || ExpressionContainer is null)
                return;

            Description = ExpressionContainer.ToString();
        }

        private void OnDelete(object obj)
        {
            if (alertMonitor == null)
                return;

            // The confirmation is shown only when the setting holds the boolean true; a missing or
            // non-boolean value deletes at once.
            var showConfirmToRemoveAlerts =
                Application.Instance.Settings.GetSettingValue("ConfirmToRemoveAlerts");

            if (showConfirmToRemoveAlerts is true)
            {
                var parameters = new MessageBoxParameters
                {
                    Message = loc._("Are you sure you want to delete this alert?"),
                    Buttons = MessageBoxButton.YesNo,
                    AllowShowNextTime = true,
                    NotShowNextTime = false
                };

                // The "don't show again" choice is saved whatever button was pressed, and the
                // alert is deleted only on Yes.
                parameters.Callback = result =>
                {
                    Application.Instance.Settings.SetSettingValue("ConfirmToRemoveAlerts", !parameters.NotShowNextTime);

                    if (result != MessageBoxResult.Yes)
                        return;

                    DeleteAlert();
                };

                Application.Instance.Notifications.ShowMessageBox(parameters);
            }
            else
                DeleteAlert();
        }

        private void OnSave(object obj)
        {
            var parameters = CreateAlertMonitorParameters();

            // An existing monitor is edited in place by its UniqueId and restarted so that the new
            // parameters take effect. A new monitor is started only if Create returned one.
            if (alertMonitor is not null)
            {
                Application.Instance.Alerts.Edit(alertMonitor.UniqueId, parameters);

                alertMonitor.Restart();
            }
            else
            {
                var newAlertMonitor = Application.Instance.Alerts.Create(parameters);
                newAlertMonitor?.Start();
            }

            // Runs the owner's cancel callback to close the editor after saving.
            CancelCommand.Execute(null);
        }

        /// <summary>
        /// Collects the bound fields into parameters for save; the custom description text goes
        /// into CustomDescription whether or not it is in use.
        /// </summary>
        protected virtual AlertMonitorParameters CreateAlertMonitorParameters()
        {
            return new AlertMonitorParameters
            {
                AlertMonitorType = alertMonitorType,
                ExpressionContainer = ExpressionContainer,
                UseCustomDescription = UseCustomDescription,
                CustomDescription = Description,
                AfterExecutionAction = AfterExecutionAction
            };
        }

        private void DeleteAlert()
        {
            // Reached only from OnDelete after it has checked that alertMonitor is not null.
            Application.Instance.Alerts.Delete(alertMonitor.UniqueId);

            CancelCommand.Execute(null);
        }
    }
}
