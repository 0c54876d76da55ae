/*
 * Represents one symbol map as a table row: all rows share seven fixed columns, and each cell's
 * value is computed from the map whenever it is asked for. The constructor subscribes to the
 * platform's symbol-mapping MapUpdated event, and the handler calls OnUpdate only for events about
 * this row's map. Dispose unsubscribes and sets the map to null, after which every cell reads as
 * empty. A row built from a null map has empty cells and never subscribes.
 */
namespace SymbolsMappingPanel;

using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Extensions;
using TradingPlatform.PresentationLayer.Renderers.Table;

internal sealed class SymbolMapTableItem : TableItem
{
    /// <summary>
    /// These indices must match the order of entries in columnsDefinition, because GetCellValue
    /// switches on the index it is given. The last three are internal so other classes in this
    /// assembly can refer to those columns.
    /// </summary>
    private const int INDEX_TRADABLE_SYMBOL = 0;
    private const int INDEX_TRADABLE_CONNECTION = 1;
    private const int INDEX_DATA_SYMBOL = 2;
    private const int INDEX_DATA_CONNECTION = 3;
    internal const int INDEX_IS_ACTIVE = 4;
    internal const int INDEX_SETTINGS = 5;
    internal const int INDEX_REMOVE = 6;

    /// <summary>
    /// Static, so every row returns the same list instance; the entry at position i is the column
    /// for index constant i.
    /// </summary>
    private static List<TableColumnDefinition> columnsDefinition = new()
    {
        new(loc.key("Tradable symbol"), TableComparingType.Default, 70)
        {
            HeaderToolTip = loc.key("Tradable symbol"),
            AllowGrouping = true
        },
        new(loc.key("Tradable connection"), TableComparingType.Default, 70)
        {
            HeaderToolTip = loc.key("Tradable connection"),
            AllowGrouping = true
        },
        new(loc.key("Data symbol"), TableComparingType.Default, 70)
        {
            HeaderToolTip = loc.key("Data symbol"),
            AllowGrouping = true
        },
        new(loc.key("Data connection"), TableComparingType.Default, 70)
        {
            HeaderToolTip = loc.key("Data connection"),
            AllowGrouping = true
        },
        new(loc.key("Active"), TableComparingType.Default, 70)
        {
            HeaderToolTip = loc.key("Is active"),
            Width = 40,
        },
        new(loc.key("Settings"), TableComparingType.Default, 70)
        {
            HeaderToolTip = loc.key("Settings"),
            Width = 40,
        },
        new(loc.key("Remove"), TableComparingType.Default, 70)
        {
            HeaderToolTip = loc.key("Remove"),
            Width = 40,
        },
    };

    /// <summary>
    /// The getter reports the map's tradable symbol, or null once Map is null. The setter forwards
    /// to the base class, so a value set here is not what the getter later returns.
    /// </summary>
    public override Symbol CurrentSymbol
    {
        get => this.Map?.TradableSymbol;
        set => base.CurrentSymbol = value;
    }
    public SymbolMap Map { get; private set; }
    public override List<TableColumnDefinition> ColumnsDefinition => columnsDefinition;

    /// <summary>
    /// With a null map the constructor returns early: DataObject and Map stay unset and no
    /// MapUpdated subscription is made.
    /// </summary>
    public SymbolMapTableItem(SymbolMap map)
    {
        if (map == null)
            return;

        this.DataObject = map;
        this.Map = map;

        Core.Instance.SymbolsMapping.MapUpdated += SymbolsMapping_MapUpdated;
    }

    public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
    {
        string formattedValue = null;
        object value = null;

        // This covers a row built from a null map and any row after Dispose, where both parts of
        // the result are null.
        if (this.Map == null)
            return (value, formattedValue);

        switch (columnIndex)
        {
            case INDEX_TRADABLE_SYMBOL:
                value = this.Map.TradableSymbol.Name;
                break;

            case INDEX_TRADABLE_CONNECTION:
                // The connection is looked up by the symbol's ConnectionId; the null-conditional
                // turns a missing entry's name into null.
                value = Core.Instance.Connections[this.Map.TradableSymbol.ConnectionId]?.Name;
                break;

            case INDEX_DATA_SYMBOL:
                // With no mapped symbols the cell shows "N/A", with one it shows that symbol's
                // name, and with two or more it shows the localized "Multiple".
                List<Symbol> symbols = this.Map.GetMappedSymbols();

                if (symbols.Count == 0)
                    value = "N/A";
                else if (symbols.Count == 1)
                    value = symbols.Single().Name;
                else
                    value = loc._("Multiple");

                break;

            case INDEX_DATA_CONNECTION:
                // Connection ids are deduplicated before counting. For example, two mapped symbols
                // on the same connection give one id, so the cell shows that connection's name
                // rather than "Multiple".
                List<string> connectionsIds = this.Map.GetMappedSymbols()
                    .Select(s => s.ConnectionId)
                    .Distinct()
                    .ToList();

                if (connectionsIds.Count == 0)
                    value = "N/A";
                else if (connectionsIds.Count == 1)
                    value = Core.Instance.Connections[connectionsIds.Single()]?.Name;
                else
                    value = loc._("Multiple");

                break;

            case INDEX_IS_ACTIVE:
                value = this.Map?.IsActive;
                break;

            // These columns have no value, so both parts of the result stay null.
            case INDEX_SETTINGS:
            case INDEX_REMOVE:
                break;
        }

        // Text is derived only when requested and only for a non-null value. A double that is NaN
        // or default formats as empty. Other values use ToString, so the Active column shows the
        // boolean's text.
        if (RequireFormattedValue && formattedValue == null && value != null)
        {
            if (value is double doubleValue && doubleValue.IsNanOrDefault())
                formattedValue = string.Empty;
            else
                formattedValue = value.ToString();
        }

        return (value, formattedValue);
    }

    public override void Dispose()
    {
        Core.Instance.SymbolsMapping.MapUpdated -= SymbolsMapping_MapUpdated;
        this.Map = null;

        base.Dispose();
    }

    /// <summary>
    /// Events for other maps are ignored, so each row refreshes only for its own map.
    /// </summary>
    private void SymbolsMapping_MapUpdated(object sender, SymbolsMappingEventArgs e)
    {
        if (e.SymbolMap.Id != this.Map.Id)
            return;

        this.OnUpdate();
    }
}
