// Chart centre: stand-ins for the hidden resource holders the chart's drawing commands read (their texts are
// absent): each member returns a marker made from its own name; no text is guessed.
namespace TradingPlatform.PresentationLayer.Plugins.My
{
    internal static class ChartObjectResources
    {
        public const string MsgDoYouWantToRemoveLockedDrawings = "{ChartObjectResources.MsgDoYouWantToRemoveLockedDrawings}";
        public const string MsgRemoveLockedConfirmationAnswer = "{ChartObjectResources.MsgRemoveLockedConfirmationAnswer}";
        public const string MsgShowRemoveLockedConfirmationAlways = "{ChartObjectResources.MsgShowRemoveLockedConfirmationAlways}";
        public const string TitleSetToolSettings = "{ChartObjectResources.TitleSetToolSettings}";
        public const string TitleSetToolbarSettings = "{ChartObjectResources.TitleSetToolbarSettings}";
        public const string TitleSettingsCaption = "{ChartObjectResources.TitleSettingsCaption}";
    }
}

namespace TradingPlatform.PresentationLayer.Plugins.My.Resources
{
    internal static class ChartToolbarResources
    {
        public const string LockDrawingsLabel = "{ChartToolbarResources.LockDrawingsLabel}";
        public const string RemoveAllDrawingsLabel = "{ChartToolbarResources.RemoveAllDrawingsLabel}";
        public const string RemoveSelectedDrawingLabel = "{ChartToolbarResources.RemoveSelectedDrawingLabel}";
        public const string RemoveSelectedDrawingsLabel = "{ChartToolbarResources.RemoveSelectedDrawingsLabel}";
        public const string RemoveSelectedDrawingsLabel2 = "{ChartToolbarResources.RemoveSelectedDrawingsLabel2}";
        public const string SetDrawingsAvailabilityAllIntervalsLabel = "{ChartToolbarResources.SetDrawingsAvailabilityAllIntervalsLabel}";
        public const string SetDrawingsAvailabilityIntervalsOnlyLabel = "{ChartToolbarResources.SetDrawingsAvailabilityIntervalsOnlyLabel}";
        public const string ShowSettingsLabel = "{ChartToolbarResources.ShowSettingsLabel}";
    }
}
