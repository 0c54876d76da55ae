// Chart centre: the custom level colouring's mode the cluster chart asks (absent from the repository; its
// obfuscated generation src/_/VolumeProfileColoring.cs keeps the same two modes, the value-driven one by default): a
// level's selected colour as it is, or lightened by the value against the extreme.
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    internal static class VolumeProfileAnalysisCustomLevelColoringMode
    {
        public enum CustomLevelColoringMode
        {
            SelectedColor,
            SelectedColorChangeByLevelValue,
        }
    }
}
