/*
 * Event data holding the previous and new linking color; both are settable only during
 * initialization.
 */
using System;

namespace TradingPlatform.PresentationLayer.Plugins.Services.Linking.EventArgs {
  public class LinkingEventArgs : System.EventArgs {
    public LinkingColor PreviousLinkingColor {
      get;
      init;
    }

    public LinkingColor LinkingColor {
      get;
      init;
    }
  }
}
