// Chart centre: the targets drawing (obfuscated name 냣.냣나) that the view 넎.넎낒 of src/_/TPAStrategyToolView.cs
// draws; absent from the repository and made by nothing (the file is built for the TPA strategy's view beside it).
// Written from the view's calls: a drawing whose segments carry label texts.
namespace 냣
{
    internal abstract class 냣나 : TradingPlatform.PresentationLayer.Renderers.Chart.DataCacheTool
    {
        /// <summary>The label text of the segment that ends at the point.</summary>
        internal abstract string 낭(int pointIndex);
    }
}
