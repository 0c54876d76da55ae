/*
 * Snapshot of a window's link colour, followed scopes and apply-in-progress flag.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking;

public record struct LinkingState(
    LinkingColor? SelectedColor,
    Models.Scopes.LinkingScope[] SelectedScopes,
    bool IsApplyingNow);
