namespace TradingPlatform.PresentationLayer.Renderers.LadderView
{
    /// <summary>
    /// Contains the direction of shifting a column with a variable price step, if you need to display more levels than there are free cells.
    /// </summary>
    public enum VariableTickMovemementType { Unknown, Left, Right }

}
