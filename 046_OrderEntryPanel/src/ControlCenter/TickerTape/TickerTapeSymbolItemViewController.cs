/*
 * Renders one ticker tape entry from the symbol held by its data provider: the name, a price, and
 * a change value with a green, red or gray color class. OnPopulate writes the name and calls
 * UpdateValues, which is called again for each refresh. Each displayed value is cached, and the
 * setters send an HTML update only when the text really changes, so a refresh with unchanged data
 * writes nothing. A deleted symbol resets the caches and shows the no-data text.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ControlCenter.TickerTape
{
	/// <summary>
	/// The view controller for the ticker tape symbol item.
	/// </summary>
	internal sealed class TickerTapeSymbolItemViewController : TemplateViewController
	{
		#region constants

		private const string TICKER_ITEM_TEMPLATE = "tickerItem";

		private const string NO_DATA = "No data";

		private const string GREEN_CSS_CLASS = "green";
		private const string RED_CSS_CLASS = "red";
		private const string GRAY_CSS_CLASS = "nodata";

		#endregion

		#region fields

		/// <summary>
		/// Last text written to each element; the property setters compare against these to skip
		/// redundant HTML updates.
		/// </summary>
		private string priceText, priceColorClass, changeValue;
		/// <summary>
		/// Last numeric values shown; null means nothing has been shown yet, so the first
		/// comparison against a real number fails and forces a draw.
		/// </summary>
		private double? currentChangeValue;
		private double? currentPrice;
		private double? currentBid;
		private double? currentAsk;

		#endregion

		#region properties

		/// <summary>
		/// The ticker tape symbol item name.
		/// </summary>
		public string Name
		{
			set => this.BindedObject.UpdateHtml(this.ElementId + ":tickerName", HtmlAction.SetText, value);
		}

		/// <summary>
		/// The ticker tape symbol item price text.
		/// </summary>
		public string PriceText
		{
			get => this.priceText;
			set
			{
				if (this.priceText == value)
					return;

				this.priceText = value;
				this.BindedObject.UpdateHtml(this.ElementId + ":tickerPrice", HtmlAction.SetText, value);
			}
		}
		/// <summary>
		/// The ticker tape symbol item price color class name.
		/// </summary>
		public string PriceColorClass
		{
			get => this.priceColorClass;
			set
			{
				if (this.priceColorClass == value)
					return;

				// The previous class is removed before the new one is added, so the price element
				// carries at most one color class.
				if (!string.IsNullOrEmpty(this.priceColorClass))
					this.BindedObject.UpdateHtml(this.ElementId + ":tickerPrice", HtmlAction.RemoveClass, this.priceColorClass);
				this.priceColorClass = value;
				if (!string.IsNullOrEmpty(value))
					this.BindedObject.UpdateHtml(this.ElementId + ":tickerPrice", HtmlAction.AddClass, value);
			}
		}

		/// <summary>
		/// The ticker tape symbol item value text.
		/// </summary>
		public string ChangeValue
		{
			get => this.changeValue;
			set
			{
				if (this.changeValue == value)
					return;

				this.changeValue = value;
				this.BindedObject.UpdateHtml(this.ElementId + ":tickerChangeValue", HtmlAction.SetText, value);
			}
		}

		/// <summary>
		///  The <see cref="TickerTapeSymbolItemDataProvider"/> instance.
		/// </summary>
		public TickerTapeSymbolItemDataProvider DataProvider { get; private set; }

		/// <summary>
		/// The <see cref="TickerTapeSymbolItemChangeType"/> value.
		/// </summary>
		public TickerTapeSymbolItemChangeType AdditionalValueType { get; private set; }

		#endregion

		#region constructor

		/// <summary>
		/// Initializes a new instance of the <see cref="TickerTapeSymbolItemViewController"/> class.
		/// </summary>
		/// <param name="bindedObject">The binded object.</param>
		/// <param name="dataProvider">The <see cref="TickerTapeSymbolItemDataProvider"/> instance.</param>
		/// <param name="additionalValueType">The <see cref="TickerTapeSymbolItemChangeType"/> value.</param>
		/// <param name="templateName">The template name.</param>
		/// <param name="parentId">The parent element identifier.</param>
		public TickerTapeSymbolItemViewController(IHtmlBindable bindedObject, TickerTapeSymbolItemDataProvider dataProvider, TickerTapeSymbolItemChangeType additionalValueType,
			string templateName = TICKER_ITEM_TEMPLATE,
			string parentId = null)
			: base(bindedObject, templateName, parentId)
		{
			this.DataProvider = dataProvider;
			this.AdditionalValueType = additionalValueType;
		}

		#endregion

		#region protected methods

		protected override void OnPopulate()
		{
			base.OnPopulate();
			this.Name = this.DataProvider.Symbol.Name;
			this.UpdateValues();
		}

		#endregion

		#region public methods

		/// <summary>
		/// Disposes the <see cref="TickerTapeSymbolItemViewController"/> instance.
		/// </summary>
		public override void Dispose()
		{
			// The template element is removed from the page before base cleanup runs.
			this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Remove, string.Empty);
			base.Dispose();
		}

		/// <summary>
		/// Updates all the data.
		/// </summary>
		public void UpdateValues()
		{
			if (this.DataProvider.Symbol.State == BusinessObjectState.Fine)
			{
				// The price source follows the symbol's history type: last trade, mark, or
				// otherwise bid and ask.
				if (this.DataProvider.Symbol.HistoryType == HistoryType.Last)
					this.SetPrice(this.DataProvider.Symbol.Last);
				else if (this.DataProvider.Symbol.HistoryType == HistoryType.Mark)
					this.SetPrice(this.DataProvider.Symbol.Mark);
				else
					this.SetPrice(this.DataProvider.Symbol.Bid, this.DataProvider.Symbol.Ask);

				switch (this.AdditionalValueType)
				{
					case TickerTapeSymbolItemChangeType.RelativeChange:
						// The change text and color are recomputed only when TryUpdateChangeValue
						// reports a value worth drawing.
						if (this.TryUpdateChangeValue(this.DataProvider.Symbol.ChangePercentage))
						{
							if (double.IsNaN(this.DataProvider.Symbol.ChangePercentage))
								this.ChangeValue = string.Empty;
							else
								this.ChangeValue = this.DataProvider.Symbol.ChangePercentage.Format(2, false) + "%";

							// Positive change is green and negative is red; zero and NaN, which
							// fails both comparisons, fall to gray. For example, a change of -0.35
							// gives red.
							if (this.DataProvider.Symbol.ChangePercentage > 0)
								this.PriceColorClass = TickerTapeSymbolItemViewController.GREEN_CSS_CLASS;
							else if (this.DataProvider.Symbol.ChangePercentage < 0)
								this.PriceColorClass = TickerTapeSymbolItemViewController.RED_CSS_CLASS;
							else
								this.PriceColorClass = TickerTapeSymbolItemViewController.GRAY_CSS_CLASS;
						}
						break;
					case TickerTapeSymbolItemChangeType.AbsoluteChange:
						if (this.TryUpdateChangeValue(this.DataProvider.Symbol.Change))
						{
							if (double.IsNaN(this.DataProvider.Symbol.Change))
								this.ChangeValue = string.Empty;
							else
								this.ChangeValue = this.DataProvider.Symbol.FormatPrice(this.DataProvider.Symbol.Change);

							if (this.DataProvider.Symbol.Change > 0)
								this.PriceColorClass = TickerTapeSymbolItemViewController.GREEN_CSS_CLASS;
							else if (this.DataProvider.Symbol.Change < 0)
								this.PriceColorClass = TickerTapeSymbolItemViewController.RED_CSS_CLASS;
							else
								this.PriceColorClass = TickerTapeSymbolItemViewController.GRAY_CSS_CLASS;
						}
						break;
				}
			}
			else if (this.DataProvider.Symbol.State == BusinessObjectState.Deleted)
			{
				// Clearing the price caches and the change text makes the next Fine refresh redraw
				// even unchanged values. SetPrice then sees null caches, and TryUpdateChangeValue
				// no longer rejects an equal value once the text is empty.
				this.currentAsk = this.currentBid = this.currentPrice = null;
				this.PriceText = TickerTapeSymbolItemViewController.NO_DATA;
				this.ChangeValue = string.Empty;
				this.PriceColorClass = GRAY_CSS_CLASS;
			}
		}
		#endregion

		#region private methods
		private void SetPrice(double price)
		{
			// NaN never equals the cache, so NaN always passes this check; the next test stops
			// repeated NaN from rewriting the no-data text.
			if (price == this.currentPrice)
				return;
			var nan = double.IsNaN(price);
			if (nan && this.PriceText == TickerTapeSymbolItemViewController.NO_DATA)
				return;
			this.currentPrice = price;
			if (nan)
				this.PriceText = TickerTapeSymbolItemViewController.NO_DATA;
			else
				this.PriceText = this.DataProvider.Symbol.FormatPrice(price);
		}

		private void SetPrice(double bid, double ask)
		{
			// Only the formatted bid is shown; the ask is cached just for this equality test. The
			// test is bypassed while the no-data text is shown, so a valid pair replaces it even
			// if it equals the cache. The no-data text appears only when both bid and ask are NaN.
			if (bid == this.currentBid && ask == this.currentAsk && this.PriceText != TickerTapeSymbolItemViewController.NO_DATA)
				return;
			var nan = double.IsNaN(bid) && double.IsNaN(ask);
			if (nan && this.PriceText == TickerTapeSymbolItemViewController.NO_DATA)
				return;
			this.currentBid = bid;
			this.currentAsk = ask;
			if (nan)
				this.PriceText = TickerTapeSymbolItemViewController.NO_DATA;
			else
				this.PriceText = this.DataProvider.Symbol.FormatPrice(bid) ?? "";
		}
		private bool TryUpdateChangeValue(double changeValue)
		{
			// An equal value is rejected while a change text is shown, and NaN is rejected only
			// when the text is already empty. Example: with 1.5 cached and text shown, a new 1.5
			// returns false. A new NaN returns true, and UpdateValues then clears the text.
			if (changeValue == this.currentChangeValue && this.ChangeValue != string.Empty)
				return false;
			if (double.IsNaN(changeValue) && this.ChangeValue == string.Empty)
				return false;
			this.currentChangeValue = changeValue;
			return true;
		}
		#endregion
	}
}
