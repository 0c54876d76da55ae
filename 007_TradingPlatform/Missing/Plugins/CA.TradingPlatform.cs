namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder CA (its texts are absent): each member is a marker made from its name.</summary>
    internal static class CA
    {
        public static class branch
        {
            public const string last = "{CA.branch.last}";
            public static class operand
            {
                public static class settings
                {
                    public const string field = "{CA.branch.operand.settings.field}";
                    public const string symbol = "{CA.branch.operand.settings.symbol}";
                }
                public static class custom
                {
                    public const string datetime = "{CA.branch.operand.custom.datetime}";
                    public const string group = "{CA.branch.operand.custom.group}";
                    public const string integer = "{CA.branch.operand.custom.integer}";
                    public const string @string = "{CA.branch.operand.custom.string}";
                    public const string @double = "{CA.branch.operand.custom.double}";
                }
                public static class symbol
                {
                    public const string group = "{CA.branch.operand.symbol.group}";
                }
                public static class select
                {
                    public const string fixedField = "{CA.branch.operand.select.fixedField}";
                }
            }
        }
        public static class common
        {
            public const string value = "{CA.common.value}";
        }
    }
}
