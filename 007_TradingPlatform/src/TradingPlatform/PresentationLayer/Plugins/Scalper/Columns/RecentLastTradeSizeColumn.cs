/*
 * Draws a scalper ladder column that shows, on each price row flagged as a last-trade row, either
 * the latest cumulative quantity cached for that price or the current last trade size. Each row is
 * coloured by the direction of the last price move. The Settings getter hides two inherited items
 * and adds a mode selector plus three pair-colour items. The setter reads those back into the six
 * ColorResource fields and VisualType before handing the list to the base. Changing VisualType
 * raises OnVisibleChanged, and OnThemeChanged resets all six colours from the selected theme.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Extensions;
using TradingPlatform.PresentationLayer.Renderers.LadderView;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Enums;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper.Columns
{
    /// <summary>
    ///     Recent Last Trade Size Column with Cumulative/Absolute mode switching.
    /// </summary>
    internal class RecentLastTradeSizeColumn : ScalperLastTradeSizeColumn, IClientColumn
    {
        #region Fields

        /// <summary>
        /// The three primary colours fill the row rectangle in DrawMainPart and travel as Color2 of
        /// each PairColor setting. The three secondary colours below draw the text and travel as
        /// Color1.
        /// </summary>
        protected readonly ColorResource BuyColor = new();
        protected readonly ColorResource SellColor = new();
        protected readonly ColorResource NeutralColor = new();
        protected readonly ColorResource SecondaryBuy = new();
        protected readonly ColorResource SecondarySell = new();
        protected readonly ColorResource SecondaryNeutral = new();
        /// <summary>
        /// Both rectangles are reused for every row: DrawMainPart sets X, Width and Height once per
        /// call and changes only Y per row.
        /// </summary>
        private Rectangle _backBgRect;
        private Rectangle _foreBgRect;
        private bool _showLts;

        private RecentLastTradeSizeType _visualType;

        /// <summary>
        /// Raised only when VisualType actually changes value, not on every assignment.
        /// </summary>
        internal Action OnVisibleChanged;

        #endregion Fields

        #region Constructor

        public RecentLastTradeSizeColumn(ScalperGeneralSettings settings, Level2ModelBase level2Model, IModifierKeys modifierKeys) 
            : base(settings, level2Model, modifierKeys)
        {
            // No outside caller can have attached OnVisibleChanged yet, so even if this changes
            // the value the null-conditional invoke does nothing.
            VisualType = RecentLastTradeSizeType.Cumulative;

            // The inherited highlighting, value-visualisation and total features are switched off.
            // The Settings getter also hides the matching do-not-draw and show-total items.
            AllowCustomizeForeColor = false;
            IsSupportedHighlightingLastTrade = false;
            IsSupportedHighlightingBestAsk = false;
            IsSupportedHighlightingBestBid = false;
            IsSupportedHighlightingSpread = false;
            IsSupportedValueVisualisationSettings = false;
            EnabledTotal = false;

            // ShowLTS gates DrawMainPart in Draw, and this class only ever sets it to true.
            ShowLTS = true;
        }

        #endregion Constructor

        #region Properties

        /// <summary>
        ///     Column identifier string.
        /// </summary>
        public override string ColumnId => Constants.ScalperRecentLastTradeSizeColumnId;

        protected bool ShowLTS
        {
            get => _showLts;
            set => _showLts = value;
        }

        /// <summary>
        ///     Display mode: Cumulative (quantity at level) or Absolute (last trade size).
        /// </summary>
        public RecentLastTradeSizeType VisualType
        {
            get => _visualType;
            internal set
            {
                // The equality guard means the Settings setter, which assigns the mode on every
                // apply, raises the event only when the mode really differs.
                if (_visualType != value)
                {
                    _visualType = value;
                    OnVisibleChanged?.Invoke();
                }
            }
        }

        /// <summary>
        ///     Indicates if this column should receive cache updates.
        /// </summary>
        public bool IsActiveCacheClient => Visible && VisualType == RecentLastTradeSizeType.Cumulative;

        #endregion Properties

        #region Public methods

        public override void Localize()
        {
            base.Localize();

            DefaultHeaderText = loc._(Strings.LastTrades_MainColumnsLocalization);
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var value = base.Settings;

                // The inherited items are hidden rather than removed, so their values still pass
                // through the list.
                var doNotDrawItem = value.GetItemByName(InternalSettingNames.RecentLastTradeSizeDoNotDraw);
                if (doNotDrawItem != null)
                {
                    doNotDrawItem.VisibilityMode = VisibilityMode.None;
                }

                var showTotalItem = value.GetItemByName(InternalSettingNames.RecentLastTradeSizeShowTotal);
                if (showTotalItem != null)
                {
                    showTotalItem.VisibilityMode = VisibilityMode.None;
                }

                // The selected value is (int)VisualType, and the setter casts the stored int
                // straight back to the enum. The 0 and 1 in this list must therefore equal the
                // enum values of Absolute and Cumulative.
                value.Add(new SettingItemSelectorLocalized(Strings.RecentLastTradeSizeMode,
                                                           new SelectItem(default, (int)VisualType),
                                                           new List<SelectItem>
                                                               {
                                                                   new(Strings.RecentLastTradeSizeModeAbsolute, 0),
                                                                   new(Strings.RecentLastTradeSizeModeCumulative, 1)
                                                               },
                                                           20)
                          {
                              Text = loc._(Strings.RecentLastTradeSizeMode), ValueChangingBehavior = SettingItemValueChangingBehavior.RecreateControlsAndUpdateData
                          });

                // A single untitled separator group is shared by the three colour pairs so they
                // appear together.
                var group = new SettingItemSeparatorGroup(string.Empty, 200);

                // The PairColor order is secondary first (labelled decrease) and primary second
                // (labelled increase). The setter unpacks Color1 and Color2 in the same order.
                value.Add(new SettingItemPairColor(InternalSettingNames.ScalperBuyBuy,
                                                   new PairColor(SecondaryBuy.Color, BuyColor.Color, loc._(Strings.DecreaseColor), loc._(Strings.IncreaseColor)), 30)
                          {
                              Text = Strings.ScalperBuy, SeparatorGroup = group
                          });

                value.Add(new SettingItemPairColor(InternalSettingNames.ScalperSellSell,
                                                   new PairColor(SecondarySell.Color, SellColor.Color, loc._(Strings.DecreaseColor), loc._(Strings.IncreaseColor)), 40)
                          {
                              Text = Strings.Sell, SeparatorGroup = group
                          });

                value.Add(new SettingItemPairColor(InternalSettingNames.ScalperNeutralNeutral,
                                                   new PairColor(SecondaryNeutral.Color, NeutralColor.Color, loc._(Strings.DecreaseColor), loc._(Strings.IncreaseColor)), 50)
                          {
                              Text = Strings.ScalperNeutral, SeparatorGroup = group
                          });

                return value;
            }

            set
            {
                // Each entry is optional; a missing one leaves the current colours or mode as they
                // are.
                var holder = new SettingsHolder(value);

                if (holder.TryGetValue(InternalSettingNames.ScalperBuyBuy, out var item))
                {
                    var pair = (PairColor)item.Value;
                    SecondaryBuy.Color = pair.Color1;
                    BuyColor.Color = pair.Color2;
                }

                if (holder.TryGetValue(InternalSettingNames.ScalperSellSell, out item))
                {
                    var pair = (PairColor)item.Value;
                    SecondarySell.Color = pair.Color1;
                    SellColor.Color = pair.Color2;
                }

                if (holder.TryGetValue(InternalSettingNames.ScalperNeutralNeutral, out item))
                {
                    var pair = (PairColor)item.Value;
                    SecondaryNeutral.Color = pair.Color1;
                    NeutralColor.Color = pair.Color2;
                }

                if (holder.TryGetValue(Strings.RecentLastTradeSizeMode, out var m))
                {
                    // This assignment can raise OnVisibleChanged before base.Settings has applied
                    // the rest of the list.
                    VisualType = (RecentLastTradeSizeType)((SelectItem)m.Value).Value;
                }

                base.Settings = value;
            }
        }

        public override void Draw(Graphics gr)
        {
            base.Draw(gr);

            // The base column is drawn first, and the last-trade text is overlaid only when the
            // column is visible.
            if (!Visible)
            {
                return;
            }

            if (ShowLTS)
            {
                DrawMainPart(gr, ContentFont, ContentStringFormat);
            }
        }

        protected void DrawMainPart(Graphics gr, Font font, StringFormat stringFormat)
        {
            // Foreground(0) returns SecondaryNeutral.Brush here, and the cast to SolidBrush relies
            // on that brush being solid. The result is the text colour for rows whose price
            // direction is unchanged.
            var background = new ColorResource(((SolidBrush)Foreground(0)).Color);
            var foreground = NeutralColor;
            Brush fg = null;

            var fnt = font ?? Skin.MainTextFont;

            // Each row is Tick_HeightPixel tall, and the text rectangle is inset 2 pixels on each
            // side. For example, X=100 and Width=60 give a fill from 100 to 160 and text in X=102,
            // Width=56.
            _backBgRect.Height = _foreBgRect.Height = ScalperSettings.Tick_HeightPixel;
            _backBgRect.X = Rectangle.X;
            _backBgRect.Width = Rectangle.Width;

            _foreBgRect.X = _backBgRect.X + 2;
            _foreBgRect.Width = _backBgRect.Width - 4;

            for (var i = 0; i < ScalperSettings.Items.Count; ++i)
            {
                var item = ScalperSettings.Items[i];

                // Only rows carrying the Last flag are drawn; the other rows are left as the base
                // drew them.
                if (!item.AdditionalType.HasFlag(ScalperDataItemAdditionalType.Last))
                {
                    continue;
                }

                double sz;

                if (VisualType == RecentLastTradeSizeType.Cumulative)
                {
                    // In Cumulative mode a flagged row whose price has no cache entry is skipped
                    // entirely.
                    if (!LastTradeData.RecentCumulativeLevelsCache.TryGetValue(item.Price, out var ql))
                    {
                        continue;
                    }

                    sz = ql.Last.Cumulative;
                }
                else
                {
                    // In Absolute mode every flagged row shows the same CurrentSize.
                    sz = LastTradeData.CurrentSize;
                }

                // Row i maps to ScalperSettings.Items[i]. For example, Y=20, height 16 and i=3 put
                // the row top at 68.
                var dy2 = Rectangle.Y + i * ScalperSettings.Tick_HeightPixel;
                _backBgRect.Y = dy2;
                _foreBgRect.Y = dy2;

                // Down uses sell colours and Up uses buy colours. NoChanged fills with
                // NeutralColor and leaves the text in the initial secondary-neutral colour.
                if (LastTradeData.CurrentPriceDirection != TradePriceDirection.NoChanged)
                {
                    if (LastTradeData.CurrentPriceDirection == TradePriceDirection.Down)
                    {
                        background = SecondarySell;
                        foreground = SellColor;
                    }
                    else if (LastTradeData.CurrentPriceDirection == TradePriceDirection.Up)
                    {
                        background = SecondaryBuy;
                        foreground = BuyColor;
                    }

                    if (foreground != null)
                    {
                        fg = foreground.Brush;
                    }
                }
                else
                {
                    fg = NeutralColor.Brush;
                }

                if (fg != null)
                {
                    gr.FillRectangle(fg, _backBgRect);
                }

                var text = Skin.FormattedValueProvider.FormatQuantity(sz, ScalperSettings.Symbol, Application.Instance.NeedDisplayQuantityInLots(ScalperSettings.Symbol.SymbolType));
                // The text uses the secondary colour over a fill in the primary colour.
                gr.DrawString(text, fnt, background.Brush, _foreBgRect, stringFormat);

                // TotalWidth only grows here: it becomes the larger of its current value and the
                // text width plus 6. A 40-pixel text gives at least 46.
                var sf = (int)gr.MeasureString(text, fnt).Width;
                TotalWidth = Math.Max(TotalWidth, sf + 6);
            }
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            // Applying a theme overwrites any colours loaded from settings, and all three
            // secondary colours share the theme's SecondaryBackColor.
            SellColor.Color = Application.Instance.Themes.SelectedTheme.SellColor;
            BuyColor.Color = Application.Instance.Themes.SelectedTheme.BuyColor;

            SecondarySell.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            SecondaryBuy.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            SecondaryNeutral.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            NeutralColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryTextColor;
        }

        #endregion Public methods

        #region Private methods

        /// <summary>
        /// The same SecondaryNeutral brush is returned for every side, which is what DrawMainPart
        /// reads as its default text colour.
        /// </summary>
        protected override Brush Foreground(int side = 0)
        {
            return SecondaryNeutral.Brush;
        }

        #endregion Private methods
    }
}
