/*
 * Presents one trading signal as a table row: a static list of column definitions fixes the column
 * order, and GetCellValue maps each column index to a raw value from the wrapped signal plus an
 * optional display string. The raw value drives sorting, with numeric and time columns flagged
 * through their comparing type, while the string is what the cell shows. The constructor that
 * takes a signal also stores it as DataObject, which is how row commands get the signal back.
 */
using System;
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Table;
using TradingPlatform.BusinessLayer.Utils.Extensions;

namespace TradingSignalsPanel.Misc;

internal class TradingSignalTableItem : TableItem
{
    private readonly TradingSignal signal;
    
    /// <summary>
    /// Shared by every row. The position of each definition is the column index GetCellValue
    /// switches on, so adding, removing or reordering a column needs the same change in both
    /// switches. Published, Updated, ExpiresAt and Source start hidden.
    /// </summary>
    private static readonly List<TableColumnDefinition> columnDefinitions =
    [
        new (loc.key("Symbol"))
        {
            Width = 30
        },
        new (loc.key("Action"))
        {
            Width = 15
        },
        new (loc.key("Entry"), comparingType: TableComparingType.Double)
        {
            Width = 30
        },
        new (loc.key("Target"), comparingType: TableComparingType.Double)
        {
            Width = 30
        },
        new (loc.key("Stop"), comparingType: TableComparingType.Double)
        {
            Width = 30
        },
        new (loc.key("Confidence"), comparingType: TableComparingType.Double)
        {
            Width = 30
        },
        new (loc.key("Profitability"), comparingType: TableComparingType.Double)
        {
            Width = 30
        },
        new (loc.key("Signal status"))
        {
            Width = 30
        },
        new (loc.key("Description"))
        {
            Width = 30
        },
        new (loc.key("Published"), comparingType: TableComparingType.Time)
        {
            Width = 30,
            Visible = false
        },
        new (loc.key("Updated"), comparingType: TableComparingType.Time)
        {
            Width = 30,
            Visible = false
        },
        new (loc.key("ExpiresAt"), comparingType: TableComparingType.Time)
        {
            Width = 30,
            Visible = false
        },
        new (loc.key("Expires"), comparingType: TableComparingType.Time)
        {
            Width = 30
        },
        new (loc.key("Duration"))
        {
            Width = 30
        },
        new (loc.key("Source"))
        {
            Width = 30,
            Visible = false
        },
        new (loc.key("Action 1"))
        {
            Width = 30
        }
    ];

    public override List<TableColumnDefinition> ColumnsDefinition => columnDefinitions;

    public TradingSignalTableItem()
    {
    }

    public TradingSignalTableItem(TradingSignal signal)
    {
        this.signal = signal;
        // Exposing the signal as DataObject lets table commands recover it from the clicked row.
        DataObject = this.signal;
    }

    public override (object value, string formatted) GetCellValue(int columnIndex, bool requireFormattedValue = true, bool showUnit = true)
    {
        string formattedValue = null;

        // Symbol falls back to Root when Ticker is null. Description and Action 1 show fixed
        // localized labels rather than signal data, and any index past 15 yields null. ExpiresAt
        // feeds both columns 11 and 12, so both sort by the expiry time.
        var value = columnIndex switch
        {
            0 => signal.Ticker ?? signal.Root,
            1 => signal.Side,
            2 => signal.EntryPrice,
            3 => signal.TargetPrice,
            4 => signal.StopPrice,
            5 => signal.Confidence,
            6 => signal.Profitability,
            7 => signal.Status,
            8 => loc._("Details"),
            9 => signal.Published,
            10 => signal.Updated,
            11 => signal.ExpiresAt,
            12 => signal.ExpiresAt,
            13 => signal.Duration,
            14 => signal.Source,
            15 => loc._("Open OE"),
            _ => (object)null
        };

        // When no display text is requested, the formatted part stays null and only the raw value
        // is returned.
        if (requireFormattedValue)
        {
            if (value == null)
                formattedValue = "N/A";
            else
            {
                // Confidence rounds to a whole percentage, so 0.856 shows as 86 with the culture's
                // percent sign. Profitability keeps the format's default two decimals, so 0.1234
                // shows as 12.34. Columns 9 to 11 convert from UTC to the user's selected zone.
                // Column 12 instead shows the span from now until expiry, so a signal expiring in
                // 90 minutes renders a 1.5-hour span, and an expired one gets a negative span.
                formattedValue = columnIndex switch
                {
                    1 => value.ToString()?.ToUpperInvariant(),
                    5 => $"{value:P0}",
                    6 => $"{value:P}",
                    7 => value.ToString()?.ToUpperInvariant(),
                    8 => value.ToString()?.ToUpperInvariant(),
                    9 => Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(signal.Published).ToString(),
                    10 => Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(signal.Updated).ToString(),
                    11 => Core.Instance.TimeUtils.ConvertFromUTCToSelectedTimeZone(signal.ExpiresAt).ToString(),
                    12 => (signal.ExpiresAt - Core.Instance.TimeUtils.DateTimeUtcNow).ToReadable(),
                    15 => value.ToString()?.ToUpperInvariant(),
                    _ => value.ToString()
                };
            }
        }

        return (value, formattedValue);
    }
}
