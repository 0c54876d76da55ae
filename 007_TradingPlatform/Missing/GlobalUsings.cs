// The namespaces of this library that its files use without importing them (the original project imported them
// for every file), and the binding attribute's name where System.ComponentModel has one of the same name.
global using TradingPlatform.PresentationLayer.Plugins.CustomActions;
global using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
global using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
global using BindableAttribute = TradingPlatform.BusinessLayer.DataBinding.BindableAttribute;
global using System.ComponentModel;
global using System.Drawing;
global using TradingPlatform.BusinessLayer;
global using TradingPlatform.BusinessLayer.DataBinding;
global using TradingPlatform.BusinessLayer.Serialization;
global using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
global using TradingPlatform.BusinessLayer.Utils;
global using TimeZone = TradingPlatform.BusinessLayer.TimeZone;
