namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Values 0 to 5; the combined formats are their own values, not flags.
    /// </summary>
    public enum LabelDataFormat
    {
        Label, 
        LabelAndValue, 
        CustomLabel, 
        CustomLabelAndValue,
        LabelAndCustomLabel,
        LabelAndCustomLabelAndValue,
        // the price levels' names: no label; the value only
        None = 100,
        Value = 101,
    }
}
