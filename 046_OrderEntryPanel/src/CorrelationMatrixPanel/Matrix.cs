/*
 * Keeps a square grid of symbol pairs and fills it with a pairwise statistic computed from aligned
 * close prices. Columns[c].Cells[r] pairs column c's history (primary) with column r's history
 * (slave), so every cell list is indexed in the same order as Columns. Only cells whose column
 * index exceeds their row index are Working and get computed; their mirrors are Dublicate and
 * receive copied values at the end of a pass. AddHistoricalData grows or refreshes the grid,
 * StartCompute runs on a background task, and StopCompute cancels it by swapping the token source.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using StatMatrixPanel;
using PeriodManager = StatMatrixPanel.PeriodManager;
using StatMatrixPanel.Core.Algorithm;
using TradingPlatform.BusinessLayer;

namespace CorrelationMatrixPanel
{
    internal sealed class Matrix
    {
        #region Fields

        /// <summary>
        /// Column order also defines row order: the k-th cell of any column pairs with Columns[k].
        /// </summary>
        internal List<Column> Columns { get; private set; }

        public MatrixStatus Status { get; private set; }
        internal event Action<string, string> OnColumnAdded;

        private const string TOOLTIP_COMPUTE_SUCESS = "";
        private const string TOOLTIP_DIAGONAL = "Remove symbol";
        private const string TOOLTIP_NO_DATA_AVAILABLE = "No data available.";
        private const string TOOLTIP_SYMBOL_DISCONNECTED = "One or both of the symbols are disconnected.";

        private readonly CorrelationParams correlationParams;
        /// <summary>
        /// Holds one entry per symbol, matched with CompareTo; a second entry for the same symbol
        /// goes to UpdateColumn instead.
        /// </summary>
        private readonly List<HistoricalData> historicals;
        private CancellationTokenSource cancellationTokenSource;

        #endregion Fields

        public Matrix(CorrelationParams corrParams)
        {
            this.cancellationTokenSource = new CancellationTokenSource();

            this.correlationParams = corrParams;

            this.historicals = new List<HistoricalData>();
            this.Columns = new List<Column>();
        }


        /// <summary>
        /// For each new column, finds the old column with the same Id and appends, row by row, the
        /// cell pairing it with that row's symbol, then re-marks the state by position. For
        /// example, reordering A,B,C to C,A,B makes C/A and C/B Dublicate and A/C, B/C and B/A
        /// Working. Cells are appended, so the columns passed in are expected to start empty, and
        /// every Id must exist in Columns, since Find returns null otherwise.
        /// </summary>
        internal void ResetColumnsOrder(List<Column> newColumnsOrder)
        {
            for (int col = 0; col < newColumnsOrder.Count; col++)
            {
                var projection = this.Columns.Find(c => c.Id == newColumnsOrder[col].Id);

                for (int row = 0; row < newColumnsOrder.Count; row++)
                {
                    var cell = projection.Cells.Find(c => c.PrimaryHistoricalData.Symbol.Id == newColumnsOrder[col].Id
                     && c.SlaveHistoricalData.Symbol.Id == newColumnsOrder[row].Id);

                    // Diagonal cells (col == row) keep their Diagonal state.
                    if (col != row)
                    {
                        if (col > row)
                            cell.State = CellState.Working;
                        else
                            cell.State = CellState.Dublicate;
                    }

                    newColumnsOrder[col].Cells.Add(cell);
                }
            }

            this.Columns = newColumnsOrder;
        }

        internal void AddHistoricalData(HistoricalData historicalData)
        {
            if (this.historicals.Exists(i => i.Symbol.CompareTo(historicalData.Symbol) == 0))
            {
                this.UpdateColumn(historicalData);
                return;
            }

            this.historicals.Add(historicalData);
            this.AddNewColumn(historicalData);
        }

        private void AddNewColumn(HistoricalData historicalData)
        {
            var column = new Column(historicalData.Symbol);

            // Each existing column contributes a Working cell to the new column and a Dublicate
            // mirror appended as its own new bottom row. Every cell in a column has that column's
            // history as primary, so its first cell supplies it.
            foreach (var c in this.Columns)
            {
                var refH = c.Cells.First().PrimaryHistoricalData;
                column.Cells.Add(new Cell() { PrimaryHistoricalData = historicalData, SlaveHistoricalData = refH, State = CellState.Working });
                c.Cells.Add(new Cell() { PrimaryHistoricalData = refH, SlaveHistoricalData = historicalData, State = CellState.Dublicate });
            }

            // Added last, so the diagonal cell lands at the index equal to the new column's
            // position, with a fixed value of 1.00.
            column.Cells.Add(new Cell() { PrimaryHistoricalData = historicalData, SlaveHistoricalData = historicalData, State = CellState.Diagonal, TooltipText = TOOLTIP_DIAGONAL, Value = 1.00 });

            this.Columns.Add(column);

            this.OnColumnAdded?.Invoke(column.Name, column.Id);
        }

        /// <summary>
        /// Refreshes every cell that references the symbol: the primary of each cell in its own
        /// column and, at that column's index, the slave of each column's cell, diagonal included.
        /// First throws if no column has the symbol's Id.
        /// </summary>
        private void UpdateColumn(HistoricalData historicalData)
        {
            var column = this.Columns.First(c => c.Id == historicalData.Symbol.Id);

            foreach (var cell in column.Cells)
                cell.PrimaryHistoricalData = historicalData;

            var index = this.Columns.IndexOf(column);

            for (int i = 0; i < this.Columns.Count; i++)
                this.Columns[i].Cells[index].SlaveHistoricalData = historicalData;
        }

        internal void Clear()
        {
            this.historicals.Clear();

            foreach (var column in this.Columns)
                column.Cells.Clear();

            this.Columns.Clear();
        }

        public async Task StartCompute()
        {
            // Status is set back to Ready at the end, even when the pass is cancelled.
            this.Status = MatrixStatus.Calculation;
            var algorithm = this.GetAlgorithm(this.correlationParams.Algorithm);

            var token = this.cancellationTokenSource.Token;

            await Task.Factory.StartNew(() =>
            {
                // ToArray takes snapshots, so columns or cells added or removed during the pass do
                // not break enumeration.
                foreach (var column in this.Columns.ToArray())
                {
                    if (token.IsCancellationRequested)
                        break;

                    foreach (var cell in column.Cells.ToArray())
                    {
                        if (token.IsCancellationRequested)
                            break;

                        if (cell.State != CellState.Working)
                            continue;

                        // disconnected
                        if (cell.PrimaryHistoricalData.Symbol.State == BusinessObjectState.Disconnected || cell.SlaveHistoricalData.Symbol.State == BusinessObjectState.Disconnected)
                        {
                            // A disconnected symbol on either side yields NaN without syncing any
                            // data.
                            cell.Value = double.NaN;
                            cell.TooltipText = TOOLTIP_SYMBOL_DISCONNECTED;
                            continue;
                        }

                        // SyncCell merges new bars into the cell's leftData and rightData before
                        // the arrays are read.
                        this.SyncCell(cell);
                        if (token.IsCancellationRequested)
                            break;

                        var left = cell.leftData.Values.ToArray();
                        var right = cell.rightData.Values.ToArray();

                        // ничего нет
                        if (left.Length == 0 || right.Length == 0)
                        {
                            cell.Value = double.NaN;
                            cell.TooltipText = TOOLTIP_NO_DATA_AVAILABLE;
                            continue;
                        }

                        // Rounded to two decimals with Math.Round's default to-even midpoint rule;
                        // for example, 0.8765 gives 0.88.
                        cell.Value = Math.Round(algorithm.Calculate(ref left, ref right), 2);
                        cell.TooltipText = TOOLTIP_COMPUTE_SUCESS;
                    }
                }

                // Copies each Working cell Columns[i].Cells[j] to its mirror Columns[j].Cells[i].
                // A column's Working cells are exactly those before its diagonal, so the inner
                // loop stops there. With A,B,C, column C copies C/A and C/B into columns A and B,
                // then reaches C/C and stops.
                for (int i = 0; i < this.Columns.Count; i++)
                {
                    if (token.IsCancellationRequested)
                        break;

                    for (int j = 0; j < this.Columns[i].Cells.Count; j++)
                    {
                        if (token.IsCancellationRequested || this.Columns[i].Cells[j].State != CellState.Working)
                            break;

                        this.Columns[j].Cells[i].Value = this.Columns[i].Cells[j].Value;
                        this.Columns[j].Cells[i].TooltipText = this.Columns[i].Cells[j].TooltipText;
                    }
                }

                this.Status = MatrixStatus.Ready;
            }, token);
        }

        private IAlgorithm GetAlgorithm(AlgorithmType algorithm)
        {
            // AlgorithmType.RSquare selects RSquaredAlgorithm; every other value falls back to
            // CorrelationAlgorithm.
            return algorithm == AlgorithmType.RSquare ? new RSquaredAlgorithm() : new CorrelationAlgorithm();
        }

        internal void RemoveHistoricalDataBySymbolName(string primary)
        {
            // Removing the column and the matching row cell from every remaining column keeps cell
            // indices aligned with column indices.
            this.Columns.RemoveAll(c => c.Symbol.Name == primary);
            this.historicals.RemoveAll(h => h.Symbol.Name == primary);

            for (int i = 0; i < this.Columns.Count; i++)
                this.Columns[i].Cells.RemoveAll(cell => cell.PrimaryHistoricalData.Symbol.Name == primary || cell.SlaveHistoricalData.Symbol.Name == primary);
        }

        public void StopCompute()
        {
            // Same cancel-and-replace pattern as in HistoryLoader.Stop; Status is left unchanged
            // here.
            this.cancellationTokenSource.Cancel();
            this.cancellationTokenSource = new CancellationTokenSource();
        }

        /// <summary>
        /// Aligns the two histories by bar time and stores matching close prices in leftData and
        /// rightData, keyed by that time. Existing keys are overwritten, so repeated calls store no
        /// duplicate points. Exceptions are logged, and the cell keeps whatever was stored before
        /// the failure.
        /// </summary>
        private void SyncCell(Cell cell)
        {
            try
            {
                // не чего синкать
                if (cell.PrimaryHistoricalData.Count <= 0 || cell.SlaveHistoricalData.Count <= 0)
                    return;

                int leftIdx = 0;
                int rightIdx = 0;

                // сколько не заполнено
                int leftZeroValues = cell.leftData.Count;

                // With the DAY1 time frame, times are cut to the date, so daily bars stamped at
                // different hours on the same day still match.
                DateTime leftInit = this.correlationParams.TimeFrame == PeriodManager.TimeFrame.DAY1.Value
                    ? cell.PrimaryHistoricalData[0, SeekOriginHistory.End].TimeLeft.Date
                    : cell.PrimaryHistoricalData[0, SeekOriginHistory.End].TimeLeft;

                // LeftRange is the time of the bar at index 0 from End, minus Range; stored points
                // older than it are trimmed below.
                cell.LeftRange = leftInit.AddTicks(-this.correlationParams.Range.Ticks);
                // Two-pointer merge: on equal times the pair is stored and both indices advance;
                // otherwise only the side with the later time advances, skipping a bar the other
                // series lacks. For example, with left 12:00, 11:00 and right 12:00, 10:00, the
                // loop stores 12:00, steps left past 11:00 and ends when left runs out.
                while (leftIdx < cell.PrimaryHistoricalData.Count && rightIdx < cell.SlaveHistoricalData.Count)
                {

                    var leftHi = cell.PrimaryHistoricalData[leftIdx, SeekOriginHistory.End];
                    var rightHi = cell.SlaveHistoricalData[rightIdx, SeekOriginHistory.End];

                    DateTime leftTime = this.correlationParams.TimeFrame == PeriodManager.TimeFrame.DAY1.Value ? leftHi.TimeLeft.Date : leftHi.TimeLeft;
                    DateTime rightTime = this.correlationParams.TimeFrame == PeriodManager.TimeFrame.DAY1.Value ? rightHi.TimeLeft.Date : rightHi.TimeLeft;

                    if (leftTime.Ticks == rightTime.Ticks)
                    {
                        cell.leftData[leftTime] = leftHi[PriceType.Close];
                        cell.rightData[leftTime] = rightHi[PriceType.Close];


                        // Once RightRange is set, a later sync stops right after storing the point
                        // at that time.
                        if (cell.RightRange.CompareTo(leftTime) == 0)
                            break;

                        leftIdx++;
                        rightIdx++;
                    }
                    else if (leftTime.Ticks > rightTime.Ticks)
                        leftIdx++;
                    else if (leftTime.Ticks < rightTime.Ticks)
                        rightIdx++;
                }

                //вырезаем лишнее
                bool remove = leftZeroValues != cell.leftData.Count;
                // On the first sync that stores data, RightRange is set from the first stored key.
                // After that, trimming runs only when this call added keys, and it removes every
                // point older than LeftRange from both collections.
                if (cell.leftData.Any())
                {
                    if (cell.RightRange == DateTime.MinValue)
                        cell.RightRange = cell.leftData.First().Key;
                    else
                        if (remove)
                    {
                        var arrows = cell.leftData.Where(k => k.Key.Ticks < cell.LeftRange.Ticks).ToList();
                        foreach (var arrow in arrows)
                        {
                            if (cell.leftData.ContainsKey(arrow.Key))
                                cell.leftData.Remove(arrow.Key);

                            if (cell.rightData.ContainsKey(arrow.Key))
                                cell.rightData.Remove(arrow.Key);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }
    }
}
