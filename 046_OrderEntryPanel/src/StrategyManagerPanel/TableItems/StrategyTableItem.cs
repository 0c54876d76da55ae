/*
 * Table row for one strategy in the strategy manager table. The constructor ties the row to a
 * StrategyWrapper and also stores it as DataObject. GetCellValue maps each column ID constant to a
 * value read from the wrapper and its strategy, and falls back to the value's ToString for the
 * formatted text. Symbol and account are read and written through ICurrentSymbol and
 * ICurrentAccount, so strategies without those interfaces show empty cells and ignore assignments.
 */
using StrategyManagerPanel.Service;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace StrategyManagerPanel.TableItems
{
    sealed class StrategyTableItem : TableItem
    {
        /// <summary>
        /// These IDs match positions in ColumnsDefinition, so the list order and these constants
        /// must change together.
        /// </summary>
        internal const int NAME_COLUMN_ID = 0;
        internal const int INSTANCE_NAME_COLUMN_ID = 1;
        internal const int STATUS_COLUMN_ID = 2;
        internal const int SYMBOL_COLUMN_ID = 3;
        internal const int ACCOUNT_COLUMN_ID = 4;
        internal const int SETTINGS_COLUMN_ID = 5;
        internal const int ACTION_COLUMN_ID = 6;
        internal const int REMOVE_COLUMN_ID = 7;
        internal const int UPDATE_COLUMN_ID = 8;

        public override Symbol CurrentSymbol
        {
            // Null when no wrapper is set or the strategy does not expose a current symbol.
            get => (StrategyWrapper?.Strategy as ICurrentSymbol)?.CurrentSymbol;
            set
            {
                // Assignments are silently dropped for strategies without ICurrentSymbol.
                if (StrategyWrapper?.Strategy is not ICurrentSymbol strategy)
                    return;

                strategy.CurrentSymbol = value;
            }
        }

        public override Account CurrentAccount
        {
            get => (StrategyWrapper?.Strategy as ICurrentAccount)?.CurrentAccount;
            set
            {
                // Assignments are silently dropped for strategies without ICurrentAccount.
                if (StrategyWrapper?.Strategy is not ICurrentAccount strategy)
                    return;

                strategy.CurrentAccount = value;
            }
        }

        public StrategyWrapper StrategyWrapper { get; private set; }

        /// <summary>
        /// Leaves StrategyWrapper null; GetCellValue expects a wrapper, which only the other
        /// constructor sets.
        /// </summary>
        public StrategyTableItem() { }

        public StrategyTableItem(StrategyWrapper strategyWrapper) : this()
        {
            this.StrategyWrapper = strategyWrapper;
            this.DataObject = strategyWrapper;
        }

        /// <summary>
        /// A new list is built on every read. MenuIndex, not list position, orders the menu, which
        /// puts Update (700) before Remove (800).
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition => new()
        {
            new TableColumnDefinition(loc.key("Strategy name"), TableComparingType.String)
            {
                HeaderToolTip = loc.key("Strategy name"),
                Visible = true,
                AllowGrouping = true,
                MenuIndex = 100
            },
            new TableColumnDefinition(loc.key("Instance name"), TableComparingType.String)
            {
                HeaderToolTip = loc.key("Instance name"),
                Visible = true,
                AllowGrouping = true,
                MenuIndex = 150
            },
            new TableColumnDefinition(loc.key("Status"), TableComparingType.String)
            {
                HeaderToolTip = loc.key("Strategy status"),
                Visible = true,
                AllowGrouping = true,
                MenuIndex = 200
            },
            new TableColumnDefinition(loc.key("Symbol"), TableComparingType.String)
            {
                HeaderToolTip = loc.key("Strategy symbol"),
                Visible = true,
                AllowGrouping = true,
                MenuIndex = 300
            },
            new TableColumnDefinition(loc.key("Account"), TableComparingType.String)
            {
                HeaderToolTip = loc.key("Strategy account"),
                Visible = true,
                AllowGrouping = true,
                MenuIndex = 400
            },
            new TableColumnDefinition(loc.key("Settings"), TableComparingType.String)
            {
                HeaderToolTip = loc.key("Show strategy settings"),
                Visible = true,
                MenuIndex = 500
            },
            new TableColumnDefinition(loc.key("Action"), TableComparingType.String)
            {
                HeaderToolTip = loc.key("Strategy actions"),
                Visible = true,
                MenuIndex = 600
            },
            new TableColumnDefinition(loc.key("Remove"), TableComparingType.String)
            {
                HeaderToolTip = loc.key("Remove stragety"),
                Visible = true,
                MenuIndex = 800
            },
            new TableColumnDefinition(loc.key("Update"), TableComparingType.String)
            {
                HeaderToolTip = loc.key("Update strategy"),
                Visible = true,
                MenuIndex = 700
            },
        };

        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            object value = null;
            string formattedValue = null;

            switch (columnIndex)
            {
                case NAME_COLUMN_ID:
                    value = this.StrategyWrapper.CustomStrategyName;
                    break;
                case INSTANCE_NAME_COLUMN_ID:
                    value = this.StrategyWrapper.Strategy.InstanceName;
                    break;
                case STATUS_COLUMN_ID:
                    // The state enum itself is the value; its ToString becomes the formatted text.
                    value = StrategyWrapper.Strategy.State;
                    break;
                case SYMBOL_COLUMN_ID:
                    if (this.StrategyWrapper.Strategy is ICurrentSymbol strategy && strategy.CurrentSymbol != null)
                    {
                        value = strategy.CurrentSymbol.Name;
                    }
                    break;
                case ACCOUNT_COLUMN_ID:
                    if (this.StrategyWrapper.Strategy is ICurrentAccount strategyAccount && strategyAccount.CurrentAccount != null)
                    {
                        // The value stays the bare account name, while the formatted text adds the
                        // connection, e.g. "Acc1 (Conn1)".
                        value = strategyAccount.CurrentAccount.GetCurrentName();

                        if (strategyAccount.CurrentAccount.Connection != null)
                        {
                            formattedValue = $"{value} ({strategyAccount.CurrentAccount.Connection.Name})";
                        }
                    }
                    break;
                case ACTION_COLUMN_ID:
                    value = StrategyWrapper.CurrentActiveActionText;
                    break;
                case UPDATE_COLUMN_ID:
                    // Null leaves the Update cell empty when no new version exists.
                    value = StrategyWrapper.NewVersionAvailable ? loc._("Update") : null;
                    break;
            }

            // Settings and Remove, and Symbol or Account when unset, end up with a null value and
            // null text; when RequireFormattedValue is false, only the account case supplies text.
            if (RequireFormattedValue && formattedValue == null && value != null)
                formattedValue = value.ToString();

            return (value, formattedValue);
        }

        /// <summary>
        /// Only drops the DataObject reference; the wrapper is not disposed here.
        /// </summary>
        public override void Dispose() => this.DataObject = null;
    }
}
