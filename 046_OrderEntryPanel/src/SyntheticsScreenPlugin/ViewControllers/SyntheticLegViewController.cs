/*
 * Builds one editable leg of a synthetic instrument: a currency symbol picker, a coefficient field
 * and a trade ratio field, plus ask, bid, last and mark labels and a close button. Edits in the
 * child controls are written straight into the shared SyntheticItem, and each edit is reported
 * through OnValueChanged. Choosing a symbol moves the price event subscriptions from the old
 * symbol to the new one and refreshes the labels. OnInitialize wires the handlers and loads the
 * item's values, Populate reapplies them, and Dispose or Remove unwires everything.
 */
namespace SyntheticsScreenPlugin.ViewControllers
{
	using System;
	using System.Collections.Generic;

	using TradingPlatform.BusinessLayer;
	using TradingPlatform.BusinessLayer.Utils;
	using TradingPlatform.PresentationLayer.Plugins;
	using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

	internal class SyntheticLegViewController : TemplateViewController
	{
		private readonly SymbolLookupViewController symbolLookup;
		private readonly NumericViewController numeric;
		private readonly NumericViewController tradeRatioController;
		private readonly TradingDataLabelViewController askValueLabel;
		private readonly TradingDataLabelViewController bidValueLabel;
		private readonly TradingDataLabelViewController lastValueLabel;
		private readonly TradingDataLabelViewController markValueLabel;
		private readonly ButtonViewController closeButton;
		/// <summary>
		/// Holds whatever SetErrorState was last set to; the getter returns it unchanged.
		/// </summary>
		private bool isValid;
		/// <summary>
		/// Becomes true only at the end of OnInitialize, so symbol changes raised while the lookup
		/// is first loaded do not reset the item's coefficient and trade ratio.
		/// </summary>
		private bool initialized;

		public event Action<SyntheticLegViewController> OnClose;

		public string ID
		{
			get { return ElementId; }
		}

		public SyntheticItem SyntheticItem { get; private set; }

		/// <summary>
		/// Setting true shows the "Symbol must be unique" error on the symbol lookup; setting false
		/// clears it.
		/// </summary>
		public bool SetErrorState
		{
			get { return this.isValid; }
			set
			{
				this.isValid = value;
				this.symbolLookup.SetError(value ? TradingPlatform.BusinessLayer.loc._("Symbol must be unique") : string.Empty);
			}
		}

		/// <summary>
		/// Child controllers address their HTML elements by this leg's ElementId plus a suffix such
		/// as ":numeric", so each leg's inputs stay distinct on the page.
		/// </summary>
		public SyntheticLegViewController(IHtmlBindable bindedObject, SyntheticItem syntheticItem, string parentId)
			: base(bindedObject, "SynteticSymbolLeg", parentId)
		{
			this.SyntheticItem = syntheticItem;
			this.symbolLookup = new SymbolLookupViewController(this.BindedObject, this.ElementId + ":symbol_lookup");
			this.numeric = new NumericViewController(this.BindedObject, this.ElementId + ":numeric");
			this.tradeRatioController = new NumericViewController(this.BindedObject, this.ElementId + ":tradeRatio");
			this.askValueLabel = new TradingDataLabelViewController(this.BindedObject, this.ElementId + ":askValue", "sellColor");
			this.bidValueLabel = new TradingDataLabelViewController(this.BindedObject, this.ElementId + ":bidValue", "buyColor");
			this.lastValueLabel = new TradingDataLabelViewController(this.BindedObject, this.ElementId + ":lastValue", string.Empty);
			this.markValueLabel = new TradingDataLabelViewController(this.BindedObject, this.ElementId + ":markValue", string.Empty);
			this.closeButton = new ButtonViewController(this.BindedObject, this.ElementId + ":close");
		}

		protected override void OnInitialize()
		{
			base.OnInitialize();

			this.askValueLabel.Initialize();
			this.askValueLabel.Text = string.Empty;
			this.bidValueLabel.Initialize();
			this.bidValueLabel.Text = string.Empty;
			this.lastValueLabel.Initialize();
			this.lastValueLabel.Text = string.Empty;
			this.markValueLabel.Initialize();
			this.markValueLabel.Text = string.Empty;
			this.symbolLookup.Initialize();
			this.symbolLookup.ValueChanged += this.SymbolLookup_ValueChanged;
			this.symbolLookup.SelectedSymbol = this.SyntheticItem.Symbol;
			// The lookup only offers symbols of type Currency.
			this.symbolLookup.Filtration = new SymbolLookupViewControllerFiltration
			{
				FiltrationType = SymbolLookupViewControllerFiltrationType.SymbolTypes,
				SymbolTypelist = new List<SymbolType> { SymbolType.Currency }
			};

			this.numeric.Initialize();
			this.numeric.ValueChanged += this.Numeric_ValueChanged;
			this.numeric.Value = (decimal)this.SyntheticItem.Coefficient;

			this.tradeRatioController.Initialize();
			this.tradeRatioController.ValueChanged += this.TradeRatio_ValueChanged;
			this.tradeRatioController.Value = (decimal)this.SyntheticItem.TradeRatio;

			// Runs after the symbol is assigned, because the trade ratio step and precision depend
			// on the selected symbol.
			this.UpdateNumericParameters();

			this.closeButton.Initialize();
			this.closeButton.Click += this.CloseButton_Click;

			this.initialized = true;
		}

		protected override void OnPopulate()
		{
			base.OnPopulate();

			this.symbolLookup.Populate();
			this.numeric.Populate();
			this.tradeRatioController.Populate();
			this.askValueLabel.Populate();
			this.bidValueLabel.Populate();
			this.lastValueLabel.Populate();
			this.markValueLabel.Populate();

			// The item's stored values are written again after the limits are set, so the fields
			// show SyntheticItem's values whatever populating the children displayed.
			this.UpdateNumericParameters();
			numeric.Value = (decimal)SyntheticItem.Coefficient;
			tradeRatioController.Value = (decimal)SyntheticItem.TradeRatio;
		}

		public override void Dispose()
		{
			// Detaches from the symbol's quote, last, day bar and mark events so the symbol stops
			// calling into this disposed leg.
			this.UnSubscribeSymbol(this.SyntheticItem.Symbol);
			this.symbolLookup.ValueChanged -= this.SymbolLookup_ValueChanged;
			this.numeric.ValueChanged -= this.Numeric_ValueChanged;
			this.tradeRatioController.ValueChanged -= this.TradeRatio_ValueChanged;
			this.closeButton.Click -= this.CloseButton_Click;

			this.symbolLookup.Dispose();
			this.numeric.Dispose();
			this.tradeRatioController.Dispose();
			this.askValueLabel.Dispose();
			this.bidValueLabel.Dispose();
			this.lastValueLabel.Dispose();
			this.markValueLabel.Dispose();
			this.closeButton.Dispose();

			base.Dispose();
		}

		public override void Localize()
		{
			base.Localize();

			this.symbolLookup.Localize();
		}

		/// <summary>
		/// The value is stored in the item even when it is zero; zero only puts an error on the
		/// field, and listeners are still notified.
		/// </summary>
		private void Numeric_ValueChanged(ViewController viewController)
		{
			this.SyntheticItem.Coefficient = (double)this.numeric.Value;
			if (this.SyntheticItem.Coefficient == 0)
			{
				this.numeric.SetError(TradingPlatform.BusinessLayer.loc._("Coefficient cannot be zero"));
			}
			else
			{
				this.numeric.SetError("");
			}
			base.OnValueChanged(null);
		}

		private void TradeRatio_ValueChanged(ViewController viewController)
		{
			this.SyntheticItem.TradeRatio = (double)this.tradeRatioController.Value;
			if (this.SyntheticItem.TradeRatio == 0)
			{
				this.tradeRatioController.SetError(TradingPlatform.BusinessLayer.loc._("Trade ratio cannot be zero"));
			}
			else
			{
				this.tradeRatioController.SetError("");
			}
			base.OnValueChanged(null);
		}

		/// <summary>
		/// Order matters: UnSubscribeSymbol reads SyntheticItem.Symbol, so it must run before the
		/// item's symbol is replaced, and subscribing must follow the assignment.
		/// </summary>
		private void SymbolLookup_ValueChanged(ViewController viewController)
		{
			this.UnSubscribeSymbol(this.SyntheticItem.Symbol);
			this.ClearQuotes();

			// Resets happen only after initialization and only for a real change; picking a symbol
			// with MinLot 0.1 sets the coefficient to 1 and the trade ratio to 0.1, while
			// reselecting the same symbol keeps both values.
			bool changeValues = this.initialized && this.SyntheticItem.Symbol != this.symbolLookup.SelectedSymbol;

			this.SyntheticItem.Symbol = this.symbolLookup.SelectedSymbol;
			this.UpdateNumericParameters();
			if (changeValues && this.SyntheticItem.Symbol != null)
			{
				this.numeric.Value = decimal.One;
				this.tradeRatioController.Value = (decimal)this.SyntheticItem.Symbol.MinLot;
			}
			this.UpdatePrices(true, true, true);
			this.SubscribeSymbol(this.SyntheticItem.Symbol);

			base.OnValueChanged(null);
		}

		/// <summary>
		/// The coefficient always takes 9 decimal places with a 1e-9 step. The trade ratio steps by
		/// LotStep when the platform shows this symbol type's quantity in lots, otherwise by
		/// NotionalValueStep, with decimals taken from that step; with no symbol, or one not fully
		/// loaded, it falls back to whole numbers with step 1.
		/// </summary>
		private void UpdateNumericParameters()
		{
			this.numeric.DecimalPlaces = 9;
			this.numeric.Increment = (decimal)Math.Pow(10, -9);

			if (this.SyntheticItem.Symbol != null && this.SyntheticItem.Symbol.State == BusinessObjectState.Fully)
			{
				var increment = Application.Instance.NeedDisplayQuantityInLots(this.SyntheticItem.Symbol.SymbolType) 
					? (decimal)this.SyntheticItem.Symbol.LotStep 
					: (decimal)this.SyntheticItem.Symbol.NotionalValueStep;

				this.tradeRatioController.DecimalPlaces = CoreMath.GetValuePrecision(increment);
				this.tradeRatioController.Increment = increment;
			}
			else
			{
				this.tradeRatioController.DecimalPlaces = 0;
				this.tradeRatioController.Increment = decimal.One;
			}
		}

		/// <summary>
		/// Each event handler refreshes only the labels its data affects: last for a new last, ask
		/// and bid for a quote, mark for a mark, and all four for a day bar.
		/// </summary>
		private void Symbol_NewLast(Symbol symbol, Last last)
		{
			this.UpdatePrices(false, true, false);
		}

		private void Symbol_NewQuote(Symbol symbol, Quote quote)
		{
			this.UpdatePrices(true, false, false);
		}

		private void Symbol_NewDayBar(Symbol symbol, DayBar dayBar)
		{
			this.UpdatePrices(true, true, true);
		}

		private void Symbol_NewMark(Symbol symbol, Mark mark)
		{
			this.UpdatePrices(false, false, true);
		}

		/// <summary>
		/// The flags choose which labels to rewrite from the symbol's current prices; with no
		/// symbol nothing changes, and an exception while formatting leaves the labels not yet
		/// written as they were.
		/// </summary>
		private void UpdatePrices(bool level1, bool last, bool mark)
		{
			try
			{
				if (this.SyntheticItem.Symbol == null)
					return;

				if (level1)
				{
					this.askValueLabel.Text = this.SyntheticItem.Symbol.FormatPrice(this.SyntheticItem.Symbol.Ask);
					this.bidValueLabel.Text = this.SyntheticItem.Symbol.FormatPrice(this.SyntheticItem.Symbol.Bid);
				}

				if (last)
				{
					this.lastValueLabel.Text = this.SyntheticItem.Symbol.FormatPrice(this.SyntheticItem.Symbol.Last);
				}

				if (mark)
				{
					this.markValueLabel.Text = this.SyntheticItem.Symbol.FormatPrice(this.SyntheticItem.Symbol.Mark);
				}
			}
			catch
			{
			}
		}

		/// <summary>
		/// OnClose is raised before Remove, so handlers still see the leg with its child
		/// controllers intact.
		/// </summary>
		private void CloseButton_Click(object sender, EventArgs e)
		{		
			this.OnClose?.Invoke(this);
			this.Remove();
		}

		/// <summary>
		/// Deletes this leg's element from the page, then disposes the controller and its children.
		/// </summary>
		public void Remove()
		{
			this.BindedObject.UpdateHtml(this.ElementId, HtmlAction.Remove, String.Empty);
			this.Dispose();
		}

		private void SubscribeSymbol(Symbol symbol)
		{
			if (symbol == null)
				return;

			this.SyntheticItem.Symbol.NewQuote += this.Symbol_NewQuote;
			this.SyntheticItem.Symbol.NewLast += this.Symbol_NewLast;
			this.SyntheticItem.Symbol.NewDayBar += this.Symbol_NewDayBar;
			this.SyntheticItem.Symbol.NewMark += this.Symbol_NewMark;
		}

		private void UnSubscribeSymbol(Symbol symbol)
		{
			if (symbol == null)
				return;

			this.SyntheticItem.Symbol.NewQuote -= this.Symbol_NewQuote;
			this.SyntheticItem.Symbol.NewLast -= this.Symbol_NewLast;
			this.SyntheticItem.Symbol.NewDayBar -= this.Symbol_NewDayBar;
			this.SyntheticItem.Symbol.NewMark -= this.Symbol_NewMark;
		}

		private void ClearQuotes()
		{
			this.askValueLabel.Text = string.Empty;
			this.bidValueLabel.Text = string.Empty;
			this.lastValueLabel.Text = string.Empty;
			this.markValueLabel.Text = string.Empty;
		}
	}

	/// <summary>
	/// Price label that shows "--" in place of an empty or "N/A" value and adds its colour class
	/// (sellColor, buyColor or none) to the value element on every update.
	/// </summary>
	internal class TradingDataLabelViewController : LabelViewController
	{
		private string ValueClass;

		private const string EmptyValue = "--";

		public TradingDataLabelViewController(IHtmlBindable bindedObject, string elementId, string valueClass) 
			: base(bindedObject, elementId)
		{
			this.ValueClass = valueClass;
		}

		public override string Text
		{
			get
			{
				return base.Text;
			}
			set
			{
				// Both branches append ValueClass again; only the displayed text differs.
				if (string.IsNullOrEmpty(value) || value == "N/A")
				{
					base.Text = EmptyValue;
					BindedObject.UpdateHtml(ValueId, HtmlAction.AppendClass, ValueClass);
				}
				else
				{
					base.Text = value;
					BindedObject.UpdateHtml(ValueId, HtmlAction.AppendClass, ValueClass);
				}
			}
		}
	}
}
