/*
 * Holds the settings for a date picker: the selected range, an output format, named preset ranges
 * keyed by label, and a callback that receives this same parameters object.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.Plugins.PluginParameters;

public class DatePickerParams
{
    private DateTimeRange rangeSelector;
    private Action<DatePickerParams> callback;
    private DatePickerPluginFormat format;
    private Dictionary<string, DateTimeRange> ranges;
    public DateTimeRange RangeSelector
    {
        get => rangeSelector;
        set => rangeSelector = value; 
    }

    /// <summary>
    /// The callback gets the whole parameters object, so a handler can read RangeSelector and the
    /// other values from it.
    /// </summary>
    public Action<DatePickerParams> Callback
    {
        get => callback;
        set => callback = value;
    }

    public DatePickerPluginFormat Format
    {
        get => format;
        set => format = value;
    }

    public Dictionary<string, DateTimeRange> Ranges
    {
        get => ranges;
        set => ranges = value;
    }

    public DatePickerParams()
    {
    }
}
