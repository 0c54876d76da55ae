/*
 * Holds the colors, pens, brushes and flags used to draw order trading tools on a chart, and
 * exposes them as a list of settings that can be edited and read back. The constructor creates the
 * color resources and fills every color from the selected theme, and OnThemeChanged repeats that
 * fill. The Settings getter appends this class's items to the base list, each keyed by UniqueId
 * plus a suffix. The setter looks up the same keys and copies any values it finds back into the
 * properties. Changing a line color, line width or line style rebuilds the limit and stop pens,
 * and assigning a marker color rebuilds its brush.
 */
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using System.Drawing;

namespace 냣
{
    /// <summary>
    /// Style for order tools that keeps every color as a limit/stop pair. In the theme defaults,
    /// the limit side takes the buy colors and the stop side takes the sell colors.
    /// </summary>
    class OrderTradingToolStyle : TradingToolBaseStyle
    {
        /// <summary>
        /// Three plain flags with no side effects. IsMovedByLine is set to false in the
        /// constructor; the other two keep their default values until the Settings setter assigns
        /// them.
        /// </summary>
        private bool isMovedByLine; public bool IsMovedByLine { get { return isMovedByLine; } set { isMovedByLine = value; } } private bool isSeparateOcoColors; public bool IsSeparateOCOColors { get { return isSeparateOcoColors; } set { isSeparateOcoColors = value; } } private TradingPlatform.PresentationLayer.Renderers.Chart.TradingToolBaseStyleElementVisibility ocoVisibility; public TradingPlatform.PresentationLayer.Renderers.Chart.TradingToolBaseStyleElementVisibility OCOVisibility { get { return ocoVisibility; } set { ocoVisibility = value; } }

        /// <summary>
        /// Computed on every read rather than cached, using the same call pattern as the setting
        /// labels below.
        /// </summary>
        public override string LocalizedVisibleSettingText => TradingPlatform.BusinessLayer.loc._(g.qf.낤냄(), default, g.qf.낙냬());

        /// <summary>
        /// The eight plate color resources have private setters and are assigned only in the
        /// constructor, so the same instances live for the style's lifetime. Theme changes and the
        /// Settings setter change their Color in place rather than replacing them.
        /// </summary>
        private TradingPlatform.PresentationLayer.Renderers.ColorResource limitPlateStyle; internal TradingPlatform.PresentationLayer.Renderers.ColorResource LimitPlateStyle { get { return limitPlateStyle; } private set { limitPlateStyle = value; } }
        private TradingPlatform.PresentationLayer.Renderers.ColorResource stopPlateStyle; internal TradingPlatform.PresentationLayer.Renderers.ColorResource StopPlateStyle { get { return stopPlateStyle; } private set { stopPlateStyle = value; } }
        private TradingPlatform.PresentationLayer.Renderers.ColorResource limitPlateHoverStyle; internal TradingPlatform.PresentationLayer.Renderers.ColorResource LimitPlateHoverStyle { get { return limitPlateHoverStyle; } private set { limitPlateHoverStyle = value; } }
        private TradingPlatform.PresentationLayer.Renderers.ColorResource stopPlateHoverStyle; internal TradingPlatform.PresentationLayer.Renderers.ColorResource StopPlateHoverStyle { get { return stopPlateHoverStyle; } private set { stopPlateHoverStyle = value; } }
        private TradingPlatform.PresentationLayer.Renderers.ColorResource limitPlateTextStyle; internal TradingPlatform.PresentationLayer.Renderers.ColorResource LimitPlateTextStyle { get { return limitPlateTextStyle; } private set { limitPlateTextStyle = value; } }
        private TradingPlatform.PresentationLayer.Renderers.ColorResource stopPlateTextStyle; internal TradingPlatform.PresentationLayer.Renderers.ColorResource StopPlateTextStyle { get { return stopPlateTextStyle; } private set { stopPlateTextStyle = value; } }
        private TradingPlatform.PresentationLayer.Renderers.ColorResource limitPlateTextHoverStyle; internal TradingPlatform.PresentationLayer.Renderers.ColorResource LimitPlateTextHoverStyle { get { return limitPlateTextHoverStyle; } private set { limitPlateTextHoverStyle = value; } }
        private TradingPlatform.PresentationLayer.Renderers.ColorResource stopPlateTextHoverStyle; internal TradingPlatform.PresentationLayer.Renderers.ColorResource StopPlateTextHoverStyle { get { return stopPlateTextHoverStyle; } private set { stopPlateTextHoverStyle = value; } }

        /// <summary>
        /// Each assignment stores the color and replaces the brush with a new SolidBrush of that
        /// color, even when the color is unchanged, so the brush always matches the last color set.
        /// Until the first assignment in ApplyThemeColors, the brush is null.
        /// </summary>
        private System.Drawing.Color limitPriceScaleMarkerColor; internal System.Drawing.Color LimitPriceScaleMarkerColor { get { return limitPriceScaleMarkerColor; } set { limitPriceScaleMarkerColor = value; LimitPriceScaleMarkerBrush = new System.Drawing.SolidBrush(value); } }
        private System.Drawing.SolidBrush limitPriceScaleMarkerBrush; internal System.Drawing.SolidBrush LimitPriceScaleMarkerBrush { get { return limitPriceScaleMarkerBrush; } private set { limitPriceScaleMarkerBrush = value; } }

        /// <summary>
        /// Same pairing as the limit marker: assigning the color swaps in a new brush.
        /// </summary>
        private System.Drawing.Color stopPriceScaleMarkerColor; internal System.Drawing.Color StopPriceScaleMarkerColor { get { return stopPriceScaleMarkerColor; } set { stopPriceScaleMarkerColor = value; StopPriceScaleMarkerBrush = new System.Drawing.SolidBrush(value); } }
        private System.Drawing.SolidBrush stopPriceScaleMarkerBrush; internal System.Drawing.SolidBrush StopPriceScaleMarkerBrush { get { return stopPriceScaleMarkerBrush; } private set { stopPriceScaleMarkerBrush = value; } }

        /// <summary>
        /// Font colors follow the same rule, so each text brush is rebuilt whenever its font color
        /// is assigned.
        /// </summary>
        private System.Drawing.Color limitPriceScaleMarkerFontColor; internal System.Drawing.Color LimitPriceScaleMarkerFontColor { get { return limitPriceScaleMarkerFontColor; } set { limitPriceScaleMarkerFontColor = value; LimitPriceScaleMarkerFontBrush = new System.Drawing.SolidBrush(value); } }
        private System.Drawing.SolidBrush limitPriceScaleMarkerFontBrush; internal System.Drawing.SolidBrush LimitPriceScaleMarkerFontBrush { get { return limitPriceScaleMarkerFontBrush; } private set { limitPriceScaleMarkerFontBrush = value; } }

        private System.Drawing.Color stopPriceScaleMarkerFontColor; internal System.Drawing.Color StopPriceScaleMarkerFontColor { get { return stopPriceScaleMarkerFontColor; } set { stopPriceScaleMarkerFontColor = value; StopPriceScaleMarkerFontBrush = new System.Drawing.SolidBrush(value); } }
        private System.Drawing.SolidBrush stopPriceScaleMarkerFontBrush; internal System.Drawing.SolidBrush StopPriceScaleMarkerFontBrush { get { return stopPriceScaleMarkerFontBrush; } private set { stopPriceScaleMarkerFontBrush = value; } }

        /// <summary>
        /// Assigning the color calls UpdateLimitPriceLinePen, which builds the pen from this color
        /// together with the current PriceLineWidth and PriceLineStyle. Only the early return for
        /// an unchanged color skips that rebuild.
        /// </summary>
        private System.Drawing.Color limitPriceLineColor; internal System.Drawing.Color LimitPriceLineColor { get { return limitPriceLineColor; } set { if (BuyPriceLinePen != null && limitPriceLineColor == value) return; limitPriceLineColor = value; UpdateLimitPriceLinePen(); } }
        private System.Drawing.Color stopPriceLineColor; internal System.Drawing.Color StopPriceLineColor { get { return stopPriceLineColor; } set { if (SellPriceLinePen != null && stopPriceLineColor == value) return; stopPriceLineColor = value; UpdateStopPriceLinePen(); } }

        /// <summary>
        /// Width and style are shared by both pens, so a change rebuilds both. The value is stored
        /// in the base first because the Update methods read it back through the getter. The early
        /// return applies only once both pens exist, so before that every assignment rebuilds, even
        /// with an unchanged value.
        /// </summary>
        internal override TradingPlatform.BusinessLayer.LineStyle PriceLineStyle { get => base.PriceLineStyle; set { if (LimitPriceLinePen != null && StopPriceLinePen != null && base.PriceLineStyle == value) return; base.PriceLineStyle = value; UpdateLimitPriceLinePen(); UpdateStopPriceLinePen(); } }
        /// <summary>
        /// Same rule for width. For example, setting 2 when the base width is already 2 and both
        /// pens exist returns at once. Setting 3 stores 3 and rebuilds both pens with width 3.
        /// </summary>
        internal override int PriceLineWidth { get => base.PriceLineWidth; set { if (LimitPriceLinePen != null && StopPriceLinePen != null && base.PriceLineWidth == value) return; base.PriceLineWidth = value; UpdateLimitPriceLinePen(); UpdateStopPriceLinePen(); } }
        /// <summary>
        /// Both pens are written only by the two Update methods, so each is null until one of those
        /// methods has run.
        /// </summary>
        private System.Drawing.Pen limitPriceLinePen; internal System.Drawing.Pen LimitPriceLinePen { get { return limitPriceLinePen; } private set { limitPriceLinePen = value; } }
        private System.Drawing.Pen stopPriceLinePen; internal System.Drawing.Pen StopPriceLinePen { get { return stopPriceLinePen; } private set { stopPriceLinePen = value; } }

        /// <summary>
        /// The name defaults to "Order" and is passed to the base together with the fonts provider.
        /// </summary>
        public OrderTradingToolStyle(IChartTradingToolsFontsProvider fontsProvider, string name = "Order") : base(fontsProvider, name)
        {
            IsMovedByLine = false;
            // The resources must exist before ApplyThemeColors, which sets Color on each of them
            // and would otherwise hit null references.
            LimitPlateStyle = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            StopPlateStyle = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            LimitPlateHoverStyle = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            StopPlateHoverStyle = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            LimitPlateTextStyle = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            StopPlateTextStyle = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            LimitPlateTextHoverStyle = new TradingPlatform.PresentationLayer.Renderers.ColorResource();
            StopPlateTextHoverStyle = new TradingPlatform.PresentationLayer.Renderers.ColorResource();

            // Fills all fourteen colors from the selected theme. The marker assignments here also
            // create the first marker brushes.
            ApplyThemeColors();
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                // The base list is extended in place and returned, so the items this class adds
                // sit after the base items in the same list.
                var settings = base.Settings;
                // The item name is UniqueId plus a suffix, and the Settings setter looks up the
                // same concatenation. The two expressions must stay identical, or the value will
                // not be read back.
                settings.Add(new SettingItemBoolean(UniqueId + g.qf.낙납(), IsMovedByLine, 11)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(g.qf.낙낷(), default, g.qf.낙냬()),
                    SeparatorGroup = generalSeparatorGroup,
                    Relation = visibilityRelation
                });

                // This toggle's key also appears in the plate, marker and price line relations
                // below, so switching it on makes those color pairs visible.
                settings.Add(new SettingItemBoolean(UniqueId + g.qf.낙냂(), IsSeparateOCOColors, 12)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(g.qf.낙낤(), default, g.qf.낙냬()),
                    SeparatorGroup = generalSeparatorGroup,
                    Relation = visibilityRelation
                });

                // With MultipleRelationCondition.Or, the plate color items are shown when either
                // listed setting is true: the one keyed with the 냬냅 suffix, or the separate OCO
                // colors toggle.
                var plateRelation = new SettingItemRelationVisibility(new Dictionary<string, System.Collections.Generic.IEnumerable<object>>() { { UniqueId + g.qf.냬냅(), new object[] { true } }, { UniqueId + g.qf.낙냂(), new object[] { true } } })
                { MultipleRelationCondition = MultipleRelationCondition.Or };
                // Each pair item starts from the current limit and stop colors and labels its two
                // halves with the same pair of label calls. The setter copies Color1 to the limit
                // side and Color2 to the stop side, so the order inside PairColor must match.
                settings.Add(new SettingItemPairColor(UniqueId + g.qf.낙냭(), new PairColor(LimitPlateStyle.Color, StopPlateStyle.Color, TradingPlatform.BusinessLayer.loc._(g.qf.낒난(), default, g.qf.낙냬()), TradingPlatform.BusinessLayer.loc._(g.qf.낒냣(), default, g.qf.낙냬())), 31)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(g.qf.낙너(), default, g.qf.낙냬()),
                    SeparatorGroup = plateSeparatorGroup,
                    Relation = plateRelation
                });

                settings.Add(new SettingItemPairColor(UniqueId + g.qf.낙난(), new PairColor(LimitPlateHoverStyle.Color, StopPlateHoverStyle.Color, TradingPlatform.BusinessLayer.loc._(g.qf.낒난(), default, g.qf.낙냬()), TradingPlatform.BusinessLayer.loc._(g.qf.낒냣(), default, g.qf.낙냬())), 36)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(g.qf.낙냣(), default, g.qf.낙냬()),
                    SeparatorGroup = plateSeparatorGroup,
                    Relation = plateRelation
                });

                settings.Add(new SettingItemPairColor(UniqueId + g.qf.낙넎(), new PairColor(LimitPlateTextStyle.Color, StopPlateTextStyle.Color, TradingPlatform.BusinessLayer.loc._(g.qf.낒난(), default, g.qf.낙냬()), TradingPlatform.BusinessLayer.loc._(g.qf.낒냣(), default, g.qf.낙냬())), 41)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(g.qf.낙냤(), default, g.qf.낙냬()),
                    SeparatorGroup = plateSeparatorGroup,
                    Relation = plateRelation
                });

                settings.Add(new SettingItemPairColor(UniqueId + g.qf.낙냡(), new PairColor(LimitPlateTextHoverStyle.Color, StopPlateTextHoverStyle.Color, TradingPlatform.BusinessLayer.loc._(g.qf.낒난(), default, g.qf.낙냬()), TradingPlatform.BusinessLayer.loc._(g.qf.낒냣(), default, g.qf.낙냬())), 51)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(g.qf.낙낙(), default, g.qf.낙냬()),
                    SeparatorGroup = plateSeparatorGroup,
                    Relation = plateRelation
                });

                // Marker items add a third key to the Or condition, so they stay visible when any
                // of the three listed settings is true.
                var priceScaleMarkerRelation = new SettingItemRelationVisibility(new Dictionary<string, System.Collections.Generic.IEnumerable<object>>() { { UniqueId + g.qf.냬냅(), new object[] { true } }, { UniqueId + g.qf.낙냂(), new object[] { true } }, { UniqueId+g.qf.납낤(), new object[] { true} } })
                { MultipleRelationCondition = MultipleRelationCondition.Or };
                settings.Add(new SettingItemPairColor(UniqueId + g.qf.낙낗(), new PairColor(LimitPriceScaleMarkerColor, StopPriceScaleMarkerColor, TradingPlatform.BusinessLayer.loc._(g.qf.낒난(), default, g.qf.낙냬()), TradingPlatform.BusinessLayer.loc._(g.qf.낒냣(), default, g.qf.낙냬())), 101)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(g.qf.낙냕(), default, g.qf.낙냬()),
                    SeparatorGroup = priceScaleMarkerSeparatorGroup,
                    Relation = priceScaleMarkerRelation
                });

                settings.Add(new SettingItemPairColor(UniqueId + g.qf.낙냀(), new PairColor(LimitPriceScaleMarkerFontColor, StopPriceScaleMarkerFontColor, TradingPlatform.BusinessLayer.loc._(g.qf.낒난(), default, g.qf.낙냬()), TradingPlatform.BusinessLayer.loc._(g.qf.낒냣(), default, g.qf.낙냬())), 121)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(g.qf.낙냞(), default, g.qf.낙냬()),
                    SeparatorGroup = priceScaleMarkerSeparatorGroup,
                    Relation = priceScaleMarkerRelation
                });

                // Price line items use the same two keys as the plates plus a different third key.
                var priceLineRelation = new SettingItemRelationVisibility(new Dictionary<string, System.Collections.Generic.IEnumerable<object>>() { { UniqueId + g.qf.냬냅(), new object[] { true } }, { UniqueId + g.qf.낙냂(), new object[] { true } }, { UniqueId+g.qf.납냤(), new object[] { true } } })
                { MultipleRelationCondition = MultipleRelationCondition.Or };
                // On read-back, these two colors are assigned through their property setters,
                // which rebuild the pens.
                settings.Add(new SettingItemPairColor(UniqueId + g.qf.낙냼(), new PairColor(LimitPriceLineColor, StopPriceLineColor, TradingPlatform.BusinessLayer.loc._(g.qf.낒난(), default, g.qf.낙냬()), TradingPlatform.BusinessLayer.loc._(g.qf.낒냣(), default, g.qf.낙냬())), 151)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(g.qf.낙넄(), default, g.qf.낙냬()),
                    SeparatorGroup = priceLineSeparatorGroup,
                    Relation = priceLineRelation
                });

                // The three options carry the enum values cast to int, and the setter casts the
                // chosen item's Value back to the enum. This lets the selector round-trip
                // OCOVisibility for always, onlyOnHover and never.
                var visibilityItems = new List<TradingPlatform.BusinessLayer.SelectItem>
                {
                    new SelectItem(TradingPlatform.BusinessLayer.loc._(g.qf.냻(), default, g.qf.낙냬()), (int)TradingPlatform.PresentationLayer.Renderers.Chart.TradingToolBaseStyleElementVisibility.always),
                    new SelectItem(TradingPlatform.BusinessLayer.loc._(g.qf.납냀(), default, g.qf.낙냬()), (int)TradingPlatform.PresentationLayer.Renderers.Chart.TradingToolBaseStyleElementVisibility.onlyOnHover),
                    new SelectItem(TradingPlatform.BusinessLayer.loc._(g.qf.냎낿(), default, g.qf.낙냬()), (int)TradingPlatform.PresentationLayer.Renderers.Chart.TradingToolBaseStyleElementVisibility.never)
                };
                // Picks the option whose value equals the current OCOVisibility, so the selector
                // opens on the stored setting.
                var selectedVisibility = visibilityItems.GetItemByValue((int)OCOVisibility);
                // The separator group is borrowed from the item found by IsSeparatorGroupSource.
                // First throws InvalidOperationException if the list holds no item with that name,
                // which makes the whole getter fail.
                settings.Add(new SettingItemSelectorLocalized(UniqueId + g.qf.낙냮(), selectedVisibility, visibilityItems, 170)
                {
                    Text = TradingPlatform.BusinessLayer.loc._(g.qf.낙냴(), default, g.qf.낙냬()),
                    Relation = visibilityRelation,
                    SeparatorGroup = settings.First(IsSeparatorGroupSource).SeparatorGroup
                });

                return settings;
            }
            set
            {
                // Base settings are applied before this class reads its own keys from the same
                // list.
                base.Settings = value;

                // The SettingsHolder is converted to a dictionary keyed by name so each key can be
                // tested with TryGetValue. A key absent from the incoming list leaves the matching
                // property unchanged, so a partial list updates only what it contains.
                IDictionary<string, SettingItem> holder = (Dictionary<string, SettingItem>)new TradingPlatform.BusinessLayer.SettingsHolder(value);
                if (holder.TryGetValue(UniqueId + g.qf.낙납(), out var item))
                    IsMovedByLine = item.GetValue<bool>();
                if (holder.TryGetValue(UniqueId + g.qf.낙냂(), out item))
                    IsSeparateOCOColors = item.GetValue<bool>();
                // Pair items are applied only when their Value is a PairColor; any other value
                // type is ignored without error. Plate colors are written into the existing
                // ColorResource instances.
                if (holder.TryGetValue(UniqueId + g.qf.낙냭(), out item))
                    if (item.Value is PairColor plateColors)
                    {
                        LimitPlateStyle.Color = plateColors.Color1;
                        StopPlateStyle.Color = plateColors.Color2;
                    }
                if (holder.TryGetValue(UniqueId + g.qf.낙난(), out item))
                    if (item.Value is PairColor plateHoverColors)
                    {
                        LimitPlateHoverStyle.Color = plateHoverColors.Color1;
                        StopPlateHoverStyle.Color = plateHoverColors.Color2;
                    }
                if (holder.TryGetValue(UniqueId + g.qf.낙넎(), out item))
                    if (item.Value is PairColor plateTextColors)
                    {
                        LimitPlateTextStyle.Color = plateTextColors.Color1;
                        StopPlateTextStyle.Color = plateTextColors.Color2;
                    }
                if (holder.TryGetValue(UniqueId + g.qf.낙냡(), out item))
                    if (item.Value is PairColor plateTextHoverColors)
                    {
                        LimitPlateTextHoverStyle.Color = plateTextHoverColors.Color1;
                        StopPlateTextHoverStyle.Color = plateTextHoverColors.Color2;
                    }

                // Assigning through the marker color properties also replaces their brushes.
                if (holder.TryGetValue(UniqueId + g.qf.낙낗(), out item))
                    if (item.Value is PairColor markerColors)
                    {
                        LimitPriceScaleMarkerColor = markerColors.Color1;
                        StopPriceScaleMarkerColor = markerColors.Color2;
                    }
                if (holder.TryGetValue(UniqueId + g.qf.낙냀(), out item))
                    if (item.Value is PairColor markerFontColors)
                    {
                        LimitPriceScaleMarkerFontColor = markerFontColors.Color1;
                        StopPriceScaleMarkerFontColor = markerFontColors.Color2;
                    }
                // The line colors go through their setters, which rebuild the limit and stop pens
                // with the current width and style.
                if (holder.TryGetValue(UniqueId + g.qf.낙냼(), out item))
                    if (item.Value is PairColor lineColors)
                    {
                        LimitPriceLineColor = lineColors.Color1;
                        StopPriceLineColor = lineColors.Color2;
                    }

                // The selector's value is the int placed in the getter's option list, cast back to
                // the visibility enum. A value that is not a SelectItem is skipped.
                if (holder.TryGetValue(UniqueId + g.qf.낙냮(), out var visibilityItem))
                    if (visibilityItem.Value is SelectItem selectItem)
                        OCOVisibility = (TradingPlatform.PresentationLayer.Renderers.Chart.TradingToolBaseStyleElementVisibility)selectItem.Value;
            }
        }

        /// <summary>
        /// A theme change overwrites every color this class holds with the new theme's colors,
        /// including colors a user set through Settings.
        /// </summary>
        public override void OnThemeChanged()
        {
            ApplyThemeColors();
        }

        /// <summary>
        /// Text on both kinds of plate uses the theme's secondary background color. Plates, lines
        /// and markers use the buy colors on the limit side and the sell colors on the stop side,
        /// hover plates use the hover variants, and both marker fonts use the primary text color.
        /// </summary>
        private void ApplyThemeColors()
        {
            LimitPlateTextStyle.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            LimitPlateTextHoverStyle.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            StopPlateTextStyle.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            StopPlateTextHoverStyle.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            LimitPlateStyle.Color = Application.Instance.Themes.SelectedTheme.BuyColor;
            LimitPlateHoverStyle.Color = Application.Instance.Themes.SelectedTheme.BuyHoverColor;
            StopPlateStyle.Color = Application.Instance.Themes.SelectedTheme.SellColor;
            StopPlateHoverStyle.Color = Application.Instance.Themes.SelectedTheme.SellHoverColor;

            // These go through property setters, so they also run the pen and brush rebuilds. The
            // plate resources above only change their Color.
            LimitPriceLineColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            StopPriceLineColor = Application.Instance.Themes.SelectedTheme.SellColor;
            LimitPriceScaleMarkerColor = Application.Instance.Themes.SelectedTheme.BuyColor;
            StopPriceScaleMarkerColor = Application.Instance.Themes.SelectedTheme.SellColor;
            LimitPriceScaleMarkerFontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            StopPriceScaleMarkerFontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
        }

        /// <summary>
        /// Reads the backing color field plus the current shared width and style. The result of
        /// Utils.ProcessPen replaces the previous pen reference.
        /// </summary>
        private void UpdateLimitPriceLinePen() => LimitPriceLinePen = TradingPlatform.PresentationLayer.Renderers.Chart.Utils.ProcessPen(limitPriceLineColor, PriceLineWidth, PriceLineStyle);
        private void UpdateStopPriceLinePen() => StopPriceLinePen = TradingPlatform.PresentationLayer.Renderers.Chart.Utils.ProcessPen(stopPriceLineColor, PriceLineWidth, PriceLineStyle);

        /// <summary>
        /// Matches by exact name: UniqueId plus a suffix that is not one of the keys this class
        /// adds, so the matched item is one already in the list before these additions.
        /// </summary>
        private bool IsSeparatorGroupSource(SettingItem item) => item.Name == UniqueId + g.qf.납넄();
    }
}
