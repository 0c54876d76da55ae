/*
 * Groups cell topics that share one table data provider and refreshes them all on each tick of
 * that provider. Adding a cell records its row and column, so each tick asks for one snapshot
 * covering every tracked row and column. Each cell then gets its value, or a fallback when the
 * snapshot lacks it. Dispose unhooks the tick handler and clears all state.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.RTD;
using TradingPlatform.RTD.Resources;

namespace TradingPlatform.RTD.Internal
{
  internal class TableSubscription : IDisposable
  {
    private IRTDTableDataProvider dataProvider;
    private readonly Dictionary<int, TableCellTopic> cells;
    private readonly List<int> rows;
    private readonly List<int> columns;
    public int CellsCount
    {
      get
      {
        return this.cells.Count;
      }
    }
    public TableSubscription(IRTDTableDataProvider provider)
    {
      this.dataProvider = provider;
      this.cells = new Dictionary<int, TableCellTopic>();
      this.rows = new List<int>();
      this.columns = new List<int>();
      this.dataProvider.RTDUpdateTimerTick += new Action(this.OnUpdateTimerTick);
    }
    private void OnUpdateTimerTick()
    {
      // Rows and columns are copied into fresh arrays on each tick, so the provider never holds
      // the live lists.
      RTDTableSnapshot snapshot = this.dataProvider.GetTableSnapshot(this.rows.ToArray(), this.columns.ToArray());
      foreach (KeyValuePair<int, TableCellTopic> keyValuePair in this.cells)
      {
        ValueTuple<object, string, Type> cellItem;
        // A cell absent from the snapshot gets String48 as its value and String49 as its text,
        // with type object. TableCellTopic routes object to its default branch, so the topic
        // receives String49.
        if (!snapshot.TryGetValue(keyValuePair.Value.RowIndex, keyValuePair.Value.ColumnIndex, out cellItem))
          cellItem = new ValueTuple<object, string, Type>((object) StringTable.String48(), StringTable.String49(), typeof (object));
        keyValuePair.Value.Update(cellItem);
      }
    }
    public void AddCell(int topicId, TableCellTopic cell)
    {
      // TryAdd keeps the first cell for a repeated topic id, yet the row and column of the
      // rejected cell are still recorded below.
      this.cells.TryAdd(topicId, cell);
      if (!this.rows.Contains(cell.RowIndex))
        this.rows.Add(cell.RowIndex);
      if (this.columns.Contains(cell.ColumnIndex))
        return;
      this.columns.Add(cell.ColumnIndex);
    }
    public void RemoveCell(int topicId)
    {
      if (!this.cells.ContainsKey(topicId))
        return;
      // Only the cell is dropped; its row and column stay in the lists, so later snapshots still
      // request them.
      this.cells.Remove(topicId);
    }
    public void Dispose()
    {
      if (this.dataProvider != null)
        this.dataProvider.RTDUpdateTimerTick -= new Action(this.OnUpdateTimerTick);
      this.dataProvider = (IRTDTableDataProvider) null;
      this.cells.Clear();
      this.rows.Clear();
      this.columns.Clear();
    }
  }
}
