namespace TradingPlatform.BusinessLayer
{
    // The DOM surface chart's menu texts and its history tooltip: the texts are held hidden, so each is a
    // marker made from its own name.
    public static partial class loc
    {
        public const string show = "{loc.show}";
        public const string combined = "{loc.combined}";
        public const string overlay = "{loc.overlay}";
        public const string mirror = "{loc.mirror}";
        public const string delta = "{loc.delta}";
        public const string style = "{loc.style}";
        public const string volume = "{loc.volume}";
        public const string dom_expanding_history_label = "{loc.dom_expanding_history_label}";
    }
}
