/*
 * Plain view objects that carry one matrix cell or one header line from TableView to the panel. A
 * CellView holds the grid position and cell state, and it also holds text, tooltip and CSS style
 * when TableView.GetData fills it. ColumnView and RowView each pair an id, a name and a header
 * style with a list of cells, which starts empty and is filled by TableView.
 */
namespace CorrelationMatrixPanel.Views
{
    using StatMatrixPanel.Views;
    using System.Collections.Generic;

    internal class CellView
    {
        public int ColumnIndex { get; set; }
        public int RowIndex { get; set; }

        public CellState Type { get; set; }
        public string Text { get; set; }
        public string TooltipText { get; set; }
        public CellStyle Style { get; set; } 
    }

    internal sealed class ColumnView
    {
        public ColumnView(string name, string id, CellStyle headerStyle)
        {
            this.Cells = new List<CellView>();
            this.Id = id;
            this.Name = name;
            this.HeaderStyle = headerStyle;
        }

        public List<CellView> Cells { get; set; }
        public string Id { get; set; }
        public string Name { get; set; }
        public CellStyle HeaderStyle { get; set; }
    }

    internal sealed class RowView 
    {
        public RowView(string name, string id, CellStyle headerStyle)
        {
            this.Cells = new List<CellView>();
            this.Name = name;
            this.Id = id;
            this.HeaderStyle = headerStyle;
        }

        public List<CellView> Cells { get; set; }
        public string Id { get; set; }
        public string Name { get; set; }
        public CellStyle HeaderStyle { get; set; }
    }
}
