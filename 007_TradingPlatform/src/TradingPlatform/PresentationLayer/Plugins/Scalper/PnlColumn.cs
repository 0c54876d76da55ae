/*
 * Shows, beside each price row of a scalper ladder, the profit or loss the current position would
 * have at that row's price, colored by whether the row lies between the open price and the current
 * market price. Values appear only when the account or the symbol uses one-position netting and a
 * position matching the current account, connection and ladder symbol is found. The CurrentAccount
 * and CurrentSymbol setters, the symbol's Updated event and the core PositionAdded and
 * PositionRemoved events all lead to FindCurrentPosition or the CurrentPosition setter, which
 * refreshes openPrice and tickCost for TryGetCellValue and CalculatePnl to read while drawing.
 * Display mode, unit suffixes and six colors come from the theme and from Settings.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper
{
    internal class PnlColumn : ScalperPriceColumn, ICurrentAccount, ICurrentSymbol
    {
        private const NettingType OnePositionNetting = NettingType.OnePosition;
        /// <summary>
        /// Quoting type built from its raw number; TryGetCellValue gives no cell for positions on
        /// symbols quoted this way.
        /// </summary>
        private const SymbolQuotingType UnsupportedQuotingType = (SymbolQuotingType)2;

        private bool accountOnePosition;
        private bool symbolOnePosition;
        /// <summary>
        /// Cost of one tick at openPrice, read only by the TickCost branch of CalculatePnl and
        /// recomputed whenever a non-null position is set.
        /// </summary>
        private double tickCost;
        private PnlDisplayMode displayMode;
        private Account currentAccount;
        private Symbol currentSymbol;
        private Position currentPosition;
        /// <summary>
        /// Set to NaN when there is no position; Draw and TryGetCellValue return before reading it
        /// in that case.
        /// </summary>
        private double openPrice;
        private bool showUnits;

        public override string ColumnId => LocalStrings.PnlColumnId();

        /// <summary>
        /// Either the account's or the symbol's netting is enough to enable values.
        /// </summary>
        internal bool IsOnePositionMode => accountOnePosition || symbolOnePosition;

        /// <summary>
        /// In styles color rows between the open and current price with a font and a back color;
        /// Out styles give only a font color to rows beyond that range, for profit and for loss.
        /// </summary>
        private ColorResource InProfitFontStyle { get; set; }
        private ColorResource InProfitBackStyle { get; set; }
        private ColorResource OutProfitFontStyle { get; set; }
        private ColorResource InLossFontStyle { get; set; }
        private ColorResource InLossBackStyle { get; set; }
        private ColorResource OutLossFontStyle { get; set; }

        public Account CurrentAccount
        {
            get => currentAccount;
            set
            {
                currentAccount = value;
                // With a null account FindCurrentPosition returns at once, leaving CurrentPosition
                // as it was.
                accountOnePosition = value != null && value.NettingType == OnePositionNetting;
                FindCurrentPosition();
            }
        }

        public Symbol CurrentSymbol
        {
            get => currentSymbol;
            set
            {
                // The old symbol is unsubscribed first so its updates no longer change the netting
                // flag here.
                if (currentSymbol != null)
                    currentSymbol.Updated -= OnSymbolUpdated;

                currentSymbol = value;

                if (currentSymbol != null)
                {
                    // Netting is computed and a position searched before subscribing, so the
                    // column is current without waiting for an update.
                    UpdateSymbolNetting();
                    currentSymbol.Updated += OnSymbolUpdated;
                }
                else
                {
                    symbolOnePosition = false;
                    // Clearing the position also sets openPrice to NaN through UpdateOpenPrice.
                    CurrentPosition = null;
                }
            }
        }

        internal Position CurrentPosition
        {
            get => currentPosition;
            set
            {
                currentPosition = value;
                // Every assignment, null included, refreshes openPrice, and for a non-null
                // position also tickCost.
                UpdateOpenPrice();
            }
        }

        public PnlColumn(ScalperGeneralSettings generalSettings, Level2ModelBase level2Model, IModifierKeys modifierKeys)
            : base(generalSettings, level2Model, modifierKeys)
        {
            InProfitFontStyle = new ColorResource();
            InProfitBackStyle = new ColorResource();
            OutProfitFontStyle = new ColorResource();
            InLossFontStyle = new ColorResource();
            InLossBackStyle = new ColorResource();
            OutLossFontStyle = new ColorResource();

            AllowCustomizeForeColor = false;
            EnabledTotal = false;
            IsSupportedValueVisualisationSettings = false;

            showUnits = true;
            displayMode = PnlDisplayMode.Amount;

            // Core-wide subscriptions, removed in Dispose.
            Core.Instance.PositionAdded += OnPositionAdded;
            Core.Instance.PositionRemoved += OnPositionRemoved;
        }

        public override void Draw(Graphics gr)
        {
            if (!Visible)
                return;

            base.Draw(gr);

            // When values are not shown, only the base drawing is done.
            if (!IsOnePositionMode)
                return;

            if (CurrentPosition == null)
                return;

            Font font = ContentFont ?? fonts.MainTextFont;
            // Y is set per row in the loop; rows are Tick_HeightPixel tall, stacked from the
            // column top in item order.
            var cellRectangle = new Rectangle
            {
                X = Rectangle.X,
                Width = Rectangle.Width,
                Height = model.Tick_HeightPixel
            };

            // A long position is valued at the bid and a short one at the ask.
            double currentPrice = CurrentPosition.Side == Side.Buy ? settings.CurrentBid : settings.CurrentAsk;
            double tickSize = settings.UseCustomTickSize ? settings.CustomTickSize : model.Symbol.TickSize;
            // Precision for amount text comes from quantity times tick size, e.g. 3 × 0.25 = 0.75
            // is passed to GetValuePrecision; the same precision is used for the per-lot amount.
            int precision = CoreMath.GetValuePrecision((decimal)(CurrentPosition.Quantity * tickSize));

            for (int i = 0; i < model.Items.Count; i++)
            {
                ScalperDataItemBase item = model.Items[i];
                cellRectangle.Y = Rectangle.Y + i * model.Tick_HeightPixel;

                // Rows get no text when there is no position or the quoting type is unsupported.
                if (!TryGetCellValue(item.Price, tickSize, precision, out double pnl, out string text))
                    continue;

                Brush fontBrush = ((ScalperColumnBase)this).GetFontBrush(i);
                Brush backBrush = null;
                // True when the row price lies between openPrice and currentPrice in either order,
                // ends included: with open 100 and bid 103 on a buy, rows 100 to 103 are in range
                // and 104 is not.
                bool isInRange = item.Price <= currentPrice && item.Price >= openPrice || item.Price >= currentPrice && item.Price <= openPrice;

                // A zero value keeps the column's normal font and no background.
                if (pnl > 0d)
                {
                    if (isInRange)
                    {
                        fontBrush = InProfitFontStyle.Brush;
                        backBrush = InProfitBackStyle.Brush;
                    }
                    else
                    {
                        fontBrush = OutProfitFontStyle.Brush;
                    }
                }
                else if (pnl < 0d)
                {
                    if (isInRange)
                    {
                        fontBrush = InLossFontStyle.Brush;
                        backBrush = InLossBackStyle.Brush;
                    }
                    else
                    {
                        fontBrush = OutLossFontStyle.Brush;
                    }
                }

                // A row cell style that sets a brush overrides the profit and loss colors.
                CellStyle style = GetCellStyle(item);
                if (style.FontBrush != null)
                    fontBrush = style.FontBrush;
                if (style.CellBrush != null)
                    backBrush = style.CellBrush;

                if (backBrush != null)
                    gr.FillRectangle(backBrush, cellRectangle);

                gr.DrawString(text, font, fontBrush, cellRectangle, stringFormat);

                if (style.Type == CellStyleType.Bracket && style.BracketPen != null)
                    DrawBracket(gr, cellRectangle, style.BracketPen);
            }
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // The select values 0 to 3 match the PnlDisplayMode numbers, so the setter can
                // read the choice back as that enum; GetItemByValue preselects the current mode.
                IList<SettingItem> settingItems = base.Settings;
                var separatorGroup = new SettingItemSeparatorGroup(string.Empty, 200);

                var displayModes = new List<SelectItem>
                {
                    new SelectItem(loc._(LocalStrings.TicksModeText(), null, LocalStrings.LocalizationGroup()), 0),
                    new SelectItem(loc._(LocalStrings.PercentModeText(), null, LocalStrings.LocalizationGroup()), 1),
                    new SelectItem(loc._(LocalStrings.AmountModeText(), null, LocalStrings.LocalizationGroup()), 2),
                    new SelectItem(loc._(LocalStrings.AmountPerLotModeText(), null, LocalStrings.LocalizationGroup()), 3)
                };

                settingItems.Add(new SettingItemSelectorLocalized(LocalStrings.DisplayModeSetting(), displayModes.GetItemByValue((int)displayMode), displayModes, 25)
                {
                    Text = loc._(LocalStrings.DisplayModeText(), null, LocalStrings.LocalizationGroup()),
                    SeparatorGroup = separatorGroup
                });

                settingItems.Add(new SettingItemBoolean(LocalStrings.ShowUnitsSetting(), showUnits, 26)
                {
                    Text = loc._(LocalStrings.ShowUnitsText(), null, LocalStrings.LocalizationGroup()),
                    SeparatorGroup = separatorGroup
                });

                // In-profit and in-loss settings carry a font and back color pair, while
                // out-of-profit and out-of-loss carry only a font color, matching the brushes Draw
                // uses.
                settingItems.Add(new SettingItemPairColor(LocalStrings.InProfitSetting(), new PairColor(InProfitFontStyle.Color, InProfitBackStyle.Color, loc._(LocalStrings.FontColorText(), null, LocalStrings.LocalizationGroup()), loc._(LocalStrings.BackColorText(), null, LocalStrings.LocalizationGroup())), 30)
                {
                    Text = loc._(LocalStrings.InProfitText(), null, LocalStrings.LocalizationGroup()),
                    SeparatorGroup = separatorGroup
                });

                settingItems.Add(new SettingItemColor(LocalStrings.OutProfitSetting(), OutProfitFontStyle.Color, 35)
                {
                    Text = loc._(LocalStrings.OutProfitText(), null, LocalStrings.LocalizationGroup()),
                    ColorText = loc._(LocalStrings.FontColorText(), null, LocalStrings.LocalizationGroup()),
                    SeparatorGroup = separatorGroup
                });

                settingItems.Add(new SettingItemPairColor(LocalStrings.InLossSetting(), new PairColor(InLossFontStyle.Color, InLossBackStyle.Color, loc._(LocalStrings.FontColorText(), null, LocalStrings.LocalizationGroup()), loc._(LocalStrings.BackColorText(), null, LocalStrings.LocalizationGroup())), 40)
                {
                    Text = loc._(LocalStrings.InLossText(), null, LocalStrings.LocalizationGroup()),
                    SeparatorGroup = separatorGroup
                });

                settingItems.Add(new SettingItemColor(LocalStrings.OutLossSetting(), OutLossFontStyle.Color, 45)
                {
                    Text = loc._(LocalStrings.OutLossText(), null, LocalStrings.LocalizationGroup()),
                    ColorText = loc._(LocalStrings.FontColorText(), null, LocalStrings.LocalizationGroup()),
                    SeparatorGroup = separatorGroup
                });

                return settingItems;
            }
            set
            {
                // Each entry is applied only when present and, for colors, of the expected value
                // type, so a partial list leaves the other values unchanged.
                base.Settings = value;
                Dictionary<string, SettingItem> holder = new SettingsHolder(value);

                if (holder.TryGetValue(LocalStrings.InProfitSetting(), out SettingItem item) && item.Value is PairColor inProfit)
                {
                    InProfitFontStyle.Color = inProfit.Color1;
                    InProfitBackStyle.Color = inProfit.Color2;
                }

                if (holder.TryGetValue(LocalStrings.OutProfitSetting(), out item) && item.Value is Color outProfit)
                    OutProfitFontStyle.Color = outProfit;

                if (holder.TryGetValue(LocalStrings.InLossSetting(), out item) && item.Value is PairColor inLoss)
                {
                    InLossFontStyle.Color = inLoss.Color1;
                    InLossBackStyle.Color = inLoss.Color2;
                }

                if (holder.TryGetValue(LocalStrings.OutLossSetting(), out item) && item.Value is Color outLoss)
                    OutLossFontStyle.Color = outLoss;

                // Read as PnlDisplayMode, whose numbers match the select values in the getter.
                if (holder.TryGetValue(LocalStrings.DisplayModeSetting(), out item))
                    displayMode = item.GetValue<PnlDisplayMode>();

                if (holder.TryGetValue(LocalStrings.ShowUnitsSetting(), out item))
                    showUnits = item.GetValue<bool>();
            }
        }

        public override void OnThemeChanged()
        {
            base.OnThemeChanged();

            var theme = Application.Instance.Themes.SelectedTheme;
            // Theme defaults: in-range rows get the buy or sell color at alpha 127 of 255 as
            // background with secondary back color text, and out-of-range rows use the plain buy
            // or sell color as text; these replace colors last set through Settings.
            InProfitFontStyle.Color = theme.SecondaryBackColor;
            InProfitBackStyle.Color = Color.FromArgb(127, theme.BuyColor);
            OutProfitFontStyle.Color = theme.BuyColor;
            InLossFontStyle.Color = theme.SecondaryBackColor;
            InLossBackStyle.Color = Color.FromArgb(127, theme.SellColor);
            OutLossFontStyle.Color = theme.SellColor;
        }

        public override void Localize()
        {
            base.Localize();
            DefaultHeaderText = loc._(LocalStrings.HeaderText(), null, LocalStrings.LocalizationGroup());
        }

        public override void Dispose()
        {
            // Setting both to null unsubscribes from the symbol's Updated event and clears the
            // position before the core events are removed.
            CurrentSymbol = null;
            CurrentAccount = null;

            Core.Instance.PositionAdded -= OnPositionAdded;
            Core.Instance.PositionRemoved -= OnPositionRemoved;

            base.Dispose();
        }

        private void OnPositionAdded(Position position)
        {
            if (!IsOnePositionMode)
                return;

            // A newly added matching position replaces the one shown.
            if (IsMatchingPosition(position))
                CurrentPosition = position;
        }

        private void OnPositionRemoved(Position position)
        {
            // Only removal of the shown position starts a new search, which may find another match
            // or leave the position unchanged if the account or symbol is null or netting is off.
            if (CurrentPosition == position)
                FindCurrentPosition();
        }

        private void OnSymbolUpdated(Symbol symbol)
        {
            UpdateSymbolNetting();
        }

        private void FindCurrentPosition()
        {
            if (CurrentSymbol == null || CurrentAccount == null)
                return;

            if (!IsOnePositionMode)
                return;

            // First matching position in the core list, or null when none matches.
            CurrentPosition = Core.Instance.Positions.FirstOrDefault(p => IsMatchingPosition(p));

            if (CurrentPosition != null)
                tickCost = CurrentSymbol.GetTickCost(openPrice);
        }

        private bool IsMatchingPosition(Position position)
        {
            if (CurrentSymbol == null || CurrentAccount == null)
                return false;

            // A match needs the same connection id, the same account id, and a symbol IsSameAs the
            // ladder's model.Symbol rather than CurrentSymbol.
            return position.ConnectionId == CurrentAccount.ConnectionId
                && position.Account.Id == CurrentAccount.Id
                && model.Symbol.IsSameAs(position.Symbol);
        }

        private void UpdateOpenPrice()
        {
            if (CurrentPosition != null)
            {
                openPrice = CurrentPosition.OpenPrice;
                tickCost = CurrentSymbol.GetTickCost(openPrice);
                return;
            }

            openPrice = double.NaN;
        }

        private bool TryGetCellValue(double price, double tickSize, int precision, out double value, out string text)
        {
            value = 0d;
            text = null;

            if (CurrentPosition == null)
                return false;

            if (CurrentPosition.Symbol.QuotingType == UnsupportedQuotingType)
                return false;

            switch (displayMode)
            {
                case PnlDisplayMode.Amount:
                    value = CalculatePnl(price, CurrentPosition.Quantity, tickSize);
                    // Amount covers the whole position quantity; AmountPerLot below uses quantity
                    // 1.
                    text = value.Format(precision, false);
                    if (showUnits)
                        text = text + LocalStrings.UnitSeparator() + CurrentSymbol.QuotingCurrency.Name;
                    break;

                case PnlDisplayMode.AmountPerLot:
                    value = CalculatePnl(price, 1d, tickSize);
                    text = value.Format(precision, false);
                    if (showUnits)
                        text = text + LocalStrings.UnitSeparator() + CurrentSymbol.QuotingCurrency.Name;
                    break;

                case PnlDisplayMode.Ticks:
                    // The argument order swaps with the side, mirroring the direction sign used
                    // for amounts.
                    if (CurrentPosition.Side == Side.Buy)
                        value = CurrentSymbol.CalculateTicks(openPrice, price);
                    else
                        value = CurrentSymbol.CalculateTicks(price, openPrice);
                    text = value.Format(0, false);
                    if (showUnits)
                        text = text + LocalStrings.TicksSuffix();
                    break;

                case PnlDisplayMode.Percent:
                    // The price move from the open price, favorable moves positive for either
                    // side, as a percent of the open price. A zero open price gives infinity.
                    value = (CurrentPosition.Side == Side.Buy ? 1 : -1) * (price - openPrice) * 100d / openPrice;
                    // Percent text always has two decimal places and ticks text none.
                    text = value.Format(2, false);
                    if (showUnits)
                        text = text + LocalStrings.PercentSuffix();
                    break;
            }

            return true;
        }

        private double CalculatePnl(double price, double quantity, double tickSize)
        {
            double pnl = 0d;
            // Sign that makes a price rise a gain for a buy and a loss for a sell.
            int direction = CurrentPosition.Side == Side.Buy ? 1 : -1;

            switch (CurrentPosition.Symbol.QuotingType)
            {
                case SymbolQuotingType.LotSize:
                    // Example: buy 2 lots, lot size 100, open 1.2000, row 1.2050 gives 1 × 0.0050
                    // × 2 × 100 = 1.0, then rounded to the tick size passed in.
                    pnl = direction * (price - openPrice) * quantity * CurrentPosition.Symbol.LotSize;
                    pnl = CurrentPosition.Symbol.RoundPriceToTickSize(pnl, tickSize);
                    break;

                case SymbolQuotingType.TickCost:
                    // Decimal arithmetic; ticks moved times tick cost times quantity, dividing by
                    // the symbol's own tick size: a sell with tick size 0.25, tickCost 12.5 and
                    // quantity 2 moving from 100 to 99.5 gives -1 × (-0.5 × 25 / 0.25) = 50.
                    decimal priceDelta = (decimal)price - (decimal)openPrice;
                    pnl = direction * (double)(priceDelta * (decimal)(quantity * tickCost) / (decimal)model.Symbol.TickSize);
                    break;
            }

            return pnl;
        }

        private void UpdateSymbolNetting()
        {
            // Run on every symbol update, so a netting change starts or stops the position search.
            symbolOnePosition = currentSymbol.NettingType == OnePositionNetting;
            FindCurrentPosition();
        }

        /// <summary>
        /// The numbers are the values used by the display mode selector in Settings.
        /// </summary>
        private enum PnlDisplayMode
        {
            Ticks = 0,
            Percent = 1,
            Amount = 2,
            AmountPerLot = 3
        }
    }
}
