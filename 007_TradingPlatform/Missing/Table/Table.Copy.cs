using System.Linq;
using System.Text;

namespace TradingPlatform.PresentationLayer.Renderers.Table;

/// <summary>The table's copy command (the panels' "Copy" menu item), absent from the repository: written from its callers.</summary>
public partial class Table
{
    /// <summary>
    /// Copies the selected rows (all rows when none is selected) to the clipboard: the shown columns in display order,
    /// tab-separated, the header line first when the table allows it.
    /// </summary>
    public void CopyAction()
    {
        if (!AllowCopyClipboard || clipboardManager == null)
            return;
        var shown = _columns.Where(c => c.Visible).OrderBy(c => c.DisplayIndex).ToList();
        var sb = new StringBuilder();
        if (allowCopyHeaderToClipboard)
            sb.AppendLine(string.Join("\t", shown.Select(c => c.HeaderText)));
        var selected = selectedItemIds?.ToArray() ?? new string[0];
        foreach (TableRow row in rows.ToArray())
        {
            if (row.item == null || (selected.Length > 0 && !selected.Contains(row.item.ItemId)))
                continue;
            sb.AppendLine(string.Join("\t", shown.Select(c => row.GetCellValue(_columns.IndexOf(c)).Item2)));
        }
        clipboardManager.SetTextToClipboard(sb.ToString());
    }
}
