namespace TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Trading
{
    /// <summary>
    /// The screens the chart's trading commands open: the names 046's order and position screens are registered under
    /// (the positions and orders panels open the same screens with a position or an order).
    /// </summary>
    internal static class PluginAlias
    {
        public const string ModifyPosition = "ModifyPositionScreen";
        public const string CloseOrders = "ClosePositionScreen";
        public const string CreateOrder = "ModifyOrderScreen";
        public const string ModifySlToBreakeven = "BreakevenParametersPlugin";
    }

    /// <summary>
    /// The trading rules the chart's trading commands ask the rules manager about (a rule is named as the action; a
    /// rule the connection didn't set allows).
    /// </summary>
    internal static class CoreActionType
    {
        public const string Cancel = nameof(Cancel);
        public const string CancelBreakEven = nameof(CancelBreakEven);
        public const string CreateOrder = nameof(CreateOrder);
        public const string ModifyOrder = nameof(ModifyOrder);
        public const string ModifyPositionSlTp = nameof(ModifyPositionSlTp);
    }
}
