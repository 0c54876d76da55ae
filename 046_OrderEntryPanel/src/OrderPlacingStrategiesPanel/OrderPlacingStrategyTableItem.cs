/*
 * Shows one OrderPlacingStrategy as a table row with nine columns. The constructor subscribes to
 * the strategy's StateChanged and refreshes the row on each change; Dispose unsubscribes.
 * GetCellValue reads values from the strategy and its last place request, and caches the
 * order-parameter text the first time it is non-empty. ProcessAction performs the action shown in
 * the Action column on a background task.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Modules;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace OrderPlacingStrategiesPanel
{
    internal sealed class OrderPlacingStrategyTableItem : TableItem
    {
        /// <summary>
        /// This is the seventh entry in columnsDefinition, the column that shows CANCEL or REMOVE
        /// and whose click goes to ProcessAction.
        /// </summary>
        public const int ACTION_COLUMN_INDEX = 6;

        private static readonly List<TableColumnDefinition> columnsDefinition = new()
        {
            new TableColumnDefinition (loc.key ("Start time"), TableComparingType.DateTime, 20, true),
            new TableColumnDefinition (loc.key ("Status"), TableComparingType.String, 10, true),
            new TableColumnDefinition (loc.key ("Name"), TableComparingType.String, 20, true),
            new TableColumnDefinition (loc.key ("Symbol"), TableComparingType.String, 10, true),
            new TableColumnDefinition (loc.key ("Connection"), TableComparingType.String, 20, true),
            new TableColumnDefinition (loc.key ("Parameters"), TableComparingType.String, 40, true),
            new TableColumnDefinition (loc.key ("Action"), TableComparingType.String, 10, true),
            new TableColumnDefinition (loc.key ("Order parameters"), TableComparingType.String, 50, true),
            new TableColumnDefinition (loc.key ("Account"), TableComparingType.String, 10, true),
        };

        private readonly OrderPlacingStrategy asociatedStrategy;
        /// <summary>
        /// Cache for column 7. An empty string counts as not cached, so an empty result is rebuilt
        /// on every read until it has text.
        /// </summary>
        private string placeRequestParametersDescription;

        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        public OrderPlacingStrategyTableItem()
            : base()
        {
        }

        public OrderPlacingStrategyTableItem(OrderPlacingStrategy placeOrderStrategy)
            : base()
        {
            this.asociatedStrategy = placeOrderStrategy;
            this.asociatedStrategy.StateChanged += AsociatedStrategy_StateChanged;
            // DataObject exposes the strategy itself through the table item.
            this.DataObject = placeOrderStrategy;
        }

        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string formattedValue = null;
            object value = null;

            switch (columnIndex)
            {
                case 0:
                    value = asociatedStrategy.CreationTime;
                    // The raw value stays in UTC for sorting, while the display string uses the
                    // selected time zone.
                    formattedValue = Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(asociatedStrategy.CreationTime).ToString("G", CultureInfo.DefaultThreadCurrentUICulture);
                    break;
                case 1:
                    value = asociatedStrategy.State;
                    break;
                case 2:
                    value = asociatedStrategy.Name;
                    break;
                case 3:
                    // This is null before any place request exists, and the row then returns
                    // (null, null) for this column. The same applies to the connection and account
                    // columns.
                    value = this.asociatedStrategy.LastPlaceRequest?.Symbol?.Name;
                    break;
                case 4:
                    value = this.asociatedStrategy.LastPlaceRequest?.Symbol?.Connection?.Name;
                    break;
                case 5:
                    value = asociatedStrategy.FormatParameters();
                    break;
                case 6:
                    // WaitConditions shows CANCEL and every other state shows REMOVE, which
                    // follows the first and last branches of ProcessAction.
                    value = asociatedStrategy.State switch
                    {
                        OrderPlacingStrategyState.WaitConditions => loc._("Cancel").ToUpper(),
                        _ => loc._("Remove").ToUpper(),
                    };
                    break;
                case 7:
                    if (!string.IsNullOrEmpty(this.placeRequestParametersDescription))
                    {
                        value = this.placeRequestParametersDescription;
                    }
                    else
                    {
                        // The assignment stores the result in the cache as it returns it.
                        value = this.placeRequestParametersDescription = GetShortMessage(this.asociatedStrategy?.LastPlaceRequest);
                    }

                    break;
                case 8:
                    value = this.asociatedStrategy.LastPlaceRequest?.Account?.Name;
                    break;
            }

            if (RequireFormattedValue && formattedValue == null && value != null)
            {
                formattedValue = value.ToString();
            }

            return (value, formattedValue);
        }

        /// <summary>
        /// Returns null when there are no parameters. Returns an empty string when there is no
        /// order type or it yields no deal ticket items. Otherwise it joins the items, ordered by
        /// SortIndex, as "key: value; " pairs.
        /// </summary>
        private static string GetShortMessage(PlaceOrderRequestParameters parameters)
        {
            if (parameters == null)
            {
                return null;
            }

            IOrderedEnumerable<DealTicketItem> dealTicketItems = parameters.OrderType?.GetDealTicketItems(parameters)?.OrderBy(i => i.SortIndex);
            if (dealTicketItems == null)
            {
                return string.Empty;
            }

            StringBuilder message = new StringBuilder();
            foreach (var item in dealTicketItems)
            {
                // Connection, symbol and account are left out here because they have their own
                // columns; date/time and source are also dropped.
                if (item.Key is not ("Connection" or "Symbol" or "Date/Time" or "Source" or "Account"))
                {
                    var keyName = item.Key + ": ";
                    // Side and order type appear as bare values. For example, Side=Buy, Order
                    // type=Limit and Quantity=1 give "Buy; Limit; Quantity: 1; ".
                    if (item.Key is "Side" or "Order type")
                    {
                        keyName = string.Empty;
                    }

                    message.Append($"{keyName}{item.FormattedValue}; ");
                }
            }

            return message.ToString();
        }

        /// <summary>
        /// The id comes from the associated strategy's hash code, not from the row instance.
        /// </summary>
        public override string ItemId => this.asociatedStrategy.GetHashCode().ToString();

        public override void Dispose()
        {
            // The parameterless constructor leaves no strategy, so there is no handler to remove.
            if (this.asociatedStrategy != null)
            {
                this.asociatedStrategy.StateChanged -= AsociatedStrategy_StateChanged;
            }

            base.Dispose();
        }

        internal void ProcessAction()
        {
            if (this.asociatedStrategy == null) return;

            switch (this.asociatedStrategy.State)
            {
                case OrderPlacingStrategyState.WaitConditions:
                    // The call runs on a task that is not awaited, so the caller returns at once.
                    // A result or exception from it is not observed here.
                    Task.Factory.StartNew(() => { this.asociatedStrategy.Cancel(); });
                    break;

                // Nothing is done while the strategy is processing.
                case OrderPlacingStrategyState.Processing:
                    break;

                default:
                    Task.Factory.StartNew(() => this.asociatedStrategy.Remove());
                    break;
            }
        }

        private void AsociatedStrategy_StateChanged(OrderPlacingStrategyState obj)
        {
            // Raising the update makes the table redraw the row, which refreshes the status and
            // action columns that depend on the state.
            base.OnUpdate();
        }
    }
}
