namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    /// <summary>The priority screen the TPO statistics' columns are ordered in: 046's PriorityPlugin and its parameters.</summary>
    internal static class PluginName
    {
        public const string VisualPriority = "PriorityPlugin";
    }

    internal static class PluginOpenArgs
    {
        /// <summary>Called with the ordered items.</summary>
        public const string Callback = "CALLBACK";

        /// <summary>The items to order.</summary>
        public const string Items = "PARAMETER";
    }

    internal static class VisualPriorityNeededArgs
    {
        /// <summary>How many rows the items are laid out in.</summary>
        public const string InCharPlugin = "PARAMETER2";

        /// <summary>Whether each item shows a visibility check box.</summary>
        public const string ShowVisibleInLayout = "PARAMETER3";
    }

    /// <summary>The window markers (an id prefix; the screen is one per chart).</summary>
    internal static class Marker
    {
        public const string CellsPlugin = "{Marker.CellsPlugin}";
    }
}
