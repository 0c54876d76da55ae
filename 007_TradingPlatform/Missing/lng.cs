// Chart centre: stand-in for the hidden string holder lng the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class lng
{
    public const string BasePriceType = "{lng.BasePriceType}";
    public const string Because = "{lng.Because}";
    public const string Behaviors = "{lng.Behaviors}";
    public const string ButtonsVisibility = "{lng.ButtonsVisibility}";
    public const string Buy = "{lng.Buy}";
    public const string Callback = "{lng.Callback}";
    public const string Cancel = "{lng.Cancel}";
    public const string ControlPanel = "{lng.ControlPanel}";
    public const string Disabled = "{lng.Disabled}";
    public const string Edit = "{lng.Edit}";
    public const string Emulator = "{lng.Emulator}";
    public const string EvnorixPlayerCorporate = "{lng.EvnorixPlayerCorporate}";
    public const string IT = "{lng.IT}";
    public const string IconArrow = "{lng.IconArrow}";
    public const string IconStart = "{lng.IconStart}";
    public const string LastX = "{lng.LastX}";
    public const string LastY = "{lng.LastY}";
    public const string Limit = "{lng.Limit}";
    public const string Location = "{lng.Location}";
    public const string Market = "{lng.Market}";
    public const string Minimized = "{lng.Minimized}";
    public const string Offset = "{lng.Offset}";
    public const string PopupEdit = "{lng.PopupEdit}";
    public const string PopupList = "{lng.PopupList}";
    public const string Position = "{lng.Position}";
    public const string PostOnly = "{lng.PostOnly}";
    public const string PriceOffset = "{lng.PriceOffset}";
    public const string Qty = "{lng.Qty}";
    public const string Sell = "{lng.Sell}";
    public const string Side = "{lng.Side}";
    public const string Size = "{lng.Size}";
    public const string StopMarket = "{lng.StopMarket}";
    public const string Type = "{lng.Type}";
    public const string _Couldn_t = "{lng._Couldn_t}";
}
