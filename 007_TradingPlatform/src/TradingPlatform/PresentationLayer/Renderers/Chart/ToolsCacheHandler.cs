namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Handler called with a DataCacheTool from the tools cache.
    /// </summary>
    public delegate void ToolsCacheHandler(DataCacheTool tool);
}
