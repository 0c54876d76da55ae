namespace TradingPlatform.PresentationLayer.Plugins;

using System.Linq;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking;
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

#region Linking extension methods

public static class LinkableExtensions
{
    /// <summary>
    /// Publishes updated value of <see cref="LinkingScope"/> on <see cref="@ILinkable"/> component when it is applied automatically from other application plugins.
    /// </summary>
    /// <param name="linkable"><see cref="@ILinkable"/> component that is linked with argument colour and can take part in linking models.</param>
    /// <param name="scope"><see cref="LinkingScope"/> was updated</param>
    /// <param name="argument">Linking argument that was changed got <see ref="scope"/></param>
    public static void PublishLinking(this ILinkable linkable, LinkingScope scope, object argument)
    {
        if (argument == null)
        {
            return;
        }

        // A plugin that has not yet reached the Attached state does not publish.
        if (linkable is Plugin { PluginState: < PluginState.Attached })
        {
            return;
        }

        // IsApplyingNow is checked so that a value being applied from another panel is not echoed
        // back into the link, which would otherwise loop.
        if (linkable.LinkingState.IsApplyingNow || linkable.LinkingState.SelectedColor == null || !linkable.LinkingState.SelectedScopes.Contains(scope))
        {
            return;
        }

        Application.Instance.Linking.UpdateLinkingState(linkable.LinkingState.SelectedColor, scope, argument);
    }
}

#endregion
