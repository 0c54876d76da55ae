/*
 * Shows the currency exposure table for one account chosen from a toolbar and hands row upkeep to
 * the manager. Initialize builds the account selector and the toolbar, creates the manager over
 * the table, and subscribes to Core's position added and removed events. Those events are
 * forwarded only for positions of the selected account. Populate and every account change rebuild
 * the rows from scratch, each async timer tick recalculates all amounts and refreshes their rows,
 * and Dispose releases the manager and detaches the Core handlers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.PresentationLayer.Renderers.Toolbar;

namespace CurrencyExposurePanel
{
    public sealed class CurrencyExposurePanel : TablePlugin, ICustomizable, ILocalizable
    {
        private CurrencyExposureManager currencyExposureManager;

        private ToolBarRenderer toolBarRenderer;
        private ToolBarRendererAccountItem accountController;

        public static PluginInfo GetInfo()
        {
            return new PluginInfo
            {
                Name = "CurrencyExposurePanel",
                Title = loc.key("Currencies exposure"),
                Group = PluginGroup.Informational,
                ShortName = "CE",
                SortIndex = 30,
                HelpURL = "https://help.example/informational-panels/currencies-exposure",
                WindowParameters = new NativeWindowParameters(NativeWindowParameters.Panel)
                {
                    BrowserUsageType = BrowserUsageType.Bind
                },
                CustomProperties = new Dictionary<string, object> { { ALLOW_MANUAL_CREATION, true } }
            };
        }

        public override Account CurrentAccount
        {
            get => this.accountController?.SelectedAccount;
            set
            {
                if (this.CurrentAccount == value)
                    return;

                // Before Initialize the selector does not exist, and the value is dropped.
                if (this.accountController != null)
                    this.accountController.SelectedAccount = value;
            }
        }

        /// <summary>
        /// Supplies a row with no exposure object; only its column definitions carry data.
        /// </summary>
        protected override TableItem AssociatedTableItem => new CurrencyExposureItem();

        protected override ToolBarRenderer TopToolBar => this.toolBarRenderer;

        public override Size DefaultSize => new Size(this.UnitSize.Width, this.UnitSize.Height);

        public override void Initialize()
        {
            base.Initialize();

            this.accountController = new ToolBarRendererAccountItem { Owner = this };
            accountController.ValueChanged += AccountController_ValueChanged;

            this.toolBarRenderer = new ToolBarRenderer(this.Window);
            this.toolBarRenderer.Initialize();
            this.toolBarRenderer.Padding = new NativeThickness(3, 5, 0, 0);

            this.toolBarRenderer.AddItem(this.accountController);

            this.currencyExposureManager = new CurrencyExposureManager(this.table);

            // Core events drive incremental updates between full rebuilds; they are detached again
            // in Dispose.
            Core.Instance.PositionAdded += Instance_PositionAdded;
            Core.Instance.PositionRemoved += Instance_PositionRemoved;

            this.CustomPluginTitle = new TablePluginTitle(this.table);
            this.AllowDataExport = true;

            this.Localize();
        }

        protected override void OnLayoutUpdated()
        {
            base.OnLayoutUpdated();

            // The table is pushed down by 30 when the toolbar shows, matching the toolbar's fixed
            // height of 30 set below.
            if (this.table != null)
                this.table.Layout.Margin = this.NonClientMargin.AddTop(this.ShowToolBar ? 30 : 0);

            if (this.toolBarRenderer != null)
            {
                this.toolBarRenderer.Layout.Margin = this.NonClientMargin;
                this.toolBarRenderer.Layout.VerticalAlignment = NativeVerticalAlignment.Top;
                this.toolBarRenderer.Layout.Height = 30;
            }

        }

        public override void Populate(PluginParameters args = null)
        {
            base.Populate(args);

            this.accountController.Populate();
            // A selection the controller already has is kept, otherwise the first account is
            // taken; with no accounts this is null, and Repopulate then includes positions of
            // every account.
            this.accountController.SelectedAccount = CurrentAccount ?? Core.Instance.Accounts.FirstOrDefault();
            this.currencyExposureManager.Repopulate(this.accountController.SelectedAccount);
        }

        public override void Dispose()
        {
            this.currencyExposureManager.Dispose();
            Core.Instance.PositionAdded -= Instance_PositionAdded;
            Core.Instance.PositionRemoved -= Instance_PositionRemoved;

            base.Dispose();
        }

        public override void OnAsyncTimer()
        {
            if (this.table == null)
                return;

            base.OnAsyncTimer();

            if (this.currencyExposureManager.CurrencyExpositions != null)
            {
                // Rows are copied to an array so that recalculation works on a fixed set while
                // positions may be added or removed.
                CurrencyExposureItem[] arr = new CurrencyExposureItem[this.currencyExposureManager.CurrencyExpositions.Count];
                this.currencyExposureManager.CurrencyExpositions.Values.CopyTo(arr, 0);

                // Amounts and gross P/L are recomputed for every row on every tick, not only when
                // position events arrive.
                for (int i = 0; i < arr.Length; i++)
                {
                    ((CurrencyExposureDataObject)arr[i].DataObject).RecalcAmount();
                    arr[i].OnUpdate();
                }
            }
        }

        private void Instance_PositionAdded(Position obj)
        {
            // Only positions of the selected account reach the manager, matching the filter
            // Repopulate applies.
            if (this.CurrentAccount == obj.Account)
            {
                this.currencyExposureManager.AddPosition(obj);
            }
        }

        private void Instance_PositionRemoved(Position obj)
        {
            if (this.CurrentAccount == obj.Account)
            {
                this.currencyExposureManager.RemovePosition(obj);
            }
        }

        private void AccountController_ValueChanged()
        {
            // Switching accounts rebuilds the whole table and updates the title to match the new
            // selection.
            this.currencyExposureManager.Repopulate(accountController.SelectedAccount);
            this.UpdateTitle();
        }
    }
}
