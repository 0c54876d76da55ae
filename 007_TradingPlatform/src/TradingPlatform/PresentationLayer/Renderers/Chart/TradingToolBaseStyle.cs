/*
 * Holds the visual style shared by chart trading tools: colors, fonts and flags for the buy/sell
 * plates, the price label, the price scale marker and the price line. The Settings getter turns
 * this state into a list of setting items, each keyed by UniqueId plus a property name, and the
 * setter reads the same keys back into the properties. Theme colors are applied once in the
 * constructor and again whenever OnThemeChanged is called. The price scale marker colors and the
 * price line colors each keep a brush or pen in step, so renderers can read ready-made drawing
 * objects instead of building them per frame.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	/// <summary>
	/// Derived styles supply the unique id and a fonts provider; they can override UniqueId,
	/// LocalizedVisibleSettingText, Settings, PriceLineStyle and PriceLineWidth.
	/// </summary>
	public abstract class TradingToolBaseStyle : ICustomizable, IThemeChanged
	{
		/// <summary>
		/// Prefix of every settings key this class writes and reads. If it changes between a
		/// Settings get and a Settings set, the setter finds no matching keys and changes nothing.
		/// </summary>
		public virtual string UniqueId => uniqueId;

		/// <summary>
		/// The ColorResource objects are created once in the constructor and never replaced. Theme
		/// and settings changes only assign their Color, so a renderer holding a reference keeps
		/// seeing current values.
		/// </summary>
		internal ColorResource BuyPlateStyle { get; private set; }

		internal ColorResource SellPlateStyle { get; private set; }

		internal ColorResource BuyPlateHoverStyle { get; private set; }

		internal ColorResource SellPlateHoverStyle { get; private set; }

		internal ColorResource PlateBackgroundStyle { get; private set; }

		internal System.Drawing.Font PlateTextFont { get; private set; }

		internal ColorResource BuyPlateTextStyle { get; private set; }

		internal ColorResource SellPlateTextStyle { get; private set; }

		internal ColorResource BuyPlateTextHoverStyle { get; private set; }

		internal ColorResource SellPlateTextHoverStyle { get; private set; }

		internal bool ShowPriceLabel { get; set; }

		internal System.Drawing.Font PriceLabelFont { get; private set; }

		internal ColorResource PriceLabelBackgroundStyle { get; private set; }

		internal ColorResource PriceLabelTextStyle { get; private set; }

		internal bool ShowPriceScaleMarker { get; set; }

		/// <summary>
		/// Each assignment replaces BuyPriceScaleMarkerBrush with a new SolidBrush, even when the
		/// color is unchanged, because there is no equality check here. The brush stays null until
		/// the first assignment, which ApplyThemeColors makes in the constructor.
		/// </summary>
		internal System.Drawing.Color BuyPriceScaleMarkerColor
		{
			get => buyPriceScaleMarkerColor;
			set
			{
				buyPriceScaleMarkerColor = value;
				BuyPriceScaleMarkerBrush = new SolidBrush(value);
			}
		}

		internal SolidBrush BuyPriceScaleMarkerBrush { get; private set; }

		/// <summary>
		/// Works like BuyPriceScaleMarkerColor: every set rebuilds SellPriceScaleMarkerBrush from
		/// the new value.
		/// </summary>
		internal System.Drawing.Color SellPriceScaleMarkerColor
		{
			get => sellPriceScaleMarkerColor;
			set
			{
				sellPriceScaleMarkerColor = value;
				SellPriceScaleMarkerBrush = new SolidBrush(value);
			}
		}

		internal SolidBrush SellPriceScaleMarkerBrush { get; private set; }

		internal System.Drawing.Font PriceScaleMarkerFont { get; private set; }

		/// <summary>
		/// Every set rebuilds BuyPriceScaleMarkerFontBrush, the same way the marker color
		/// properties do.
		/// </summary>
		internal System.Drawing.Color BuyPriceScaleMarkerFontColor
		{
			get => buyPriceScaleMarkerFontColor;
			set
			{
				buyPriceScaleMarkerFontColor = value;
				BuyPriceScaleMarkerFontBrush = new SolidBrush(value);
			}
		}

		internal SolidBrush BuyPriceScaleMarkerFontBrush { get; private set; }

		/// <summary>
		/// Every set rebuilds SellPriceScaleMarkerFontBrush from the new value.
		/// </summary>
		internal System.Drawing.Color SellPriceScaleMarkerFontColor
		{
			get => sellPriceScaleMarkerFontColor;
			set
			{
				sellPriceScaleMarkerFontColor = value;
				SellPriceScaleMarkerFontBrush = new SolidBrush(value);
			}
		}

		internal SolidBrush SellPriceScaleMarkerFontBrush { get; private set; }

		internal bool ShowPriceLine { get; set; }

		internal TradingToolBaseStylePriceLineType PriceLineType { get; set; }

		/// <summary>
		/// Unlike the marker colors, this setter skips work when nothing changes.
		/// </summary>
		internal System.Drawing.Color BuyPriceLineColor
		{
			get => buyPriceLineColor;
			set
			{
				// The early return applies only once the pen exists. The first assignment
				// therefore always builds BuyPriceLinePen, even if the value equals the field's
				// default color.
				if (BuyPriceLinePen != null
					&& buyPriceLineColor == value)
				{
					return;
				}

				buyPriceLineColor = value;
				UpdateBuyPriceLinePen();
			}
		}

		/// <summary>
		/// Mirrors BuyPriceLineColor for the sell side and rebuilds only SellPriceLinePen.
		/// </summary>
		internal System.Drawing.Color SellPriceLineColor
		{
			get => sellPriceLineColor;
			set
			{
				if (SellPriceLinePen != null
					&& sellPriceLineColor == value)
				{
					return;
				}

				sellPriceLineColor = value;
				UpdateSellPriceLinePen();
			}
		}

		/// <summary>
		/// Style is shared by both pens, so a change rebuilds the buy pen and the sell pen.
		/// </summary>
		internal virtual LineStyle PriceLineStyle
		{
			get => priceLineStyle;
			set
			{
				// Returns early only when both pens already exist and the style is unchanged. If
				// either pen is still null, both are built.
				if (BuyPriceLinePen != null
					&& SellPriceLinePen != null
					&& priceLineStyle == value)
				{
					return;
				}

				priceLineStyle = value;
				UpdateBuyPriceLinePen();
				UpdateSellPriceLinePen();
			}
		}

		/// <summary>
		/// Width is shared by both pens and follows the same skip rule as PriceLineStyle. For
		/// example, going from 1 to 2 rebuilds both pens, while setting 2 again does nothing.
		/// </summary>
		internal virtual int PriceLineWidth
		{
			get => priceLineWidth;
			set
			{
				if (BuyPriceLinePen != null
					&& SellPriceLinePen != null
					&& priceLineWidth == value)
				{
					return;
				}

				priceLineWidth = value;
				UpdateBuyPriceLinePen();
				UpdateSellPriceLinePen();
			}
		}
				
		/// <summary>
		/// Rebuilt only through UpdateBuyPriceLinePen, from buyPriceLineColor, priceLineWidth and
		/// priceLineStyle.
		/// </summary>
		internal Pen BuyPriceLinePen { get; private set; }

		internal Pen SellPriceLinePen { get; private set; }

		public virtual string LocalizedVisibleSettingText => localizedVisibleSettingText;

		/// <summary>
		/// Order matters here. The color resources must exist before ApplyThemeColors assigns their
		/// Color. Width and style are written to the fields rather than through the properties, so
		/// no pen is built before the theme colors arrive. When ApplyThemeColors then sets the
		/// price line colors, the pens are built with width 1 and a solid style.
		/// </summary>
		public TradingToolBaseStyle(IChartTradingToolsFontsProvider fontsProvider, string uniqueId)
		{
			this.uniqueId = uniqueId;

			// These separator groups are created once and reused by every Settings call. The price
			// label and offset groups are instead created anew inside the getter.
			generalSeparatorGroup = new SettingItemSeparatorGroup(string.Empty, 10);
			plateSeparatorGroup = new SettingItemSeparatorGroup(string.Empty, 20);
			priceScaleMarkerSeparatorGroup = new SettingItemSeparatorGroup(string.Empty, 40);
			priceLineSeparatorGroup = new SettingItemSeparatorGroup(string.Empty, 50);
			// This relation points at the key of the Visible switcher with the value true, and
			// most setting items below attach to it. The key is computed once here from UniqueId,
			// so an overridden UniqueId is evaluated during base construction.
			visibilityRelation = new SettingItemRelationVisibility(UniqueId + nameof(Visible), new object[] { true });
			BuyPlateStyle = new ColorResource();
			SellPlateStyle = new ColorResource();
			BuyPlateHoverStyle = new ColorResource();
			SellPlateHoverStyle = new ColorResource();
			PlateBackgroundStyle = new ColorResource();
			// All three fonts start as 10-pixel regular Arial. Only the Settings setter replaces
			// them, and it swaps in the incoming font object.
			PlateTextFont = new System.Drawing.Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Pixel);
			BuyPlateTextStyle = new ColorResource();
			SellPlateTextStyle = new ColorResource();
			BuyPlateTextHoverStyle = new ColorResource();
			SellPlateTextHoverStyle = new ColorResource();
			ShowPriceLabel = true;
			PriceLabelFont = new System.Drawing.Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Pixel);
			PriceLabelTextStyle = new ColorResource();
			PriceLabelBackgroundStyle = new ColorResource();
			ShowPriceScaleMarker = true;
			PriceScaleMarkerFont = new System.Drawing.Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Pixel);
			ShowPriceLine = true;
			PriceLineType = TradingToolBaseStylePriceLineType.Right;
			priceLineWidth = 1;
			priceLineStyle = LineStyle.Solid;
			FontsProvider = fontsProvider;
			// Sets every theme-driven color. This also creates the marker brushes and both price
			// line pens for the first time.
			ApplyThemeColors();
		}

		private readonly string uniqueId;

		/// <summary>
		/// Starts false, so a new style reports itself as not visible until Visible is set or
		/// loaded from settings.
		/// </summary>
		private bool visible;

		public bool Visible
		{
			get => visible;
			set
			{
				visible = value;
			}
		}

		protected readonly SettingItemSeparatorGroup generalSeparatorGroup;

		protected readonly SettingItemSeparatorGroup plateSeparatorGroup;

		protected readonly SettingItemSeparatorGroup priceScaleMarkerSeparatorGroup;

		protected readonly SettingItemSeparatorGroup priceLineSeparatorGroup;

		protected readonly SettingItemRelationVisibility visibilityRelation;

		private System.Drawing.Color buyPriceScaleMarkerColor;

		private System.Drawing.Color sellPriceScaleMarkerColor;

		private System.Drawing.Color buyPriceScaleMarkerFontColor;

		private System.Drawing.Color sellPriceScaleMarkerFontColor;

		private System.Drawing.Color buyPriceLineColor;

		private System.Drawing.Color sellPriceLineColor;

		private LineStyle priceLineStyle;

		private int priceLineWidth;

		private readonly string localizedVisibleSettingText;

		private TradingToolBaseStyleElementVisibility slTPVisibility;

		public TradingToolBaseStyleElementVisibility SlTPVisibility
		{
			get => slTPVisibility;
			set
			{
				slTPVisibility = value;
			}
		}

		/// <summary>
		/// The settings editor limits this value to 0 through 99, but the property itself accepts
		/// any int.
		/// </summary>
		private int offsetPercentage;

		public int OffsetPercentage
		{
			get => offsetPercentage;
			set
			{
				offsetPercentage = value;
			}
		}

		internal IChartTradingToolsFontsProvider FontsProvider
		{
			get
			{
				return fontsProvider;
			}
			private set
			{
				fontsProvider = value;
			}
		}

		private IChartTradingToolsFontsProvider fontsProvider;

		/// <summary>
		/// Each get builds a fresh list. Every key is UniqueId plus a property name, and the setter
		/// below looks up exactly these keys. For pair colors the buy property's name serves as the
		/// key for both sides.
		/// </summary>
		public virtual System.Collections.Generic.IList<SettingItem> Settings
		{
			get
			{
				List<SettingItem> settings = new List<SettingItem>();

				settings.Add(new SettingItemBooleanSwitcher(UniqueId + nameof(Visible), Visible, 10)
				{
					Text = LocalizedVisibleSettingText,
					SeparatorGroup = generalSeparatorGroup
				});

				settings.Add(new SettingItemColor(UniqueId + nameof(PlateBackgroundStyle), PlateBackgroundStyle.Color, 20)
				{
					Text = loc._("The_background_color_of_the_plates", default, nameof(TradingToolBaseStyle)),
					ColorText = loc._("Invisible", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = plateSeparatorGroup,
					Relation = visibilityRelation
				});

				// PairColor carries the buy color as Color1 and the sell color as Color2. The
				// setter splits them back in the same order.
				settings.Add(new SettingItemPairColor(UniqueId + nameof(BuyPlateStyle), new PairColor(BuyPlateStyle.Color, SellPlateStyle.Color, loc._("buylower", default, nameof(TradingToolBaseStyle)), loc._("Selllower", default, nameof(TradingToolBaseStyle))), 30)
				{
					Text = loc._("The_plate_background_color", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = plateSeparatorGroup,
					Relation = visibilityRelation
				});

				settings.Add(new SettingItemPairColor(UniqueId + nameof(BuyPlateHoverStyle), new PairColor(BuyPlateHoverStyle.Color, SellPlateHoverStyle.Color, loc._("buylower", default, nameof(TradingToolBaseStyle)), loc._("Selllower", default, nameof(TradingToolBaseStyle))), 35)
				{
					Text = loc._("Hover_plate_background_color", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = plateSeparatorGroup,
					Relation = visibilityRelation
				});

				settings.Add(new SettingItemPairColor(UniqueId + nameof(BuyPlateTextStyle), new PairColor(BuyPlateTextStyle.Color, SellPlateTextStyle.Color, loc._("buylower", default, nameof(TradingToolBaseStyle)), loc._("Selllower", default, nameof(TradingToolBaseStyle))), 40)
				{
					Text = loc._("The_plate_text_color", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = plateSeparatorGroup,
					Relation = visibilityRelation
				});

				settings.Add(new SettingItemPairColor(UniqueId + nameof(BuyPlateTextHoverStyle), new PairColor(BuyPlateTextHoverStyle.Color, SellPlateTextHoverStyle.Color, loc._("buylower", default, nameof(TradingToolBaseStyle)), loc._("Selllower", default, nameof(TradingToolBaseStyle))), 50)
				{
					Text = loc._("Hover_plate_text_color", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = plateSeparatorGroup,
					Relation = visibilityRelation
				});

				// Created per call and tied to the ShowPriceLabel key. The label's color and font
				// items depend on that checkbox, while the checkbox itself depends on Visible.
				SettingItemRelationVisibility priceLabelVisibilityRelation = new SettingItemRelationVisibility(UniqueId + nameof(ShowPriceLabel), new object[] { true });

				SettingItemSeparatorGroup priceLabelSeparatorGroup = new SettingItemSeparatorGroup(string.Empty, 30);

				settings.Add(new SettingItemBoolean(UniqueId + nameof(ShowPriceLabel), ShowPriceLabel, 60)
				{
					Text = loc._("Show_price", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceLabelSeparatorGroup,
					Relation = visibilityRelation
				});

				settings.Add(new SettingItemColor(UniqueId + nameof(PriceLabelBackgroundStyle), PriceLabelBackgroundStyle.Color, 65)
				{
					Text = loc._("Background_color", default, nameof(TradingToolBaseStyle)),
					ColorText = loc._("Invisible", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceLabelSeparatorGroup,
					Relation = priceLabelVisibilityRelation
				});

				settings.Add(new SettingItemFont(UniqueId + nameof(PriceLabelFont), PriceLabelFont, 70)
				{
					Text = loc._("Font", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceLabelSeparatorGroup,
					Relation = priceLabelVisibilityRelation,
					VisibilityMode = VisibilityMode.Layout
				});

				settings.Add(new SettingItemColor(UniqueId + nameof(PriceLabelTextStyle), PriceLabelTextStyle.Color, 80)
				{
					Text = loc._("Text_color", default, nameof(TradingToolBaseStyle)),
					ColorText = loc._("Invisible", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceLabelSeparatorGroup,
					Relation = priceLabelVisibilityRelation
				});

				// Like the price label relation, this ties the marker color, font and font color
				// items to the ShowPriceScaleMarker key.
				SettingItemRelationVisibility priceScaleMarkerVisibilityRelation = new SettingItemRelationVisibility(UniqueId + nameof(ShowPriceScaleMarker), new object[] { true });

				settings.Add(new SettingItemBoolean(UniqueId + nameof(ShowPriceScaleMarker), ShowPriceScaleMarker, 90)
				{
					Text = loc._("Show_price_scale_marker", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceScaleMarkerSeparatorGroup,
					Relation = visibilityRelation
				});

				// This reads the Color properties rather than the brushes, so it reports the last
				// assigned colors.
				settings.Add(new SettingItemPairColor(UniqueId + nameof(BuyPriceScaleMarkerColor), new PairColor(BuyPriceScaleMarkerColor, SellPriceScaleMarkerColor, loc._("buylower", default, nameof(TradingToolBaseStyle)), loc._("Selllower", default, nameof(TradingToolBaseStyle))), 100)
				{
					Text = loc._("Price_scale_marker_color", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceScaleMarkerSeparatorGroup,
					Relation = priceScaleMarkerVisibilityRelation
				});

				settings.Add(new SettingItemFont(UniqueId + nameof(PriceScaleMarkerFont), PriceScaleMarkerFont, 110)
				{
					Text = loc._("Font", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceScaleMarkerSeparatorGroup,
					Relation = priceScaleMarkerVisibilityRelation,
					VisibilityMode = VisibilityMode.Layout
				});

				settings.Add(new SettingItemPairColor(UniqueId + nameof(BuyPriceScaleMarkerFontColor), new PairColor(BuyPriceScaleMarkerFontColor, SellPriceScaleMarkerFontColor, loc._("buylower", default, nameof(TradingToolBaseStyle)), loc._("Selllower", default, nameof(TradingToolBaseStyle))), 120)
				{
					Text = loc._("Font_color", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceScaleMarkerSeparatorGroup,
					Relation = priceScaleMarkerVisibilityRelation
				});

				SettingItemRelationVisibility priceLineVisibilityRelation = new SettingItemRelationVisibility(UniqueId + nameof(ShowPriceLine), new object[] { true });

				// The option values are the enum values cast to int. GetItemByValue below relies
				// on this to pick the current PriceLineType.
				List<SelectItem> tradingToolPriceLineTypeSelectItems = new List<SelectItem>()
				{
				new SelectItem(loc._("Full", default, nameof(TradingToolBaseStyle)), (int)TradingToolBaseStylePriceLineType.Full),
				new SelectItem(loc._("Right", default, nameof(TradingToolBaseStyle)), (int)TradingToolBaseStylePriceLineType.Right)
				};

				settings.Add(new SettingItemBoolean(UniqueId + nameof(ShowPriceLine), ShowPriceLine, 130)
				{
					Text = loc._("Show_price_line", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceLineSeparatorGroup,
					Relation = visibilityRelation
				});

				SelectItem selectedPriceLineType = tradingToolPriceLineTypeSelectItems.GetItemByValue((int)PriceLineType);

				settings.Add(new SettingItemSelectorLocalized(UniqueId + nameof(PriceLineType), selectedPriceLineType, tradingToolPriceLineTypeSelectItems, 135)
				{
					Text = loc._("Type", default, nameof(TradingToolBaseStyle)),
					Relation = priceLineVisibilityRelation,
					SeparatorGroup = priceLineSeparatorGroup,
				});

				// Width and style travel together in one LineOptions under the PriceLineStyle key.
				// Color is turned off here because the buy and sell line colors are edited by the
				// pair color item that follows.
				settings.Add(new SettingItemLineOptions(UniqueId + nameof(PriceLineStyle), new TradingPlatform.BusinessLayer.LineOptions()
				{
					Width = PriceLineWidth,
					LineStyle = PriceLineStyle,
					WithCheckBox = false,
					WithColor = false
				}, 140)
				{
					Text = loc._("Price_line_settings", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceLineSeparatorGroup,
					Relation = priceLineVisibilityRelation
				});

				settings.Add(new SettingItemPairColor(UniqueId + nameof(BuyPriceLineColor), new PairColor(BuyPriceLineColor, SellPriceLineColor, loc._("buylower", default, nameof(TradingToolBaseStyle)), loc._("Selllower", default, nameof(TradingToolBaseStyle))), 150)
				{
					Text = loc._("Price_line_color", default, nameof(TradingToolBaseStyle)),
					SeparatorGroup = priceLineSeparatorGroup,
					Relation = priceLineVisibilityRelation
				});

				List<SelectItem> tradingToolVisibilitySelectItems = new List<SelectItem>
				{
		new SelectItem(loc._("Always", default, nameof(TradingToolBaseStyle)), (int)TradingToolBaseStyleElementVisibility.Always),
		new SelectItem(loc._("LeftEntry", default, nameof(TradingToolBaseStyle)), (int)TradingToolBaseStyleElementVisibility.LeftEntry),
		new SelectItem(loc._("Volume", default, nameof(TradingToolBaseStyle)), (int)TradingToolBaseStyleElementVisibility.Volume),
				};

				SettingItemSeparatorGroup offsetSeparatorGroup = new SettingItemSeparatorGroup(string.Empty, 60);

				// This single integer item sets SortIndex in the initializer instead of passing it
				// to the constructor, as the other items do.
				settings.AddRange(new SettingItem[]
				{
					new SettingItemInteger(UniqueId + nameof(OffsetPercentage), OffsetPercentage)
					{
						Text = loc._("ChartInside", default, nameof(TradingToolBaseStyle)),
						SortIndex = 150,
						Minimum = 0,
						Maximum = 99,
						Relation = visibilityRelation,
						SeparatorGroup = offsetSeparatorGroup
					}
				});

				// The current SlTPVisibility is matched by its int value against the three options
				// built above.
				SelectItem selectedVisibility = tradingToolVisibilitySelectItems.GetItemByValue((int)SlTPVisibility);

				settings.Add(new SettingItemSelectorLocalized(UniqueId + nameof(SlTPVisibility), selectedVisibility, tradingToolVisibilitySelectItems, 160)
				{
					Text = loc._("Visibility", default, nameof(TradingToolBaseStyle)),
					Relation = visibilityRelation,
					SeparatorGroup = offsetSeparatorGroup
				});

				return settings;
			}
			// SettingsHolder provides a name-keyed dictionary over the incoming items. Each key is
			// optional: if it is missing, or its value has the wrong type, the property keeps its
			// current value.
			set
			{
				// If any step throws, the exception is only logged. Properties applied before the
				// failure stay changed, and the keys after it are skipped.
				try
				{
					Dictionary<string, SettingItem> dict = new SettingsHolder(value);

					if (dict.TryGetValue(UniqueId + nameof(Visible), out SettingItem item)
						&& item.Value is bool visible)
					{
						Visible = visible;
					}

					if (dict.TryGetValue(UniqueId + nameof(PlateBackgroundStyle), out item)
						&& item.Value is System.Drawing.Color plateBackgroundStyleColor)
					{
						PlateBackgroundStyle.Color = plateBackgroundStyleColor;
					}

					if (dict.TryGetValue(UniqueId + nameof(BuyPlateStyle), out item)
						&& item.Value is PairColor buyPlateStylePairColor)
					{
						BuyPlateStyle.Color = buyPlateStylePairColor.Color1;
						SellPlateStyle.Color = buyPlateStylePairColor.Color2;
					}

					if (dict.TryGetValue(UniqueId + nameof(BuyPlateHoverStyle), out item)
						&& item.Value is PairColor buyPlateHoverStylePairColor)
					{
						BuyPlateHoverStyle.Color = buyPlateHoverStylePairColor.Color1;
						SellPlateHoverStyle.Color = buyPlateHoverStylePairColor.Color2;
					}

					// The getter never emits a PlateTextFont item, so this font changes only when
					// a caller supplies that key itself.
					if (dict.TryGetValue(UniqueId + nameof(PlateTextFont), out item)
						&& item.Value is System.Drawing.Font plateTextFont)
					{
						PlateTextFont = plateTextFont;
					}

					if (dict.TryGetValue(UniqueId + nameof(BuyPlateTextStyle), out item)
						&& item.Value is PairColor buyPlateTextStylePairColor)
					{
						BuyPlateTextStyle.Color = buyPlateTextStylePairColor.Color1;
						SellPlateTextStyle.Color = buyPlateTextStylePairColor.Color2;
					}

					if (dict.TryGetValue(UniqueId + nameof(BuyPlateTextHoverStyle), out item)
						&& item.Value is PairColor buyPlateTextHoverStylePairColor)
					{
						BuyPlateTextHoverStyle.Color = buyPlateTextHoverStylePairColor.Color1;
						SellPlateTextHoverStyle.Color = buyPlateTextHoverStylePairColor.Color2;
					}

					if (dict.TryGetValue(UniqueId + nameof(ShowPriceLabel), out item)
						&& item.Value is bool showPriceLabel)
					{
						ShowPriceLabel = showPriceLabel;
					}

					if (dict.TryGetValue(UniqueId + nameof(PriceLabelBackgroundStyle), out item)
						&& item.Value is System.Drawing.Color priceLabelBackgroundStyleColor)
					{
						PriceLabelBackgroundStyle.Color = priceLabelBackgroundStyleColor;
					}

					if (dict.TryGetValue(UniqueId + nameof(PriceLabelFont), out item)
						&& item.Value is System.Drawing.Font priceLabelFont)
					{
						PriceLabelFont = priceLabelFont;
					}

					if (dict.TryGetValue(UniqueId + nameof(PriceLabelTextStyle), out item)
						&& item.Value is System.Drawing.Color priceLabelTextStyle)
					{
						PriceLabelTextStyle.Color = priceLabelTextStyle;
					}

					if (dict.TryGetValue(UniqueId + nameof(ShowPriceScaleMarker), out item)
						&& item.Value is bool showPriceScaleMarker)
					{
						ShowPriceScaleMarker = showPriceScaleMarker;
					}

					// Assigning through the properties, not the fields, rebuilds both marker
					// brushes.
					if (dict.TryGetValue(UniqueId + nameof(BuyPriceScaleMarkerColor), out item)
						&& item.Value is PairColor buyPriceScaleMarkerColorPairColor)
					{
						BuyPriceScaleMarkerColor = buyPriceScaleMarkerColorPairColor.Color1;
						SellPriceScaleMarkerColor = buyPriceScaleMarkerColorPairColor.Color2;
					}

					if (dict.TryGetValue(UniqueId + nameof(PriceScaleMarkerFont), out item)
						&& item.Value is System.Drawing.Font priceScaleMarkerFont)
					{
						PriceScaleMarkerFont = priceScaleMarkerFont;
					}

					if (dict.TryGetValue(UniqueId + nameof(BuyPriceScaleMarkerFontColor), out item)
						&& item.Value is PairColor buyPriceScaleMarkerFontColor)
					{
						BuyPriceScaleMarkerFontColor = buyPriceScaleMarkerFontColor.Color1;
						SellPriceScaleMarkerFontColor = buyPriceScaleMarkerFontColor.Color2;
					}

					if (dict.TryGetValue(UniqueId + nameof(ShowPriceLine), out item)
						&& item.Value is bool showPriceLine)
					{
						ShowPriceLine = showPriceLine;
					}

					// Width is applied before style, and each setter can rebuild both pens. For
					// example, width 1 to 2 with an unchanged style rebuilds the pens once, in the
					// width setter, and the style setter returns early.
					if (dict.TryGetValue(UniqueId + nameof(PriceLineStyle), out item)
						&& item.Value is TradingPlatform.BusinessLayer.LineOptions tpHighwayLineOptions)
					{
						PriceLineWidth = tpHighwayLineOptions.Width;
						PriceLineStyle = tpHighwayLineOptions.LineStyle;
					}

					// The pattern variable takes the property's name, which is why the property is
					// reached through this. Without this, the name would bind to the local
					// PairColor.
					if (dict.TryGetValue(UniqueId + nameof(this.BuyPriceLineColor), out item)
						&& item.Value is PairColor BuyPriceLineColor)
					{
						this.BuyPriceLineColor = BuyPriceLineColor.Color1;
						SellPriceLineColor = BuyPriceLineColor.Color2;
					}

					if (dict.TryGetValue(UniqueId + nameof(SlTPVisibility), out item)
						&& item.Value is SelectItem slTPVisibility)
					{
						// The selected item's Value is cast straight to the enum. The same applies
						// to PriceLineType below.
						SlTPVisibility = (TradingToolBaseStyleElementVisibility)slTPVisibility.Value;
					}

					if (dict.TryGetValue(UniqueId + nameof(PriceLineType), out item)
						&& item.Value is SelectItem priceLineType)
					{
						PriceLineType = (TradingToolBaseStylePriceLineType)priceLineType.Value;
					}

					if (dict.TryGetValue(UniqueId + nameof(OffsetPercentage), out item)
						&& item.Value is int percentage)
					{
						OffsetPercentage = percentage;
					}
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex, string.Empty);
				}
			}
		}

		/// <summary>
		/// This reapplies every theme-driven color, so colors loaded earlier through Settings are
		/// overwritten by the new theme's values.
		/// </summary>
		public virtual void OnThemeChanged()
		{
			ApplyThemeColors();
		}

		/// <summary>
		/// Plate text on both sides uses the theme's secondary background color. The plate
		/// background uses that same color at alpha 165, giving a partly transparent plate.
		/// </summary>
		private void ApplyThemeColors()
		{
			PlateBackgroundStyle.Color = System.Drawing.Color.FromArgb(165, Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
			BuyPlateTextStyle.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			BuyPlateTextHoverStyle.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			// Marker colors go through their properties, so their brushes are rebuilt on every
			// theme change.
			BuyPriceScaleMarkerColor = Application.Instance.Themes.SelectedTheme.BuyColor;
			SellPriceScaleMarkerColor = Application.Instance.Themes.SelectedTheme.SellColor;
			SellPlateTextStyle.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			SellPlateTextHoverStyle.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
			BuyPriceScaleMarkerFontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			SellPriceScaleMarkerFontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			// The price line colors rebuild their pens only when the theme color differs from the
			// current one, apart from the very first call.
			BuyPriceLineColor = Application.Instance.Themes.SelectedTheme.BuyColor;
			BuyPlateStyle.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
			BuyPlateHoverStyle.Color = Application.Instance.Themes.SelectedTheme.BuyHoverColor;
			SellPriceLineColor = Application.Instance.Themes.SelectedTheme.SellColor;
			SellPlateStyle.Color = Application.Instance.Themes.SelectedTheme.SellColor;
			SellPlateHoverStyle.Color = Application.Instance.Themes.SelectedTheme.SellHoverColor;
			PriceLabelBackgroundStyle.Color = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
			PriceLabelTextStyle.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
		}

		/// <summary>
		/// Builds the pen from the current color, width and style fields. Any change to one of the
		/// three has to call this so the pen matches.
		/// </summary>
		private void UpdateBuyPriceLinePen()
		{
			this.BuyPriceLinePen = Utils.ProcessPen(buyPriceLineColor, priceLineWidth, priceLineStyle);
		}

		/// <summary>
		/// This is the sell-side counterpart, with the same three inputs and the same call sites.
		/// </summary>
		private void UpdateSellPriceLinePen()
		{
			this.SellPriceLinePen = Utils.ProcessPen(sellPriceLineColor, priceLineWidth, priceLineStyle);
		}
	}
}
