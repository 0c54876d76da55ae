// Namespaces the files import and nothing else declares (their types are absent or live elsewhere).
namespace TradingPlatform.PresentationLayer.Helpers { }
namespace TradingPlatform.PresentationLayer.Utils { }
namespace TradingPlatform.PresentationLayer.NativeAdapters { }
namespace TradingPlatform.PresentationLayer.HelpersClasses { }
namespace TradingPlatform.PresentationLayer.MessageLogPlugin { }
namespace TradingPlatform.PresentationLayer.PositionsPlugin { }
namespace TradingPlatform.PresentationLayer.Plugins.Events { }
namespace TradingPlatform.PresentationLayer.Plugins.MainMenuPlugin { }
namespace ServiceLayer { }
namespace TradingPlatform.BusinessLayer.Media.Messengers { }
namespace TradingPlatform.BusinessLayer.Settings.OTP { }
