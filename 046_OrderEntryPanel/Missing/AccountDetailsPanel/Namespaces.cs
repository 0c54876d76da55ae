// details: namespaces the account/symbol details panels name in usings and whose types live elsewhere or nowhere in the build
namespace TradingPlatform.PresentationLayer.Plugins.Themes { }
namespace TradingPlatform.PresentationLayer.StylesConstructor { }
namespace TradingPlatform.Presentation { }
