namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder Strings (its texts are absent): each member is a marker made from its name.</summary>
    internal static partial class Strings
    {
        public const string Account = "{Strings.Account}";
        public const string Action_description = "{Strings.Action_description}";
        public const string And = "{Strings.And}";
        public const string AtomicName = "{Strings.AtomicName}";
        public const string ClosePositionBySymbolSendingSource = "{Strings.ClosePositionBySymbolSendingSource}";
        public const string Condition = "{Strings.Condition}";
        public const string CurrentAccount = "{Strings.CurrentAccount}";
        public const string DateTime = "{Strings.DateTime}";
        public const string Dot = "{Strings.Dot}";
        public const string Double = "{Strings.Double}";
        public const string ExpressionList = "{Strings.ExpressionList}";
        public const string ExpressionLists = "{Strings.ExpressionLists}";
        public const string Expressions = "{Strings.Expressions}";
        public const string FilterType = "{Strings.FilterType}";
        public const string Int = "{Strings.Int}";
        public const string Item = "{Strings.Item}";
        public const string LeftOperand = "{Strings.LeftOperand}";
        public const string LeftOperandSettings = "{Strings.LeftOperandSettings}";
        public const string LeftOperandType = "{Strings.LeftOperandType}";
        public const string Market = "{Strings.Market}";
        public const string Name = "{Strings.Name}";
        public const string Need_repeat_on_candle_click = "{Strings.Need_repeat_on_candle_click}";
        public const string Or = "{Strings.Or}";
        public const string OrderRequest_ = "{Strings.OrderRequest_}";
        public const string Quantity = "{Strings.Quantity}";
        public const string RightOperand = "{Strings.RightOperand}";
        public const string RightOperandSettings = "{Strings.RightOperandSettings}";
        public const string RightOperandType = "{Strings.RightOperandType}";
        public const string SelectedSymbol = "{Strings.SelectedSymbol}";
        public const string SendingSource = "{Strings.SendingSource}";
        public const string Settings = "{Strings.Settings}";
        public const string Strategies = "{Strings.Strategies}";
        public const string String = "{Strings.String}";
        public const string Symbol = "{Strings.Symbol}";
        public const string TheStrategy = "{Strings.TheStrategy}";
        public const string wasStarted = "{Strings.wasStarted}";
    }
}
