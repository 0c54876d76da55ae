/*
 * Represents one table row for a single aggregation of a historical symbol over a date interval.
 * The full constructor starts a background task that asks the symbol for its info under that
 * aggregation, stores the item count and calls OnUpdate so the row can refresh. The cancellation
 * source created there is cancelled and disposed in Dispose, so a query that has not started yet
 * is skipped.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace HistoricalSymbolsManagerScreenPlugin
{
    internal sealed partial class AvaliableHistoryDataTableItem : TableItem
    {
        /// <summary>
        /// Static, so every row shares one list of four columns, each 70 wide.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new()
        {
            new TableColumnDefinition(loc.key("Type"), TableComparingType.String, 70),
            new TableColumnDefinition(loc.key("From"), TableComparingType.Date, 70),
            new TableColumnDefinition(loc.key("To"), TableComparingType.Date, 70),
            new TableColumnDefinition(loc.key("Points"), TableComparingType.Integer, 70),
        };

        private readonly HistoricalSymbol hSymbol;
        public readonly HistoryAggregation Aggregation;
        public readonly Interval<DateTime> DateHistoryInterval;

        private readonly CancellationTokenSource cts;

        /// <summary>
        /// Stays null until the background query succeeds, and stays null if the query throws.
        /// </summary>
        private long? barsCount = null;

        public override List<TableColumnDefinition> ColumnsDefinition
        {
            get
            {
                return columnsDefinition;
            }
        }

        /// <summary>
        /// This constructor leaves cts null, so Dispose skips cancellation and no query is started.
        /// </summary>
        public AvaliableHistoryDataTableItem()
        { }

        public AvaliableHistoryDataTableItem(
            HistoricalSymbol hSymbol, 
            HistoryAggregation aggregation, 
            Interval<DateTime> interval)
        {
            this.hSymbol = hSymbol;
            this.Aggregation = aggregation;
            this.DateHistoryInterval = interval;

            this.cts = new CancellationTokenSource();

            this.FillCountInfo(this.cts.Token);
        }

        private void FillCountInfo(CancellationToken token)
        {
            _ = Task.Factory.StartNew(() =>
              {
                  try
                  {
                      // The token given to StartNew only stops a task that has not been scheduled
                      // yet; this check also covers a cancellation that arrives after scheduling
                      // but before the work runs.
                      if (token.IsCancellationRequested)
                      {
                          return;
                      }

                      var info = hSymbol.GetInfo(new(id: hSymbol.Id, agregation: this.Aggregation));
                      this.barsCount = info.ItemsCount;

                      this.OnUpdate();
                  }
                  catch (Exception ex)
                  {
                      // Errors are logged here because the returned task is discarded and nothing
                      // else would observe them.
                      Core.Instance.Loggers.Log(ex);
                  }
              }, 
            token);
        }

        public override void Dispose()
        {
            if (this.cts != null)
            {
                this.cts.Cancel();
                this.cts.Dispose();
            }

            base.Dispose();
        }
    }
}
