/*
 * Generic order-entry screen tied to one Position. When populated with a position under the
 * "PARAMETER" key, it stores that position on the view model and seeds the order request with the
 * position's symbol and account. Without one, the request starts empty, and Initialize passes the
 * window to the view model after the base setup.
 */
using System.Drawing;
using OrderEntryPanel.ViewModels;
using OrderEntryPanel.Views;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Controls.Enums;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;


namespace OrderEntryPanel
{
	public class PositionScreen<TViewModel, TView> : global::OrderEntryPanel.OrderEntry<TViewModel,TView> where TViewModel : IPositionViewModel,new() where TView : OrderEntryPanel.Views.IPositionView, new()
	{
		private protected override OrderEntryModel GetModelForPopulate(PluginParameters args = null)
		{
			// A missing argument set and a missing or mismatched "PARAMETER" entry both fall back
			// to a request with no symbol or account, and ViewModel.Position is left as it was.
			if (args == null || !args.TryGetValue("PARAMETER", out Position position))
				return new OrderEntryModel
				       {
					       OrderParameters = new PlaceOrderRequestParameters()
				       };

			// The position is set on the view model before the model is returned, so the view
			// model already has it when the base class populates from that model.
			ViewModel.Position = position;

			return new OrderEntryModel
			       {
				       OrderParameters = new PlaceOrderRequestParameters
					                         {
						                         Symbol = position.Symbol,
						                         Account = position.Account
					                         }
			       };
		}

		public override Size DefaultSize => new Size(339, 716);

		public override void Initialize()
		{
			base.Initialize();
			// This runs after base.Initialize so that Window is already set up when the view model
			// receives it.
			ViewModel.Window = Window;
		}

		public override void UpdateSettings()
		{
			base.UpdateSettings();
		}
	}

}
