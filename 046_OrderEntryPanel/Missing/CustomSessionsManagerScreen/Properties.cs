namespace CustomSessionsManagerScreen.Misc
{
    /// <summary>
    /// The view controllers' bindable property names the sessions manager's views bind to (drop-downs: items,
    /// selectedItem; symbol lookup: symbol, filtration; buttons: command; any controller: enabled, visible).
    /// </summary>
    internal enum Properties
    {
        command,
        enabled,
        filtration,
        items,
        selectedItem,
        symbol,
        visible,
    }
}
