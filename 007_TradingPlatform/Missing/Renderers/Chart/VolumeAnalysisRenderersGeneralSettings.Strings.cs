// Chart centre: the general volume-analysis settings' names and texts in the hidden string holder `Strings`
// (absent from the repository): each member returns a marker made from its own name; no text is guessed. Nested in the
// settings class, so the holder `Strings` other files of this namespace import (Plugins.Strings) stays as it is.
namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class VolumeAnalysisRenderersGeneralSettings
    {
        private static class Strings
        {
            public const string LotFilter = "{Strings.LotFilter}";
            public const string LotFilterName = "{Strings.LotFilterName}";
            public const string CustomStep = "{Strings.CustomStep}";
            public const string CustomStepUserName = "{Strings.CustomStepUserName}";
            public const string DeltaCalculationType = "{Strings.DeltaCalculationType}";
            public const string DeltaCalculationTypeWithUnderline = "{Strings.DeltaCalculationTypeWithUnderline}";
            public const string BySymbolType = "{Strings.BySymbolType}";
            public const string ResetData = "{Strings.ResetData}";
            public const string UseTicks = "{Strings.UseTicks}";
        }
    }
}
