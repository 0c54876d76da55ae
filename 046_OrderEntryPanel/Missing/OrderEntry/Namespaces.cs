// Namespaces the order entry panel files import (orderentry). The panel's own ones hold the classes written in this
// folder; the others hold nothing those files use (the types that stood in them are not in the repository).
namespace OrderEntryPanel.Business.Locators { }
namespace OrderEntryPanel.Business.Services { }
namespace OrderEntryPanel.Caches { }
namespace OrderEntryPanel.Configuration { }
namespace OrderEntryPanel.EventBrokers { }
namespace OrderEntryPanel.Exceptions { }
namespace OrderEntryPanel.Models.Observables { }
namespace OrderEntryPanel.Models.Persistence { }
namespace OrderEntryPanel.Models.Settings { }
namespace OrderEntryPanel.Resources { }
namespace OrderEntryPanel.ViewControllers.MultipleSlTp { }
namespace OrderEntryPanel.ViewModels.ModelParameter { }
namespace TradingPlatform.BusinessLayer.Analytics { }
namespace TradingPlatform.BusinessLayer.Attributes { }
namespace TradingPlatform.BusinessLayer.Filters { }
namespace TradingPlatform.BusinessLayer.Sentry { }
namespace TradingPlatform.BusinessLayer.Settings.Comparers { }
namespace TradingPlatform.BusinessLayer.Settings.Rules { }
namespace TradingPlatform.BusinessLayer.Utils.EqualityComparers { }
namespace TradingPlatform.PresentationLayer.Plugins.Browser { }
namespace TradingPlatform.PresentationLayer.Plugins.Controls { }
namespace TradingPlatform.PresentationLayer.Plugins.Trading { }
namespace OrderEntryPanel.Business.Services.BalanceCalculatorServices { }
namespace OrderEntryPanel.Models.Observables.Templates { }
namespace TradingPlatform.BusinessLayer.Filters.Intersections { }
namespace TradingPlatform.PresentationLayer.Plugins.Controls.Enums { }
