/*
 * Registers the close-position window as a plugin. Its behaviour comes from the generic
 * PositionScreen base, typed with the close-position view model and view, and this class adds only
 * its own plugin metadata.
 */
namespace OrderEntryPanel
{
	using OrderEntryPanel.Caches;
	using OrderEntryPanel.EventBrokers;
	using OrderEntryPanel.ViewModels.ModifyScreens;
	using OrderEntryPanel.Views.ModifyScreens;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins;

	/// <summary>
	/// Implements close position screen.
	/// </summary>
	public class ClosePositionScreen : PositionScreen<ClosePositionViewModel, ClosePositionScreenView>
	{
		/// <summary>
		/// Gets plug-in info.
		/// </summary>
		/// <returns><see cref="PluginInfo"/> instance.</returns>
		public static new PluginInfo GetInfo()
		{
			// The window opens centred on its parent with the header shown, and uses the
			// layoutClosePosition.html template.
			return new PluginInfo
			{
				Name = nameof(ClosePositionScreen),
				FolderName = nameof(OrderEntryPanel),
				Title = loc.key("Close position"),
				TemplateName = "layoutClosePosition.html",
				WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				{
					HeaderVisible = true,
					WindowDefaultPositionType = NativeWindowDefaultPositionType.ParentCenter,
				},
			};
		}
	}
}
