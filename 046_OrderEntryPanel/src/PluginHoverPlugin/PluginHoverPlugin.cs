/*
 * Registers a plugin named PluginHoverPlugin on a screen-level window that cannot be resized,
 * allows transparency, stays out of the taskbar, uses the HideWindow caching behavior and takes a
 * custom default size.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace PluginHoverPlugin
{
	public class PluginHoverPlugin : Plugin
	{
		private const string PANEL_ID = "panel";

		public static PluginInfo GetInfo()
		{
			return new PluginInfo()
			{
				Name = "PluginHoverPlugin",
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					WindowBehavior = NativeWindowBehavior.Standard,
					CachingBehavior = CachingBehavior.HideWindow,
					ResizeMode = NativeResizeMode.NoResize,
					AllowsTransparency = true,
					ShowInTaskbar = false,
					WindowDefaultPositionType = NativeWindowDefaultPositionType.DefaultLocation,
					WindowDefaultSizeType = NativeWindowDefaultSizeType.CustomSize
				}
			};
		}
	}
}
