namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>The members of the hidden string holder Loc the price label tool (Recentrer) reads: markers made from their names.</summary>
    internal static partial class Loc
    {
        public const string _TLA_Value = "{Loc._TLA_Value}";
        public const string _SecondLine = "{Loc._SecondLine}";
        public const string _Font = "{Loc._Font}";
        public const string _Text = "{Loc._Text}";
        public const string _Background = "{Loc._Background}";
        public const string _Border = "{Loc._Border}";
        public const string _SyncLine = "{Loc._SyncLine}";
        public const string _Colors = "{Loc._Colors}";
        public const string _HLVLA_TextStyle = "{Loc._HLVLA_TextStyle}";
        public const string _HLVLA_Alignment = "{Loc._HLVLA_Alignment}";
    }
}
