/*
 * Adapts one report row to a table row. The row constructor copies each cell's label, value and
 * formatting description into two parallel arrays indexed by column. GetCellValue returns the raw
 * value together with either the copied label or a freshly formatted string. A second constructor
 * takes column definitions instead and loads them into a static list shared by every instance, so
 * each new set of columns applies to all items.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Table;

namespace ReportsPanel
{
    class ReportItem : TableItem
    {
        /// <summary>
        /// Read on every GetCellValue call for volume cells, so a change shows on the next read
        /// without rebuilding any items.
        /// </summary>
        public static bool AbbreviateVolumes { get; set; } = false;

        class ValueAndFormattingDescription
        {
            public object Value;
            public IFormattingDescription formattingDescription;
        }

        /// <summary>
        /// Static, so one column list is shared by all items; only the column-definition
        /// constructor rewrites it.
        /// </summary>
        private static readonly List<TableColumnDefinition> columnsDefinition = new List<TableColumnDefinition>();

        private readonly string[] dataLabels;
        private readonly ValueAndFormattingDescription[] dataValues;

        public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

        /// <summary>
        /// columnIndex must lie within the row's cell count. Volume cells get the current
        /// abbreviation flag and the lot-display choice for this symbol's type pushed into their
        /// formatting description before formatting. Other cells that have a description are
        /// formatted by it. Cells without one fall back to the label copied from the report.
        /// </summary>
        public override (object value, string formatted) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            var v = this.dataValues[columnIndex];
            string label = this.dataLabels[columnIndex];
            if (v.formattingDescription is VolumeFormattingDescription fd)
            {
                fd.AbbreviateVolumes = AbbreviateVolumes;
                fd.DisplayQuantityInLots = Application.Instance.NeedDisplayQuantityInLots(this.CurrentSymbol.SymbolType);

                label = fd.GetFormattedData();
            }
            else if (v.formattingDescription != null)
                label = v.formattingDescription.GetFormattedData();
            
            return (v.Value, label);
        }

        /// <summary>
        /// Both arrays are sized to the cell count and filled at the same index, so a label and its
        /// value always belong to the same column.
        /// </summary>
        public ReportItem(ReportRow values)
        {
            this.dataLabels = new string[values.Cells.Count];
            this.dataValues = new ValueAndFormattingDescription[values.Cells.Count];

            for (int i = 0; i < values.Cells.Count; i++)
            {
                this.dataLabels[i] = values.Cells[i].Label;
                this.dataValues[i] = new ValueAndFormattingDescription
                {
                    Value = values.Cells[i].Value,
                    formattingDescription = values.Cells[i].formattingDescription
                };
            }
        }

        /// <summary>
        /// A null argument leaves the shared columns untouched. Otherwise they are cleared and
        /// refilled in the given order. An item built this way has no cell arrays of its own.
        /// </summary>
        public ReportItem(IEnumerable<TableColumnDefinition> values)
        {
            if (values == null)
                return;

            columnsDefinition.Clear();
            foreach (var v in values)
                columnsDefinition.Add(v);
        }
    }
}
