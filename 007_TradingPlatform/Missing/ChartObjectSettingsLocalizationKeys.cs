// Chart centre: stand-in for the hidden string holder ChartObjectSettingsLocalizationKeys the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class ChartObjectSettingsLocalizationKeys
{
    public const string Auto_width = "{ChartObjectSettingsLocalizationKeys.Auto_width}";
    public const string Bar_placement = "{ChartObjectSettingsLocalizationKeys.Bar_placement}";
    public const string Candle_zone_visualization = "{ChartObjectSettingsLocalizationKeys.Candle_zone_visualization}";
    public const string Candle_zone_width = "{ChartObjectSettingsLocalizationKeys.Candle_zone_width}";
    public const string Draw_last_bar_time_at_crosshair = "{ChartObjectSettingsLocalizationKeys.Draw_last_bar_time_at_crosshair}";
    public const string Draw_open_close_value = "{ChartObjectSettingsLocalizationKeys.Draw_open_close_value}";
    public const string Force_the_use_of_maximum_data_depth = "{ChartObjectSettingsLocalizationKeys.Force_the_use_of_maximum_data_depth}";
    public const string Imbalance_text_labels = "{ChartObjectSettingsLocalizationKeys.Imbalance_text_labels}";
    public const string Init_Renderer = "{ChartObjectSettingsLocalizationKeys.Init_Renderer}";
    public const string Labels_positions = "{ChartObjectSettingsLocalizationKeys.Labels_positions}";
    public const string Last_bar_time_color = "{ChartObjectSettingsLocalizationKeys.Last_bar_time_color}";
    public const string Margin_before_footprint = "{ChartObjectSettingsLocalizationKeys.Margin_before_footprint}";
    public const string Scale = "{ChartObjectSettingsLocalizationKeys.Scale}";
    public const string Show_Stacked_imbalance_Zero_Unfinished_levels = "{ChartObjectSettingsLocalizationKeys.Show_Stacked_imbalance_Zero_Unfinished_levels}";
    public const string Space_between_columns = "{ChartObjectSettingsLocalizationKeys.Space_between_columns}";
    public const string Style_of_drawing = "{ChartObjectSettingsLocalizationKeys.Style_of_drawing}";
    public const string Use_Scaling_Factor = "{ChartObjectSettingsLocalizationKeys.Use_Scaling_Factor}";
    public const string Use_visualization_as_cash_item = "{ChartObjectSettingsLocalizationKeys.Use_visualization_as_cash_item}";
    public const string Visual_settings = "{ChartObjectSettingsLocalizationKeys.Visual_settings}";
    public const string Width_Proportion = "{ChartObjectSettingsLocalizationKeys.Width_Proportion}";
    public const string Width_of_Candles = "{ChartObjectSettingsLocalizationKeys.Width_of_Candles}";
    public const string for_TPO_Ratio = "{ChartObjectSettingsLocalizationKeys.for_TPO_Ratio}";
    public const string of_footprint = "{ChartObjectSettingsLocalizationKeys.of_footprint}";
    public const string of_second_footprint = "{ChartObjectSettingsLocalizationKeys.of_second_footprint}";
}
