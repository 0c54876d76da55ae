namespace TradingPlatform.PresentationLayer.Renderers.Toolbar.ResourceStrings
{
    /// <summary>
    /// Stand-in for the string holder Resources.Resources that SymbolListContextMenuManager reads (its texts are absent):
    /// each member is a marker made from its name. The file names it through a using alias, since the static class
    /// Plugins.Resources cannot hold a nested class of its own name.
    /// </summary>
    internal static class Resources
    {
        public const string MenuPopupAddToNewWatchlist = "{Resources.MenuPopupAddToNewWatchlist}";
        public const string MenuPopupAppendTo = "{Resources.MenuPopupAppendTo}";
        public const string MenuPopupEdit = "{Resources.MenuPopupEdit}";
        public const string MenuPopupReplaceTo = "{Resources.MenuPopupReplaceTo}";
        public const string MenuPopupSettings = "{Resources.MenuPopupSettings}";
        public const string RemoveWatchlistQuestion = "{Resources.RemoveWatchlistQuestion}";
        public const string TitleDelete = "{Resources.TitleDelete}";
        public const string TitleEdit = "{Resources.TitleEdit}";
        public const string TitleManage = "{Resources.TitleManage}";
    }
}
