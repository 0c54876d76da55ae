/*
 * Draws one tile of a position summary: a single metric chosen by Type, such as P&L, quantity,
 * average open price, break-even or liquidation price, read from a PositionInfoDataObject. Draw
 * asks GetValue for the raw number and getLabel for its formatted text, and asks getValueLabel for
 * the caption. It then lets ColorizeBackground pick the brushes from the sign of the value or from
 * the position's side, and paints everything inside DrawingRect. The brushes come from
 * ThemeChanged and the caption strings from Localize; the constructor runs both, and they must be
 * run again when the theme or language changes. Visibility is saved and restored through Settings.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Native;
using TradingPlatform.PresentationLayer.Plugins;
using static TradingPlatform.PresentationLayer.Plugins.Resources;
using TradingPlatform.PresentationLayer.Renderers.Chart;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Renderers.PositionIfoRenderer
{
    public partial class PositionInfoItem : ICustomizable, ILocalizable
    {
        /// <summary>
        /// Selects the metric for every switch in this class. Types that GetValue does not list
        /// yield 0, and types that getValueLabel does not list show null_value as the caption.
        /// </summary>
        public PositionInfoTypeEnum Type;
        /// <summary>
        /// Set by the owner before Draw or ProcessMouseMove. It is the clip and fill area, the
        /// hit-test area and the width that quantity shortening is checked against.
        /// </summary>
        public Rectangle DrawingRect;
        public bool Visible;
        public bool ShowLabel;
        public bool ShowUnit;

        /// <summary>
        /// Only the liquidation-price tile can be disabled, and only when the calculator disallows
        /// liquidation prices. Every other type is always enabled.
        /// </summary>
        public bool Enabled => Type != PositionInfoTypeEnum.LiquidationPrice || calculator.AllowLiquidationPrice;

        /// <summary>
        /// Stored as given to the constructor, with a default of 0. Nothing in this class orders by
        /// it.
        /// </summary>
        public int SortIndex;

        /// <summary>
        /// Source of every number and asset shown. It is dereferenced without null checks in
        /// Enabled, GetValue, getLabel, getValueLabel and ColorizeBackground.
        /// </summary>
        private PositionInfoDataObject calculator;
        /// <summary>
        /// backgroundBrush and valueBrush hold the current selection. ColorizeBackground reassigns
        /// them from the themed brushes on every Draw, so they point at shared instances and are
        /// not separate brushes.
        /// </summary>
        private SolidBrush backgroundBrush;
        private SolidBrush valueBrush;
        private SolidBrush labelBrush;
        private Font font_main;
        private Font font_value;

        private StringFormat format;
        private StringFormat format_value;

        /// <summary>
        /// Themed brush set built by ThemeChanged. ColorizeBackground chooses among these by type
        /// and sign.
        /// </summary>
        private SolidBrush buy_background;
        private SolidBrush sell_background;
        private SolidBrush default_background;
        private SolidBrush buy_text;
        private SolidBrush sell_text;
        private SolidBrush default_text;
        private SolidBrush profit_text;
        private SolidBrush loss_text;
        private SolidBrush zero_text;
        private SolidBrush profit_background;
        private SolidBrush loss_background;
        private SolidBrush zero_background;
        private SolidBrush price_text;
        private SolidBrush price_background;
        private SolidBrush breakeven_profit_background;
        private SolidBrush breakeven_loss_background;
        private SolidBrush breakeven_loss_text;

        /// <summary>
        /// Caption texts filled by Localize and returned by getValueLabel. They stay null until
        /// Localize runs.
        /// </summary>
        private string net_pl;
        private string net_pl_percent;
        private string gross_pl;
        private string gross_pl_percent;
        private string average_open_price;
        private string quantity_at_average_open;
        private string net_quantity;
        private string breakeven_level;
        private string long_quantity;
        private string short_quantity;
        private string liquidation_price;
        private string no_data;

        public bool isHovered = false;

        public Font LabelFont
        {
            get { return font_main; }
            set { font_main = value; }
        }

        public Font ValueFont
        {
            get { return font_value; }
            set { font_value = value; }
        }

        public int Height
        {
            get
            {
                // Caption line plus value line plus 3 pixels of padding. For example, font heights
                // of 15 and 20 give 38 with ShowLabel and 23 without it.
                return (ShowLabel ? font_main.Height : 0) + font_value.Height + 3;
            }
        }

        /// <summary>
        /// Each color property reads Color.Empty and ignores writes while its brush is null. Writes
        /// change the current brush in place, but ThemeChanged replaces every brush with a new one,
        /// so a custom color is lost on the next theme change.
        /// </summary>
        public Color BuyBackgroundColor
        {
            get { return buy_background == null ? Color.Empty : buy_background.Color; }
            set { if (buy_background != null) { buy_background.Color = value; } }
        }

        public Color SellBackgroundColor
        {
            get { return sell_background == null ? Color.Empty : sell_background.Color; }
            set { if (sell_background != null) { sell_background.Color = value; } }
        }

        public Color BuyTextColor
        {
            get { return buy_text == null ? Color.Empty : buy_text.Color; }
            set { if (buy_text != null) { buy_text.Color = value; } }
        }

        public Color SellTextColor
        {
            get { return sell_text == null ? Color.Empty : sell_text.Color; }
            set { if (sell_text != null) { sell_text.Color = value; } }
        }


        public Color ProfitTextColor
        {
            get { return profit_text == null ? Color.Empty : profit_text.Color; }
            set { if (profit_text != null) { profit_text.Color = value; } }
        }

        public Color LossTextColor
        {
            get { return loss_text == null ? Color.Empty : loss_text.Color; }
            set { if (loss_text != null) { loss_text.Color = value; } }
        }

        public Color ProfitBackgroundColor
        {
            get { return profit_background == null ? Color.Empty : profit_background.Color; }
            set { if (profit_background != null) { profit_background.Color = value; } }
        }

        public Color LossBackgroundColor
        {
            get { return loss_background == null ? Color.Empty : loss_background.Color; }
            set { if (loss_background != null) { loss_background.Color = value; } }
        }

        /// <summary>
        /// Calculation and display setup for one tile. The tile starts hidden unless visible is
        /// passed, and label and unit are shown by default.
        /// </summary>
        public PositionInfoItem(PositionInfoTypeEnum type, PositionInfoDataObject calculator, int sortIndex = 0, bool visible = false)
        {
            Visible = visible;
            SortIndex = sortIndex;

            ShowLabel = true;
            ShowUnit = true;


            this.Type = type;
            this.calculator = calculator;
            // Temporary value color. ThemeChanged below and ColorizeBackground on each Draw
            // replace it.
            this.valueBrush = new SolidBrush(Color.White);

            // Caption and value formats are set up the same way: centered both ways, kept on one
            // line, and trimmed with an ellipsis when the text is wider than its rectangle.
            this.format = new StringFormat();
            this.format.Alignment = StringAlignment.Center;
            this.format.LineAlignment = StringAlignment.Center;
            this.format.Trimming = StringTrimming.EllipsisCharacter;
            this.format.FormatFlags = StringFormatFlags.NoWrap;

            this.format_value = new StringFormat();
            this.format_value.Alignment = StringAlignment.Center;
            this.format_value.LineAlignment = StringAlignment.Center;
            this.format_value.Trimming = StringTrimming.EllipsisCharacter;
            this.format_value.FormatFlags = StringFormatFlags.NoWrap;


            // The caption font follows the platform default font name at 9 pt. The value font is a
            // shared resource font that the ValueFont setter can replace.
            font_main = new Font(Core.Instance.DefaultFontName, 9, GraphicsUnit.Point);
            font_value = Resources.Fonts.UbuntuBold12;


            // Must run before any Draw, because every brush except valueBrush starts null.
            // Localize likewise fills the captions that getValueLabel returns.
            ThemeChanged(true);
            Localize();
        }

        /// <summary>
        /// Returns true only when the tile is visible, the cursor is inside DrawingRect, and the
        /// tile shows P&amp;L in ticks or in currency. Every other type reports no hover even under
        /// the cursor.
        /// </summary>
        public bool ProcessMouseMove(NativeMouseEventArgs e)
        {
            if (Visible && DrawingRect.Contains(e.Location))
            {
                if (Type == PositionInfoTypeEnum.PLByTicks || Type == PositionInfoTypeEnum.PLByCurrency)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// The variable label receives the formatted value text and value_string receives the
        /// caption. The caption is drawn at the top in font_main, and the value is drawn at the
        /// bottom in font_value.
        /// </summary>
        public void Draw(Graphics gr)
        {
            // Clipping keeps ellipsis-trimmed or oversized text from spilling into neighbouring
            // tiles. ResetClip at the end restores the graphics state for the caller.
            gr.SetClip(DrawingRect);

            // The raw number drives coloring and quantity shortening only. The text comes from
            // getLabel, which calls GetValue again.
            var value = GetValue(Type);

            // The formatted value, including the no_data and null_value placeholders, goes through
            // the same localization call that Localize uses for captions.
            string label = loc._(getLabel(), variables: Core.Instance.Languages.ENGLISH);
            string value_string = getValueLabel();



            // Must run before the fill, because the fill uses the brushes it chooses.
            ColorizeBackground(value);

            gr.FillRectangle(backgroundBrush, DrawingRect);

            if (ShowLabel)
            {
                var label_rect = DrawingRect;
                // The caption rectangle is measured from the caption text plus 2 pixels and starts
                // at the top of the tile. It is raised 1 pixel on the next step so it sits
                // slightly higher.
                label_rect.Height = (int)gr.MeasureString(value_string, font_main).Height + 2;

                label_rect.Y -= 1;
                gr.DrawString(value_string, font_main, labelBrush, label_rect, format);
            }

            var value_rect = DrawingRect;
            // The value rectangle is as tall as the measured value text plus 4 pixels and is
            // anchored to the bottom edge further down.
            value_rect.Height = (int)gr.MeasureString(label, font_value).Height + 4;

            // Long and short quantities skip FormatQuantity in getLabel, so this width check is
            // their only shortening. Net quantity was already checked there against DrawingRect
            // and is checked again here on the localized text.
            if (this.Type == PositionInfoTypeEnum.NetQTY || this.Type == PositionInfoTypeEnum.LongQTY || this.Type == PositionInfoTypeEnum.ShortQTY)
            {
                if (value != null)
                {
                    // Shortening is forced only when the measured text is at least as wide as the
                    // tile. A null value leaves the text as it is.
                    if (gr.MeasureString(label, font_value).Width >= value_rect.Width)
                    {
                        label = Core.Instance.ShortenNumberForDisplay(value.Value, label, forced: true);
                    }
                }
            }
            

            // Bottom-aligns the value. When the tile is shorter than the caption plus the value,
            // the two rectangles overlap.
            value_rect.Y = DrawingRect.Bottom - value_rect.Height;

            gr.DrawString(label, font_value, valueBrush, value_rect, format_value);

            gr.ResetClip();
        }

        /// <summary>
        /// Maps Type to one calculator figure. Integer quantities are converted to double so that
        /// every type can be compared by sign in ColorizeBackground.
        /// </summary>
        private double? GetValue(PositionInfoTypeEnum type)
        {
            switch (type)
            {
                // Prefers net P&L and falls back to gross P&L when net is null. getValueLabel
                // makes the same test, so the caption matches the figure shown.
                case PositionInfoTypeEnum.PLByCurrency:
                    
                        if (calculator.PLNetByCurrency.HasValue)
                        {
                            return calculator.PLNetByCurrency;
                        }
                       
                        return calculator.PLGrossByCurrency;
                    

                case PositionInfoTypeEnum.PLByCurrencyGross:
                    return calculator.PLGrossByCurrency;

                case PositionInfoTypeEnum.PLByCurrencyGrossPercent:
                    return calculator.PLGrossByCurrencyPercent;

                case PositionInfoTypeEnum.PLByCurrencyNet:
                    return calculator.PLNetByCurrency;

                case PositionInfoTypeEnum.PLByCurrencyNetPercent:
                    return calculator.PLNetByCurrencyPercent;

                case PositionInfoTypeEnum.PLByPoints:
                    return calculator.PLNetByPoints;

                case PositionInfoTypeEnum.PLByPointsQty:
                    return calculator.PLNetByPointsQty;


                case PositionInfoTypeEnum.PLByTicks:
                    return calculator.PLByTicks;

                case PositionInfoTypeEnum.PLByTicksQty:
                    return calculator.PLByTicksQty;

                case PositionInfoTypeEnum.AverageOpenPrice:
                    return calculator.AverageOpenPrice;

                case PositionInfoTypeEnum.BreakEven:
                    return calculator.BreakEven;

                // Both types show the net quantity. For QuantityAndAverageOpenPrice, getLabel adds
                // the average open price.
                case PositionInfoTypeEnum.NetQTY:
                case PositionInfoTypeEnum.QuantityAndAverageOpenPrice:
                    return calculator.NetQty;

                case PositionInfoTypeEnum.ShortQTY:
                    // The null check in getLabel, not this conversion, decides whether the raw
                    // calculator figure is printed.
                    return Convert.ToDouble(calculator.ShortQTY);

                case PositionInfoTypeEnum.LongQTY:
                    return Convert.ToDouble(calculator.LongQTY);

                case PositionInfoTypeEnum.LiquidationPrice:
                    return calculator.LiquidationPrice;
            }

            // Types without a case, such as LongShortQty, get 0 here rather than null. They
            // therefore never reach the no-data branch, color as zero or default, and fall through
            // to null_value in getLabel.
            return 0;
        }

        /// <summary>
        /// Builds the value text for the current Type. Missing data, and formatting branches that
        /// cannot proceed, return the no_data or null_value placeholders instead of throwing.
        /// </summary>
        public string getLabel()
        {
            var value = GetValue(Type);

            // A null figure means the calculator has nothing for this metric.
            if (value == null)
            {
                // Shows no_data while a net quantity exists, meaning a position is there but this
                // metric is missing. Otherwise it shows null_value.
                if (calculator.NetQty != null)
                {
                    return no_data;
                }

                return null_value;
            }
                
            double d = value.Value;

            switch (Type)
            {
                case PositionInfoTypeEnum.PLByCurrency:
                case PositionInfoTypeEnum.PLByCurrencyGross:
                case PositionInfoTypeEnum.PLByCurrencyNet:
                    Asset asset = null;

                    // Asset choice: the net type uses only AssetNet, the gross type uses only
                    // AssetGross, and PLByCurrency tries AssetNet first and then AssetGross.
                    if (Type == PositionInfoTypeEnum.PLByCurrencyNet || Type == PositionInfoTypeEnum.PLByCurrency)
                    {
                        if (this.calculator.AssetNet != null)
                        {
                            asset = this.calculator.AssetNet;
                        }
                    }

                    // Asset choice: the net type uses only AssetNet, the gross type uses only
                    // AssetGross, and PLByCurrency tries AssetNet first and then AssetGross.
                    if (asset == null && (Type == PositionInfoTypeEnum.PLByCurrencyGross || Type == PositionInfoTypeEnum.PLByCurrency))
                    {
                        if (this.calculator.AssetGross != null)
                        {
                            asset = this.calculator.AssetGross;
                        }
                    }

                    // With no asset, the number is printed with plain double.ToString, without
                    // currency or price formatting.
                    if (asset == null)
                    {
                        return d.ToString();
                    }

                    return asset.FormatPriceWithCurrency(d, ShowUnit);


                case PositionInfoTypeEnum.PLByTicks:
                    // When ShowUnit is off, the unit suffix is an empty string. The instrument's
                    // offset formatting still applies either way.
                    if (!ShowUnit)
                    {
                        return calculator.Instrument.FormatOffset(d, string.Empty);
                    }
                    return calculator.Instrument.FormatOffset(d, Core.Instance.Language.LABEL_TICKS_2);

                case PositionInfoTypeEnum.PLByTicksQty:
                    if (!ShowUnit)
                    {
                        return calculator.Instrument.FormatOffset(d, string.Empty);
                    }
                    // The quantity variant appends THE_QTY after the ticks unit, but only when
                    // ShowUnit is on.
                    return calculator.Instrument.FormatOffset(d, Core.Instance.Language.LABEL_TICKS_2) + Core.Instance.Language.THE_QTY;

                case PositionInfoTypeEnum.PLByPoints:
                    // Reads the calculator property again instead of d; both come from
                    // PLNetByPoints. If it is null, break leads to null_value.
                    if (calculator.PLNetByPoints != null)
                    {
                        if (!ShowUnit)
                        {
                            return this.calculator.Instrument.GetFormattedPoints(this.calculator.PLNetByPoints.Value, string.Empty);
                        }
                        return this.calculator.Instrument.GetFormattedPoints(this.calculator.PLNetByPoints.Value, Core.Instance.Language.LABEL_POINTS_POINT);
                    }
                    break;

                case PositionInfoTypeEnum.PLByPointsQty:
                    if (calculator.PLNetByPointsQty != null)
                    {
                        if (!ShowUnit)
                        {
                            return this.calculator.Instrument.GetFormattedPoints(this.calculator.PLNetByPointsQty.Value, string.Empty);
                        }
                        return this.calculator.Instrument.GetFormattedPoints(this.calculator.PLNetByPointsQty.Value, Core.Instance.Language.LABEL_POINTS2);
                    }
                    break;

                // d here is the net quantity. The text is quantity, then LABEL_BE_AT, then the
                // price, and null_value replaces the whole text when the average open price is
                // missing.
                case PositionInfoTypeEnum.QuantityAndAverageOpenPrice:
                    var average_open_value = GetValue(PositionInfoTypeEnum.AverageOpenPrice);

                    if (average_open_value == null)
                    {
                        return null_value;
                    }

                    string value_label = FormatPriceWithMaxPrecision(average_open_value.Value);

                    return FormatQuantity(d) + Core.Instance.Language.LABEL_BE_AT + value_label;

                case PositionInfoTypeEnum.AverageOpenPrice:
                case PositionInfoTypeEnum.BreakEven:
                    return FormatPriceWithMaxPrecision(d);

                case PositionInfoTypeEnum.NetQTY:
                    return FormatQuantity(d);

                // Long and short quantities print the calculator's own value with its default
                // ToString, without instrument quantity formatting or lot conversion. Draw
                // shortens them if they are too wide.
                case PositionInfoTypeEnum.LongQTY:
                    if (this.calculator.LongQTY == null)
                    {
                        return d.ToString();
                    }

                    return this.calculator.LongQTY.ToString();

                case PositionInfoTypeEnum.ShortQTY:

                    if (this.calculator.ShortQTY == null)
                    {
                        return d.ToString();
                    }

                    return this.calculator.ShortQTY.ToString();

                case PositionInfoTypeEnum.LiquidationPrice:
                    // The liquidation price needs a non-null instrument, yet it is printed with
                    // plain ToString, without the instrument's price precision.
                    if(calculator.Instrument != null)
                    {
                        if(calculator.LiquidationPrice != null)
                        {
                            return calculator.LiquidationPrice.Value.ToString();
                        }
                    }
                    break;
            }

            return null_value;
        }

        /// <summary>
        /// Returns the caption from the strings cached by Localize. It depends only on Type and on
        /// whether net currency P&amp;L exists.
        /// </summary>
        private string getValueLabel()
        {
            switch (Type)
            {
                case PositionInfoTypeEnum.PLByCurrency:
                case PositionInfoTypeEnum.PLByPoints:
                case PositionInfoTypeEnum.PLByPointsQty:
                    // For points-based P&L the net/gross caption still follows PLNetByCurrency,
                    // not the points figure that is displayed.
                    if (calculator.PLNetByCurrency != null)
                    {
                        return net_pl;
                    }
                    else
                    {
                        return gross_pl;
                    }

                case PositionInfoTypeEnum.PLByTicks:
                case PositionInfoTypeEnum.PLByTicksQty:
                case PositionInfoTypeEnum.PLByCurrencyGross:
                    return gross_pl;

                case PositionInfoTypeEnum.PLByCurrencyGrossPercent:
                    return gross_pl_percent;

                case PositionInfoTypeEnum.PLByCurrencyNet:
                    return net_pl;

                case PositionInfoTypeEnum.PLByCurrencyNetPercent:
                    return net_pl_percent;

                case PositionInfoTypeEnum.AverageOpenPrice:
                    return average_open_price;

                case PositionInfoTypeEnum.QuantityAndAverageOpenPrice:
                    return quantity_at_average_open;

                case PositionInfoTypeEnum.BreakEven:
                    return breakeven_level;

                case PositionInfoTypeEnum.NetQTY:
                // LongShortQty shares the net quantity caption, while its value text comes from
                // getLabel's fallthrough.
                case PositionInfoTypeEnum.LongShortQty:
                    return net_quantity;

                case PositionInfoTypeEnum.LongQTY:
                    return long_quantity;

                case PositionInfoTypeEnum.ShortQTY:
                    return short_quantity;

                case PositionInfoTypeEnum.LiquidationPrice:
                    return liquidation_price;

                // Any other type gets null_value as its caption.
                default:
                    return null_value;
            }
        }

        /// <summary>
        /// Picks backgroundBrush and valueBrush from the themed set. A null value on a sign-based
        /// type fails both the &gt; and &lt; comparisons of double?, so it takes the zero or
        /// default branch.
        /// </summary>
        private void ColorizeBackground(double? value)
        {
            switch (Type)
            {
                case PositionInfoTypeEnum.PLByCurrency:
                case PositionInfoTypeEnum.PLByTicks:
                case PositionInfoTypeEnum.PLByTicksQty:
                case PositionInfoTypeEnum.PLByPoints:
                case PositionInfoTypeEnum.PLByPointsQty:
                case PositionInfoTypeEnum.PLByCurrencyGross:
                case PositionInfoTypeEnum.PLByCurrencyGrossPercent:
                case PositionInfoTypeEnum.PLByCurrencyNet:
                case PositionInfoTypeEnum.PLByCurrencyNetPercent:
                    // With the theme defaults, profit, loss and zero share SecondaryBackColor, so
                    // only the text color differs. The background differs only when
                    // ProfitBackgroundColor or LossBackgroundColor was set after the last
                    // ThemeChanged.
                    if (value > 0)
                    {
                        backgroundBrush = profit_background;
                        valueBrush = profit_text;
                    }
                    else if (value < 0)
                    {
                        backgroundBrush = loss_background;
                        valueBrush = loss_text;
                    }
                    else
                    {
                        backgroundBrush = zero_background;
                        valueBrush = zero_text;
                    }
                    break;

                case PositionInfoTypeEnum.AverageOpenPrice:
                case PositionInfoTypeEnum.LiquidationPrice:
                    valueBrush = price_text;
                    backgroundBrush = price_background;
                    break;

                // A positive break-even uses the buy text color and a negative one uses its own
                // loss brushes. Zero, or no value, falls back to the default brushes.
                case PositionInfoTypeEnum.BreakEven:
                    if (value > 0)
                    {
                        backgroundBrush = breakeven_profit_background;
                        valueBrush = buy_text;
                    }
                    else if (value < 0)
                    {
                        backgroundBrush = breakeven_loss_background;
                        valueBrush = breakeven_loss_text;
                    }
                    else
                    {
                        backgroundBrush = default_background;
                        valueBrush = default_text;
                    }
                    break;
                case PositionInfoTypeEnum.LongQTY:
                    backgroundBrush = default_background;
                    valueBrush = buy_text;
                    break;
                case PositionInfoTypeEnum.ShortQTY:
                    backgroundBrush = default_background;
                    valueBrush = sell_text;
                    break;
                case PositionInfoTypeEnum.NetQTY:
                case PositionInfoTypeEnum.QuantityAndAverageOpenPrice:
                    if (value > 0)
                    {
                        backgroundBrush = buy_background;
                        valueBrush = buy_text;
                    }
                    else if (value < 0)
                    {
                        backgroundBrush = sell_background;
                        valueBrush = sell_text;
                    }
                    else
                    {
                        backgroundBrush = default_background;
                        valueBrush = default_text;
                    }
                    break;
                case PositionInfoTypeEnum.LongShortQty:
                    // When all positions are short, the tile gets the buy brushes, and when all
                    // are long, it gets the sell brushes. AllInShort is tested first, so it wins
                    // if both flags are set.
                    if (calculator.AllInShort)
                    {
                        backgroundBrush = buy_background;
                        valueBrush = buy_text;
                    }
                    else if (calculator.AllInLong)
                    {
                        backgroundBrush = sell_background;
                        valueBrush = sell_text;
                    }
                    else
                    {
                        backgroundBrush = default_background;
                        valueBrush = default_text;
                    }
                    break;

                default:
                    backgroundBrush = default_background;
                    valueBrush = default_text;
                    break;
            }
        }

        /// <summary>
        /// Without an instrument, the price is printed with plain double.ToString.
        /// </summary>
        private string FormatPriceWithMaxPrecision(double value)
        {
            if (calculator.Instrument == null)
            {
                return value.ToString();
            }

            return calculator.Instrument.FormatPriceWithMaxPrecision(value);
        }

        /// <summary>
        /// The width test uses DrawingRect as it is when getLabel runs, so DrawingRect must be set
        /// before Draw for the shortening to match the drawn size.
        /// </summary>
        private string FormatQuantity(double value)
        {
            string formatted;

            if (calculator.Instrument != null)
            {
                // The instrument formats the quantity, in lots when the application asks for lots
                // for this symbol type.
                formatted = calculator.Instrument.FormatQuantity(value, TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(calculator.Instrument.SymbolType), false);
            }
            else
            {
                formatted = value.ToString();
            }

            var size = TextRenderer.MeasureText(formatted, font_value);
            // Shortening is forced when the platform-wide flag says space is short or when the
            // formatted text is at least as wide as the tile. Otherwise ShortenNumberForDisplay
            // decides unforced.
            formatted = Core.Instance.ShortenNumberForDisplay(value, formatted, forced: (Core.Instance.NoEnoughSpaceToDisplayFullNumber || DrawingRect.Width <= size.Width));

            return formatted;
        }

        /// <summary>
        /// Rebuilds every themed brush from the selected theme each time it is called, replacing
        /// colors set through the color properties. The apply argument is not read here.
        /// </summary>
        public void ThemeChanged(bool apply)
        {
            price_text = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
            price_background = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            // Every background brush starts from SecondaryBackColor, so buy, sell, profit, loss,
            // break-even and zero tiles look alike until a color property overrides them.
            buy_background = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            buy_text = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.BuyColor);
            sell_background = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            sell_text = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SellColor);
            breakeven_profit_background = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            breakeven_loss_text = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SellColor);
            breakeven_loss_background = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            profit_background = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            profit_text = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.BuyColor);
            loss_background = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            loss_text = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SellColor);
            default_background = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            default_text = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
            zero_background = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            zero_text = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.PrimaryTextColor);
            // backgroundBrush only matters before the first ColorizeBackground call. labelBrush is
            // the one brush that ColorizeBackground never changes; it colors the caption.
            backgroundBrush = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            labelBrush = new SolidBrush(TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.SecondaryTextColor);
        }

        /// <summary>
        /// Caches the caption texts used by getValueLabel. Call it again after a language change,
        /// because Draw reads only these cached strings for captions.
        /// </summary>
        public void Localize()
        {
            net_pl = loc._(Core.Instance.Language.LABEL_NET_PL, variables: Core.Instance.Languages.ENGLISH);
            net_pl_percent = loc._(Core.Instance.Language.LABEL_NET_PL_PERCENT, variables: Core.Instance.Languages.ENGLISH);
            gross_pl = loc._(Core.Instance.Language.LABEL_GROSS_PL, variables: Core.Instance.Languages.ENGLISH);
            gross_pl_percent = loc._(Core.Instance.Language.LABLE_GROSS_PL_PERCENT, variables: Core.Instance.Languages.ENGLISH);
            average_open_price = loc._(Core.Instance.Language.LABEL_AVERAGE_OPEN_PRICE, variables: Core.Instance.Languages.ENGLISH);
            quantity_at_average_open = loc._(Core.Instance.Language.LABEL_QUANTITY_AT_AVERAGE_OPEN_PRICE, variables: Core.Instance.Languages.ENGLISH);
            breakeven_level = loc._(Core.Instance.Language.LABEL_BREAKEVEN_LEVEL, variables: Core.Instance.Languages.ENGLISH);
            net_quantity = loc._(Core.Instance.Language.LABEL_NET_QUANTITY, variables: Core.Instance.Languages.ENGLISH);
            long_quantity = loc._(Core.Instance.Language.LABEL_LONG_QUANTITY, variables: Core.Instance.Languages.ENGLISH);
            short_quantity = loc._(Core.Instance.Language.LABEL_SHORT_QUANTITY, variables: Core.Instance.Languages.ENGLISH);
            liquidation_price = loc._(Core.Instance.Language.LABEL_LIQUIDATION_PRICE_2, variables: Core.Instance.Languages.ENGLISH);
            no_data = loc._(Core.Instance.Language.LABEL_NO_DATA, variables: Core.Instance.Languages.ENGLISH);
        }

        

        /// <summary>
        /// Exposes one boolean setting for the tile's visibility, keyed by the type name plus the
        /// localized LABEL_VISIBLE text. The getter builds a new list on each read.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>() {
                    new SettingItemBoolean(this.Type.ToString() + Core.Instance.Language.LABEL_VISIBLE, Visible )
                    {
                        // Hidden from the account management view of the settings.
                        VisibilityMode = VisibilityMode.AccountManagementHidden
                    }
                };
            }

            // Restores visibility from the same composite key. If the key is absent, Visible stays
            // unchanged, so the key must be built the same way when saving and when loading.
            set
            {
                SettingsHolder holder = new SettingsHolder(value);

                if (holder.TryGetValue(Type.ToString() + Core.Instance.Language.LABEL_VISIBLE, out var item))
                {
                    // Unboxing throws InvalidCastException if the stored value is not a bool.
                    Visible = (bool)item.Value;
                }
            }
        }

    }
}
