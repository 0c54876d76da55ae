// namespaces the notification center and trading signals files import and use nothing of (declared so the
// imports resolve; the types that stood in them are not in the repository).
namespace TradingPlatform.BusinessLayer.Media.Messengers { }
namespace TradingPlatform.BusinessLayer.SignalServerWrapper { }
namespace TradingPlatform.PresentationLayer.Plugins.TableViews { }
namespace TradingPlatform.PresentationLayer.Plugins.Misc { }
namespace TradingPlatform.PresentationLayer.Custom.Controls { }
