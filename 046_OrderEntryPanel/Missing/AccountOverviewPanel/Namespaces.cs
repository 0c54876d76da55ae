// details: a namespace the account overview panel names in a using; its drawing types are System.Drawing's here
namespace TradingPlatform.PresentationLayer.Renderers.Graphics { }
