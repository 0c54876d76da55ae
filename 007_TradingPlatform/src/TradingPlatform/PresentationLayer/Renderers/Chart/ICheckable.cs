namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Read-only active flag.
    /// </summary>
    public interface ICheckable
    {
        bool IsActive { get; }
    }
}
