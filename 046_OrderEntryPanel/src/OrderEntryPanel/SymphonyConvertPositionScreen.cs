/*
 * Position screen for converting a position into another product. Populate reads an optional
 * "PARAMETER2" string into ViewModel.Product. Localize runs the base localization and then sets
 * the window title from that product.
 */
using OrderEntryPanel.ViewModels.ModifyScreens;
using OrderEntryPanel.Views.ModifyScreens;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace OrderEntryPanel
{
	public class SymphonyConvertPositionScreen : PositionScreen<SymphonyConvertPositionViewModel, SymphonyConvertPositionScreenView>
	{
		public static new PluginInfo GetInfo()
		{
			return new PluginInfo
			       {
				       Name = "ConvertPositionScreen",
				       FolderName="OrderEntryPanel",
				       Title = "Convert position",
				       TemplateName = "layoutClosePosition.html",
				       WindowParameters = new NativeWindowParameters(NativeWindowParameters.Screen)
				                          {
					                          HeaderVisible = true,
					                          WindowDefaultPositionType = NativeWindowDefaultPositionType.ByCursor
				                          },
			       };
		}

		public override void Localize()
		{
			base.Localize();
			// The product is joined to the text before loc.@_ is called. A null Product gives just
			// "Convert to ".
			this.Window.Text = loc.@_("Convert to " + ViewModel.Product);
		}

		public override void Populate(PluginParameters args = null)
		{
			base.Populate(args);
			// The as-cast turns a missing or non-string "PARAMETER2" into null, and in that case
			// the previous Product is kept.
			string product = args?.GetParam("PARAMETER2") as string;

			if (product != null)
			{
				ViewModel.Product = product;
			}
		}
	}
}
