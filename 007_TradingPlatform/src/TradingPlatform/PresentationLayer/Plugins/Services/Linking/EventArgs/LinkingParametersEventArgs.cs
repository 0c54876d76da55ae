/*
 * Event data adding one linking scope and an untyped argument to the inherited previous and new
 * colors.
 */
using TradingPlatform.PresentationLayer.Plugins.Services.Linking.Models.Scopes;

namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs {
  public class LinkingParametersEventArgs : LinkingEventArgs {
    public LinkingScope LinkingScope {
      get;
      init;
    }

    public object Argument {
      get;
      init;
    }
  }
}
