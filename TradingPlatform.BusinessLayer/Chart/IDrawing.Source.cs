namespace TradingPlatform.BusinessLayer.Chart
{
    public partial interface IDrawing
    {
        /// <summary>What placed the drawing when not the user (a script, a shared layout); null for the user's own,
        /// which are the ones the chart saves with its layout.</summary>
        object Source => null;
    }
}
