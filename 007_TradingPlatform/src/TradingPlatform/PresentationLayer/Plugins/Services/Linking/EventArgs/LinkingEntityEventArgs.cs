/*
 * Event data adding the previous and new selected scope arrays to the inherited pair of linking
 * colors.
 */
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs {
  public class LinkingEntityEventArgs : LinkingEventArgs {
    public LinkingScope[] PreviousSelectedScopes {
      get;
      init;
    }

    public LinkingScope[] SelectedScopes {
      get;
      init;
    }
  }
}
