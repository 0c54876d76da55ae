/*
 * Turns a news article into a table row with five columns: time, feed, category, symbol and title.
 * GetCellValue returns a raw value and display text for a column index, and shows the time
 * converted from UTC to the selected time zone. If the article needs its symbols loaded, the
 * symbol cell shows "Loading..." until PopulateSymbols loads them. PopulateSymbols then clears
 * that flag and calls OnUpdate to refresh the row.
 */
namespace NewsPanel;

using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.Table;

internal sealed class NewsHeadlineTableItem : TableItem
{
    /// <summary>
    /// The order of these columns must match the column indices handled in GetCellValue.
    /// </summary>
    private static readonly List<TableColumnDefinition> columnsDefinition =
    [
        new (loc.key("Time"), TableComparingType.DateTime, 25, true, false),
        new (loc.key("Feed"), TableComparingType.String, 17, true, false),
        new (loc.key("Category"), TableComparingType.String, 17, true, false),
        new (loc.key("Symbol"), TableComparingType.String, 17, true, false),
        new (loc.key("Title"), TableComparingType.String, 50, true, false),
    ];

    private readonly NewsArticle article;

    private bool symbolsIsLoadingNow;

    public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

    public override Symbol CurrentSymbol
    {
        // Gives the article's first symbol, or null. The setter ignores assignments.
        get => this.article.Symbols?.FirstOrDefault();
        set { }
    }

    public string ConnectionId => this.article.ConnectionId;

    /// <summary>
    /// This constructor leaves article null, and PopulateSymbols returns early in that case.
    /// </summary>
    public NewsHeadlineTableItem()
    {
    }

    public NewsHeadlineTableItem(NewsArticle article)
    {
        this.article = article;
        this.DataObject = this.article;
        // Set once from the article. Only PopulateSymbols clears it.
        this.symbolsIsLoadingNow = this.article.NeedToLoadSymbols;
    }

    public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
    {
        string? formattedValue = null;
        object? value = null;
        switch (columnIndex)
        {
            case 0: // time
                value = this.article.CreationDate;
                formattedValue = Core.Instance.TimeUtils.GetFormatedDateTime(Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(this.article.CreationDate));
                break;
            case 1: // feed
                value = this.article.Connection.Name;
                formattedValue = this.article.Connection.Name;
                break;
            case 2: // category
                value = this.article.Category;
                formattedValue = this.article.Category;
                break;
            case 3: // symbols
                // While loading, the cell shows "Loading..." even if some symbols already exist.
                // Once loaded, symbols named A and B give "A,B". With no symbols and no loading,
                // both value and text stay null.
                if (this.article.Symbols != null && this.article.Symbols.Any())
                {
                    value = this.article.Symbols;
                    formattedValue = this.symbolsIsLoadingNow ? "Loading..." : string.Join(",", this.article.Symbols.Select(x => x.Name));
                }
                else if (this.symbolsIsLoadingNow)
                    formattedValue = "Loading...";
                break;
            case 4: // title
                value = this.article.Title;
                formattedValue = this.article.Title;
                break;
        }

        // If a column's text is null but its value isn't, the text falls back to ToString.
        if (RequireFormattedValue && formattedValue == null && value != null)
            formattedValue = value.ToString();

        // Either element may be null, for example (null, null) for an unknown column index.
        return (value!, formattedValue!);
    }

    internal void PopulateSymbols()
    {
        if (this.article == null || !this.symbolsIsLoadingNow)
            return;

        try
        {
            this.article.LoadSymbols();
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
        finally
        {
            // The flag is cleared even if loading throws, so the load is not retried and the cell
            // stops showing "Loading...".
            this.symbolsIsLoadingNow = false;
        }

        // Raises the update so the table redraws the symbol cell.
        this.OnUpdate();
    }
}
