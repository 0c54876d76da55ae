// Volume analysis screen: namespaces its plugin types import and no file of the repository fills (declared so the imports resolve).
namespace TradingPlatform.PresentationLayer.Plugins.Renderers.VolumeProfile.ViewControllers { }
namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.SessionVolumeProfileRenderer { }
namespace TradingPlatform.PresentationLayer.Plugins.Enums { }
namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeProfile { }
namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeProfile.Builders { }
