// Chart centre: the custom level colouring's mode the cluster chart asks (absent from the repository; its
// obfuscated generation src/_/VolumeProfileColoring.cs keeps the same two modes, the value-driven one by default): a
// level's selected colour as it is, or lightened by the value against the extreme. The colouring's obfuscated names
// (난냇.낒낤넃/낒낤낖) are the same two modes.
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile
{
    internal static class VolumeProfileAnalysisCustomLevelColoringMode
    {
        public enum CustomLevelColoringMode
        {
            SelectedColor,
            SelectedColorChangeByLevelValue,
            낒낤넃 = SelectedColor,
            낒낤낖 = SelectedColorChangeByLevelValue,
        }
    }
}
