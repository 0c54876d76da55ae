/*
 * Keeps a platform table in step with a bound collection of trading signals. When the "items"
 * value is replaced, the view moves its change subscription to the new collection and rebuilds
 * every row. After that, adds and removes in the collection add and remove single rows. Each row
 * gets side and order-type colors plus two button cells whose commands are bound by key, and those
 * bindings are removed whenever the row goes away. A timer refreshes all items every five seconds
 * until the view is disposed.
 */
using System;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Diagnostics.CodeAnalysis;
using System.Drawing;
using System.Linq;
using System.Threading;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Mvvm;
using TradingPlatform.BusinessLayer.SignalServerWrapper;
using TradingPlatform.PresentationLayer.Plugins.TableViews;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingSignalsPanel.ViewModels;

namespace TradingSignalsPanel.Views
{
    class TradingSignalsView : BindableView
    {
        private ObservableCollection<TradingSignal> tradingSignals;
        private readonly Table table;
        private readonly Timer timer;

        [Bindable("items")]
        private ObservableCollection<TradingSignal> TradingSignals
        {
            get => tradingSignals;
            set
            {
                // The old collection is captured before SetValue so its handler can be detached
                // afterwards; when SetValue reports no change, nothing is rewired or rebuilt.
                var oldTradingSignals = tradingSignals;
                // The view model's own collection is kept (not a copy), so the signals it adds and
                // removes later reach the table through CollectionChanged.
                if (!SetValue(ref tradingSignals, value))
                    return;

                if (oldTradingSignals != null)
                    oldTradingSignals.CollectionChanged -= TradingSignalsOnCollectionChanged;
                if (TradingSignals != null)
                    TradingSignals.CollectionChanged += TradingSignalsOnCollectionChanged;

                RepopulateTable();
            }
        }

        public TradingSignalsView(Table table)
        {
            this.table = table;
            this.table.UpdateSortedColumns();
            // Column settings are applied once here, so these indexes must match the cells that
            // AddRow styles and turns into buttons.
            this.table.columns[8].AllowFiltering = false;
            this.table.columns[1].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            this.table.columns[8].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            this.table.columns[15].ContentAlignment = DataGridViewContentAlignment.MiddleCenter;
            // The first tick comes after five seconds and then every five seconds, on a
            // thread-pool thread.
            timer = new Timer(TimerCallback, null, TimeSpan.FromSeconds(5), TimeSpan.FromSeconds(5));
        }

        protected override void BindContext()
        {
            base.BindContext();

            Bind("items").ApplyValue();
        }

        public override void Dispose()
        {
            // Disabling the timer before disposing it stops further ticks from being scheduled.
            timer.Change(-1, -1);
            timer.Dispose();
            base.Dispose();
        }

        private void TradingSignalsOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // A replace or move carries both lists, so the old row is removed before the new one
            // is added, and each row is found by the signal's UniqueId.
            if (e.OldItems is not null)
            {
                foreach (TradingSignal signal in e.OldItems)
                    RemoveRow(signal);
            }
            if (e.NewItems is not null)
            {
                foreach (TradingSignal signal in e.NewItems) 
                    AddRow(signal);
            }
        }

        private void RepopulateTable()
        {
            // Bindings are removed while the rows still exist to be read, and ClearAll then drops
            // the rows.
            foreach (var row in table.RowsArray)
            {
                UnbindRow(row);
            }

            // Drawing is suspended so that the clear and the row-by-row refill are not drawn one
            // step at a time.
            table.SuspendDrawing = true;
            table.ClearAll();

            foreach (TradingSignal signal in TradingSignals)
            {
                AddRow(signal);
            }

            table.SuspendDrawing = false;
        }

        private void AddRow(TradingSignal signal)
        {
            TableRow tableItem = table.AddItem(new Misc.TradingSignalTableItem(signal));
            // Cell 1 takes the buy or sell color as its background, and any side other than Buy
            // gets the sell color.
            tableItem.cells[1].ForeColor = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            tableItem.cells[1].BackColor = signal.Side == Side.Buy ? Application.Instance.Themes.SelectedTheme.BuyColor : Application.Instance.Themes.SelectedTheme.SellColor;

            if(signal.OrderTypeBehavior == OrderTypeBehavior.MarketOrder)
                tableItem.cells[7].ForeColor = Application.Instance.Themes.SelectedTheme.WarningColor;

            // Cells 8 and 15 become editable button cells, and each binding made for them here is
            // undone by UnbindRow.
            tableItem.cells[8].ReadOnly = false;
            tableItem.cells[8].QuickTableEditingInfo = new TableEditingInfo { ControlType = ControlType.BUTTON };
            Bind(tableItem.cells[8].QuickTableEditingInfo, "command", "openDetailsScreenCommand").ApplyValue();

            tableItem.cells[15].ReadOnly = false;
            tableItem.cells[15].QuickTableEditingInfo = new TableEditingInfo { ControlType = ControlType.BUTTON };
            Bind(tableItem.cells[15].QuickTableEditingInfo, "command", "openOrderEntryCommand").ApplyValue();
        }

        private void RemoveRow(TradingSignal signal)
        {
            // At most one row may carry a signal's id, since SingleOrDefault throws when two
            // match; with no match the call does nothing.
            TableRow? row = table.GetRows<Misc.TradingSignalTableItem>(i => i.ItemId == signal.UniqueId).SingleOrDefault();
            if (row == null)
                return;

            UnbindRow(row);
            table.RemoveItem(row.item.ItemId);
            table.UpdateAllItems(true);
        }

        private void UnbindRow(TableRow row)
        {
            Unbind(row.cells[8].QuickTableEditingInfo);
            Unbind(row.cells[15].QuickTableEditingInfo);
        }

        private void TimerCallback(object state)
        {
            table?.UpdateAllItems(false);
        }
    }
}
