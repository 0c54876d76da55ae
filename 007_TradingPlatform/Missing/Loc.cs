// Chart centre: stand-in for the hidden string holder Loc the chart files read (its texts are absent):
// each member returns a marker made from its own name; no text is guessed.
internal static class Loc
{
    public const string CopyAllDrawings = "{Loc.CopyAllDrawings}";
    public const string CopySelectedDrawing = "{Loc.CopySelectedDrawing}";
    public const string CopySelectedDrawings1 = "{Loc.CopySelectedDrawings1}";
    public const string CopySelectedDrawings2 = "{Loc.CopySelectedDrawings2}";
    public const string DrawingDoesNotFitTheScale = "{Loc.DrawingDoesNotFitTheScale}";
    public const string Insert = "{Loc.Insert}";
    public const string MoveDrawing = "{Loc.MoveDrawing}";
    public const string Paste = "{Loc.Paste}";
    public const string PasteAnyway = "{Loc.PasteAnyway}";
    public const string PriceChannel = "{Loc.PriceChannel}";
    public const string PriceMarker = "{Loc.PriceMarker}";
    public const string PriceTargetsTool = "{Loc.PriceTargetsTool}";
    public const string RemoveDrawing = "{Loc.RemoveDrawing}";
    public const string Selecting = "{Loc.Selecting}";
    public const string ShowHide = "{Loc.ShowHide}";
    public const string UnlockDrawingInner = "{Loc.UnlockDrawingInner}";
    public const string UnlockDrawings1 = "{Loc.UnlockDrawings1}";
    public const string Visible = "{Loc.Visible}";
    public const string Volume = "{Loc.Volume}";
    public const string _IN_Border = "{Loc._IN_Border}";
    public const string _IN_FirstRay = "{Loc._IN_FirstRay}";
    public const string _IN_MiddleLine = "{Loc._IN_MiddleLine}";
    public const string _IN_SecondRay = "{Loc._IN_SecondRay}";
    // the position view's texts (Mobile/…/TradingTools/Position.cs)
    public const string GrossLabel = "{Loc.GrossLabel}";
    public const string NetLabel = "{Loc.NetLabel}";
    public const string NotAvailable = "{Loc.NotAvailable}";
    public const string OffsetFormat = "{Loc.OffsetFormat}";
    public const string OffsetLabel = "{Loc.OffsetLabel}";
    public const string OrderConsolidation = "{Loc.OrderConsolidation}";
    public const string PnL = "{Loc.PnL}";
    public const string PointsLabel = "{Loc.PointsLabel}";
    public const string Position = "{Loc.Position}";
    public const string SL = "{Loc.SL}";
    public const string TicksLabel = "{Loc.TicksLabel}";
    public const string TP = "{Loc.TP}";
    public const string TradingConfirmation = "{Loc.TradingConfirmation}";
    public const string ViewInfoTooltip = "{Loc.ViewInfoTooltip}";
    public const string WouldYouLikeToSendIt = "{Loc.WouldYouLikeToSendIt}";
}
