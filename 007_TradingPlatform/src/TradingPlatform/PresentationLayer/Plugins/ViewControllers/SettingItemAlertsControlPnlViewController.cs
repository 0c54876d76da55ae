/*
 * Edits a setting whose value is a PnlAlertsContainer as a list of alert rows, with one
 * AlertsControlPnlViewController per PnlAlertItem. Rows are built from a clone of the starting
 * value. After that, every add, edit or removal rebuilds a new container from the rows' items,
 * assigns it to SettingItem.Value and raises ValueChanged. The new container carries an
 * OnAlertEnabilityChanged callback that pushes checkbox states back into matching rows. The
 * callback on the previous container is cleared so that only the latest one reports.
 */
namespace TradingPlatform.PresentationLayer.Plugins.ViewControllers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.DataBinding;
    using TradingPlatform.BusinessLayer.DataBinding.Converters;
    using TradingPlatform.BusinessLayer.Utils;
    class SettingItemAlertsControlPnlViewController : SettingItemListViewController
    {
        private const string AlertsContainerId = "pnlAlertContainer";
        private const string Column1LabelId = "column1Label";
        private const string Column2LabelId = "column2Label";

        private readonly LabelViewController column1Label;
        private readonly LabelViewController column2Label;

        /// <summary>
        /// The rows are created from this clone's items, not from the container originally held by
        /// the setting.
        /// </summary>
        private readonly PnlAlertsContainer   prevRowValue;
        /// <summary>
        /// Row order here is the order in which alerts are written into each rebuilt container.
        /// </summary>
        private readonly IList<AlertsControlPnlViewController> alertControlPlaneViewControllers;

        /// <summary>
        /// This holds the container last assigned to the setting, so that its callback can be
        /// detached when it is replaced.
        /// </summary>
        private PnlAlertsContainer newRowValue;

        public SettingItemAlertsControlPnlViewController(IHtmlBindable bindedObject, SettingItem settingItem, string parentId = null)
             : base(bindedObject, settingItem, GetTemplateId(nameof(SettingItemAlertsControlPnlViewController)), parentId)
        {
            this.alertControlPlaneViewControllers = new List<AlertsControlPnlViewController>();
            this.prevRowValue                     = ((PnlAlertsContainer)this.SettingItem.Value).Clone();
            this.column1Label                     = new(bindedObject, this.ElementId + Column1LabelId);
            this.column2Label                     = new(bindedObject, this.ElementId + Column2LabelId);
            // Reordering is turned off for this list.
            this.isReorderEnabled                 = false;
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            this.column1Label?.Initialize();
            this.column2Label?.Initialize();
            // Rows are created and initialized here, but this controller's OnPopulate does not
            // populate them.
            foreach (var alert in this.prevRowValue.PnlAlerts)
                 this.CreateAlertViewController(alert);
        }

        protected override void OnPopulate()
        {
            base.OnPopulate();
            this.column1Label?.Populate();
            this.column2Label?.Populate();
        }

        public override void Localize()
        {
            base.Localize();
            if (this.column1Label != null)
                this.column1Label.Text = loc._("Instrument");
            if (this.column2Label != null)
                this.column2Label.Text = loc._("Value");
        }

        public override void Dispose()
        {
            base.Dispose();
            this.column1Label?.Dispose();
            this.column2Label?.Dispose();
            // Each row is unhooked and disposed, which also removes its element from the page,
            // before the list is emptied.
            foreach (var alert in this.alertControlPlaneViewControllers)
                 this.UnsubscribeEventsForAlertControlPnlVC(alert);
            this.alertControlPlaneViewControllers.Clear();
        }

        protected override void OnAddButtonClick(object sender, EventArgs e)
        {
            base.OnAddButtonClick(sender, e);
            // The new row is created and initialized by CreateAlertViewController and populated
            // here. The value is then rebuilt so that it includes the new blank item.
            this.CreateAlertViewController(this.CreateNewAlertItem()).Populate();
            this.UpdateSettingsValue();
        }

        private void OnAlertValueChanged(ViewController viewController)
        {
            this.UpdateSettingsValue();
        }

        private void OnAlertRemoveRequested(AlertsControlPnlViewController alertControlPlaneViewController)
        {
            // The row leaves the list before the rebuild, so its alert is absent from the next
            // container.
            this.alertControlPlaneViewControllers.Remove(alertControlPlaneViewController);
            this.UnsubscribeEventsForAlertControlPnlVC(alertControlPlaneViewController);
            this.UpdateSettingsValue();
        }

        private AlertsControlPnlViewController CreateAlertViewController(PnlAlertItem pnlAlertItem)
        {
            // A null item creates no row and returns null.
            if (pnlAlertItem == null)
                return null;

            // The row is placed inside this controller's alerts container element.
            var alertControlPlaneViewController = new AlertsControlPnlViewController(this.BindedObject, pnlAlertItem, this.ElementId + AlertsContainerId);
            alertControlPlaneViewController.RemoveRequested += this.OnAlertRemoveRequested;
            // Every change inside a row rebuilds the whole setting value through
            // OnAlertValueChanged.
            alertControlPlaneViewController.ValueChanged    += this.OnAlertValueChanged;
            alertControlPlaneViewController.Initialize();
            this.alertControlPlaneViewControllers.Add(alertControlPlaneViewController);
            return alertControlPlaneViewController;
        }

        private PnlAlertItem CreateNewAlertItem()
        {
            return new PnlAlertItem();
        }

        private void UnsubscribeEventsForAlertControlPnlVC(AlertsControlPnlViewController alertControlPlaneViewController)
        {
            alertControlPlaneViewController.RemoveRequested -= this.OnAlertRemoveRequested;
            alertControlPlaneViewController.ValueChanged    -= this.OnAlertValueChanged;
            alertControlPlaneViewController.Dispose();
        }

        private void UpdateSettingsValue()
        {
            {
                // With no rows the result is an empty list, never null. Otherwise each row's item
                // is passed to the PnlAlertItem constructor to form the container's items.
                IEnumerable<PnlAlertItem> values = this.alertControlPlaneViewControllers.Count <= 0
                    ? new List<PnlAlertItem>()
                    : this.alertControlPlaneViewControllers.Select(x => new PnlAlertItem(x.AlertItem));
                // Detaches the old container so that it can no longer call back into this
                // controller.
                if (newRowValue != null)
                    newRowValue.OnAlertEnabilityChanged= null;

                newRowValue = new PnlAlertsContainer
                {
                    PnlAlerts = values.ToList(),
                    OnAlertEnabilityChanged = this.OnAlertEnabilityChanged,
                };

                this.SettingItem.Value = newRowValue;
                this.OnValueChanged(this);
            }
        }
        
        /// <summary>
        /// Rows are matched to the alert with PnlAlertItem.Equals, and only a row whose checkbox
        /// differs is updated. The container's items are separate objects from the rows' items, so
        /// the match depends on how that Equals compares.
        /// </summary>
        private void OnAlertEnabilityChanged(PnlAlertItem alert)
        {
            foreach (var alertsControlPlaneViewController in this.alertControlPlaneViewControllers)
            {
                if (alertsControlPlaneViewController.AlertItem.Equals(alert) && alertsControlPlaneViewController.AlertItem.IsChecked!= alert.IsChecked)
                    alertsControlPlaneViewController.Check(alert.IsChecked);
            }
        }
    }
}
