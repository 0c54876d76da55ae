/*
 * Holds the display settings for a stop loss or take profit chart tool: plate colors, price label,
 * price scale marker and price line, plus the brushes and pens built from those values. The
 * Settings getter turns the current state into a fresh list of setting items, and its setter reads
 * such a list back by name and assigns the matching properties. OnThemeChanged overwrites the
 * colors with values from the selected theme. Color, width and style setters rebuild their cached
 * brush or pen at once, so renderers read ready-made drawing objects. The constructor builds no
 * brush or pen, so those stay null until OnThemeChanged, the Settings setter or a direct property
 * assignment has run.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using EmulatorBasedHelper;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Chart;
using static TradingPlatform.BusinessLayer.SelectItemExtensions;
using static TradingPlatform.BusinessLayer.SettingItemExtensions;
using TradingPlatform.PresentationLayer.Plugins;
using Application = TradingPlatform.PresentationLayer.Plugins.Application;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Defines base stop loss and take profit style settings.
    /// </summary>
    public class SlTpTradingToolStyle : ICustomizable, IThemeChanged
    {
        /// <summary>
        /// Set only at initialization; used in the visibility and drag labels of the Settings
        /// getter and in the log message when applying settings fails.
        /// </summary>
        private string _name;

        /// <summary>
        /// Name.
        /// </summary>
        public string Name
        {
            get => _name;
            init => _name = value;
        }

        /// <summary>
        /// Not assigned in the constructor, so a new style starts hidden until Settings or Visible
        /// sets it.
        /// </summary>
        private bool visible;

        /// <summary>
        /// Render line. Default is false.
        /// </summary>
        public bool Visible
        {
            get => visible;
            set => visible = value;
        }

        private bool _movedByLine = false;

        /// <summary>
        /// Drag by line. Default is false.
        /// </summary>
        public bool MovedByLine
        {
            get => _movedByLine;
            set => _movedByLine = value;
        }

        /// <summary>
        /// Each ColorResource below is created once in the constructor and never replaced. Later
        /// code only changes its Color, so references held elsewhere stay current.
        /// </summary>
        private ColorResource plateStyle;

        /// <summary>
        /// PropertyGrid: Plate style.
        /// Can be adjusted based on theme.
        /// </summary>
        internal ColorResource PlateStyle { get => plateStyle; private set => plateStyle = value; }

        private ColorResource plateHoverStyle;

        /// <summary>
        /// PropertyGrid: Plate hover style.
        /// Can be adjusted based on theme.
        /// </summary>
        internal ColorResource PlateHoverStyle { get => plateHoverStyle; private set => plateHoverStyle = value; }

        private ColorResource plateBackgroundStyle;

        /// <summary>
        /// PropertyGrid: Plate background style.
        /// Can be adjusted based on theme.
        /// </summary>
        internal ColorResource PlateBackgroundStyle { get => plateBackgroundStyle; private set => plateBackgroundStyle = value; }

        private ColorResource plateTextStyle;

        /// <summary>
        /// PropertyGrid: Plate text style.
        /// </summary>
        internal ColorResource PlateTextStyle { get => plateTextStyle; private set => plateTextStyle = value; }

        private ColorResource plateTextHoverStyle;

        /// <summary>
        /// PropertyGrid: Plate text hover style.
        /// </summary>
        internal ColorResource PlateTextHoverStyle { get => plateTextHoverStyle; private set => plateTextHoverStyle = value; }

        /// <summary>
        /// Gate that can turn the price label off no matter what the user picked in ShowPriceLabel.
        /// </summary>
        private bool allowPriceLabel = true;

        /// <summary>
        /// Allow rendering PriceLabel. Default is true.
        /// </summary>
        public bool AllowPriceLabel 
        { 
            get => allowPriceLabel; 
            set => allowPriceLabel = value;
        }

        private bool showPriceLabel = true;

        /// <summary>
        /// PropertyGrid: Show PriceLabel. Default is true.
        /// </summary>
        internal bool ShowPriceLabel
        {
            // Reports the effective value. For example, with AllowPriceLabel false and the stored
            // flag true, this returns false. Because the Settings getter reads this property,
            // passing that list back to the setter stores false into showPriceLabel.
            get => AllowPriceLabel && showPriceLabel;
            set => showPriceLabel = value;
        }

        private ColorResource priceLabelBackgroundStyle;

        /// <summary>
        /// Price label background.
        /// </summary>
        internal ColorResource PriceLabelBackgroundStyle { get => priceLabelBackgroundStyle; private set => priceLabelBackgroundStyle = value; }

        private ColorResource priceLabelTextStyle;

        /// <summary>
        /// PropertyGrid: Price label text.
        /// </summary>
        internal ColorResource PriceLabelTextStyle { get => priceLabelTextStyle; private set => priceLabelTextStyle = value; }

        private bool showPriceScaleMarker = true;

        /// <summary>
        /// PropertyGrid: Show PriceScaleMarker. Default is true.
        /// </summary>
        internal bool ShowPriceScaleMarker
        {
            get => showPriceScaleMarker;
            set => showPriceScaleMarker = value;
        }

        /// <summary>
        /// Stays at the default Color until a setter runs; the matching brush is null until then.
        /// </summary>
        private Color priceScaleMarkerColor;

        /// <summary>
        /// PropertyGrid: PriceScaleMarker color.
        /// </summary>
        internal Color PriceScaleMarkerColor
        {
            get => priceScaleMarkerColor;
            set
            {
                priceScaleMarkerColor = value;
                // Builds a new brush on every assignment, even when the color is unchanged, so the
                // brush always matches the last value assigned.
                PriceScaleMarkerBrush = new SolidBrush(value);
            }
        }

        private SolidBrush priceScaleMarkerBrush;

        /// <summary>
        /// Cached brush based on <see cref="PriceScaleMarkerColor"/>.
        /// </summary>
        internal SolidBrush PriceScaleMarkerBrush { get => priceScaleMarkerBrush; private set => priceScaleMarkerBrush = value; }

        private Color priceScaleMarkerFontColor;

        /// <summary>
        /// PropertyGrid: PriceScaleMarker font color.
        /// </summary>
        internal Color PriceScaleMarkerFontColor
        {
            get => priceScaleMarkerFontColor;
            set
            {
                priceScaleMarkerFontColor = value;
                // Same pattern as the marker color: each assignment replaces the font brush with
                // one built from the new color.
                PriceScaleMarkerFontBrush = new SolidBrush(value);
            }
        }

        private SolidBrush priceScaleMarkerFontBrush;

        /// <summary>
        /// Cached brush based on <see cref="PriceScaleMarkerFontColor"/>.
        /// </summary>
        internal SolidBrush PriceScaleMarkerFontBrush
        {
            get => priceScaleMarkerFontBrush;
            private set => priceScaleMarkerFontBrush = value;
        }

        private bool showPriceLine = true;

        /// <summary>
        /// PropertyGrid: Show price line. Default is true.
        /// </summary>
        internal bool ShowPriceLine
        {
            get => showPriceLine;
            set => showPriceLine = value;
        }
        
        /// <summary>
        /// Left or Right. The Settings getter offers only these two values in its selector.
        /// </summary>
        private TradingToolBaseStylePriceLineType priceLineType = TradingToolBaseStylePriceLineType.Right;

        /// <summary>
        /// PropertyGrid: Price line type. Default is right.
        /// </summary>
        internal TradingToolBaseStylePriceLineType PriceLineType
        {
            get => priceLineType;
            set => priceLineType = value;
        }
        
        private Color priceLineColor;

        /// <summary>
        /// PropertyGrid: Price line color.
        /// </summary>
        internal Color PriceLineColor
        {
            get => priceLineColor;
            set
            {
                // Skips work only when a pen already exists and the value is unchanged. The first
                // assignment always builds the pen, even if the value equals the field's default.
                if (PriceLinePen != null && priceLineColor == value)
                    return;

                // Only the main pen is rebuilt here. The shadow pen takes its color from the
                // theme, not from this property.
                priceLineColor = value;
                UpdatePriceLinePen();
            }
        }
        
        private LineStyle priceLineStyle;

        /// <summary>
        /// PropertyGrid: Price line style.
        /// </summary>
        internal LineStyle PriceLineStyle
        {
            get => priceLineStyle;
            set
            {
                // Style affects both pens, because the shadow pen shares the price line's width
                // and style.
                if (PriceLinePen != null && priceLineStyle == value)
                    return;

                priceLineStyle = value;
                UpdatePriceLinePen();
                UpdatePriceLineShadowPen();
            }
        }

        private int priceLineWidth;

        /// <summary>
        /// PropertyGrid: Price line width.
        /// </summary>
        internal int PriceLineWidth
        {
            get => priceLineWidth;
            set
            {
                // Same guard as the color and style setters. A width change rebuilds the main pen
                // and the shadow pen.
                if (PriceLinePen != null && priceLineWidth == value)
                    return;

                priceLineWidth = value;
                UpdatePriceLinePen();
                UpdatePriceLineShadowPen();
            }
        }

        private Pen priceLinePen;

        /// <summary>
        /// Cached price line pen.
        /// </summary>
        internal Pen PriceLinePen
        {
            get => priceLinePen;
            private set => priceLinePen = value;
        }

        /// <summary>
        /// Built from the theme's SecondaryBackColor with the price line's width and style. It is
        /// rebuilt on a width or style change and in OnThemeChanged.
        /// </summary>
        private Pen _priceLineShadowPen;

        /// <summary>
        /// PropertyGrid: Price line shadow style.
        /// </summary>
        internal Pen PriceLineShadowPen
        {
            get => _priceLineShadowPen;
            private set => _priceLineShadowPen = value;
        }

        /// <summary>
        /// Exposed publicly but written only from inside the assembly, for example by the Settings
        /// setter.
        /// </summary>
        private ChartTradingToolsRendererPnlType pnlType;

        /// <summary>
        /// PropertyGrid: PnL type.
        /// </summary>
        public ChartTradingToolsRendererPnlType PnLType
        {
            get => pnlType;
            internal set => pnlType = value;
        }

        private IChartTradingToolsFontsProvider fontsProvider;

        /// <summary>
        /// Drawing fonts.
        /// </summary>
        public IChartTradingToolsFontsProvider FontsProvider
        {
            get => fontsProvider;
            private set => fontsProvider = value;
        }
        
        /// <summary>
        /// Constructor for unique base style.
        /// </summary>
        public SlTpTradingToolStyle(IChartTradingToolsFontsProvider fontsProvider)
        {
            // Creating every ColorResource here lets the Settings getter, the setter and
            // OnThemeChanged use .Color without null checks.
            PlateBackgroundStyle = new ColorResource();
            PlateTextStyle = new ColorResource();
            PlateTextHoverStyle = new ColorResource();
            PlateStyle = new ColorResource();
            PlateHoverStyle = new ColorResource();
            PriceLabelBackgroundStyle = new ColorResource();
            PriceLabelTextStyle = new ColorResource();
            
            // These assignments repeat the field initializers. MovedByLine is written through its
            // setter for the same reason.
            ShowPriceLabel = true;
            ShowPriceLine = true;
            PriceLineType = TradingToolBaseStylePriceLineType.Right;
            ShowPriceScaleMarker = true;
            MovedByLine = false;
            FontsProvider = fontsProvider;
        }

        /// <summary>
        /// Collection of setting items.
        /// <remarks>You can override this property with additional settings.</remarks>
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get
            {
                // A new list is built on every read, so changing the returned items has no effect
                // until they are passed back through the setter.
                var settings = new List<SettingItem>();

                // visibility
                var visibilityRelation = new SettingItemRelationVisibility(Strings.Visible, true);
                var sgName = new SettingItemSeparatorGroup(string.Empty, 10);

                // Each entry pairs a localized enum description with the enum's integer value. The
                // setter and the selection lookup both match on that integer.
                var pnlTypeSelectItems = new List<SelectItem>
                {
                    new (ChartTradingToolsRendererPnlType.Currency.GetDescription().Localize(), (int)ChartTradingToolsRendererPnlType.Currency),
                    new (ChartTradingToolsRendererPnlType.Ticks.GetDescription().Localize(), (int)ChartTradingToolsRendererPnlType.Ticks),
                    new (ChartTradingToolsRendererPnlType.TicksAndCurrency.GetDescription().Localize(), (int)ChartTradingToolsRendererPnlType.TicksAndCurrency),
                    new (ChartTradingToolsRendererPnlType.Points.GetDescription().Localize(), (int)ChartTradingToolsRendererPnlType.Points),
                    new (ChartTradingToolsRendererPnlType.None.GetDescription().Localize(), (int)ChartTradingToolsRendererPnlType.None)
                };
                
                // The label is formed by inserting the localized Name into the localized
                // RenderName format string.
                settings.Add(new SettingItemBooleanSwitcher(Strings.Visible, Visible, 10) { Text = string.Format(Strings.RenderName.Localize(), Name.Localize()), SeparatorGroup = sgName });
                // The pieces are joined before Localize is called, so the whole combined phrase is
                // localized as one string.
                settings.Add(new SettingItemBooleanSwitcher(Strings.MovedByLine, MovedByLine, 11) { Text = (Strings.DragBy + Name + Strings.Line).Localize(), SeparatorGroup = sgName, Relation = visibilityRelation});
                // FirstOrDefault matches on the integer value. If PnLType matches none of the five
                // entries, the selector gets null as its selected item.
                settings.Add(new SettingItemSelectorLocalized(Strings.PnLType, pnlTypeSelectItems.FirstOrDefault(a => a.Value.Equals((int)PnLType)), pnlTypeSelectItems, 15) { Text = Strings.PnLType.Localize(), SeparatorGroup = sgName });

                // plate
                var spgPlate = new SettingItemSeparatorGroup(string.Empty, 20);

                // The setter assigns these colors straight into the shared ColorResource objects,
                // not into new ones.
                settings.Add(new SettingItemColor(Strings.PlateBackground, PlateBackgroundStyle.Color, 20) { Text = Strings.PlateBackground.Localize(), ColorText = Strings.MenuText.Localize(), SeparatorGroup = spgPlate, Relation = visibilityRelation });
                settings.Add(new SettingItemColor(Strings.Plate, PlateStyle.Color, 30) { Text = Strings.Plate.Localize(), ColorText = Strings.Background.Localize(), SeparatorGroup = spgPlate, Relation = visibilityRelation });
                settings.Add(new SettingItemColor(Strings.PlateHover, PlateHoverStyle.Color, 35) { Text = Strings.PlateHover.Localize(), ColorText = Strings.Background.Localize(), SeparatorGroup = spgPlate, Relation = visibilityRelation });
                settings.Add(new SettingItemColor(Strings.PlateText, PlateTextStyle.Color, 40) { Text = Strings.PlateText.Localize(), ColorText = Strings.Font.Localize(), SeparatorGroup = spgPlate, Relation = visibilityRelation });
                settings.Add(new SettingItemColor(Strings.PlateTextHover, PlateTextHoverStyle.Color, 50) { Text = Strings.PlateTextHover.Localize(), ColorText = Strings.Font.Localize(), SeparatorGroup = spgPlate, Relation = visibilityRelation });

                // price label
                var priceLabelRelation = new SettingItemRelationVisibility(Strings.ShowPriceLabel, true);
                var spgPriceLabel = new SettingItemSeparatorGroup(string.Empty, 30);

                // Uses the effective ShowPriceLabel, which is false whenever AllowPriceLabel is
                // false.
                settings.Add(new SettingItemBoolean(Strings.ShowPriceLabel, ShowPriceLabel, 60) { Text = Strings.PriceLabel.Localize(), SeparatorGroup = spgPriceLabel, Relation= visibilityRelation });
                settings.Add(new SettingItemColor(Strings.PriceLabelBackground, PriceLabelBackgroundStyle.Color, 65) { Text = Strings.PriceLabelBackground.Localize(), ColorText = Strings.MenuText.Localize(), SeparatorGroup = spgPriceLabel, Relation = priceLabelRelation });
                settings.Add(new SettingItemColor(Strings.PriceLabelText, PriceLabelTextStyle.Color, 80) { Text = Strings.PriceLabelText.Localize(), ColorText = Strings.MenuText.Localize(), SeparatorGroup = spgPriceLabel, Relation = priceLabelRelation });

                // price scale marker
                var priceScaleMarkerRelation = new SettingItemRelationVisibility(Strings.ShowPriceScaleMarker, true);
                var spgPsm = new SettingItemSeparatorGroup(string.Empty, 40);

                settings.Add(new SettingItemBoolean(Strings.ShowPriceScaleMarker, ShowPriceScaleMarker, 90) { Text = Strings.RenderPriceScaleMarker.Localize(), SeparatorGroup = spgPsm, Relation = visibilityRelation });
                // Reads the Color properties, not the brushes; the setter rebuilds the brushes
                // when these values come back.
                settings.Add(new SettingItemColor(Strings.PriceScaleMarkerColor, PriceScaleMarkerColor, 100) { Text = Strings.PriceScaleMarkerColor.Localize(), ColorText = Strings.Background.Localize(), SeparatorGroup = spgPsm, Relation = priceScaleMarkerRelation });
                settings.Add(new SettingItemColor(Strings.PriceScaleMarkerFontColor, PriceScaleMarkerFontColor, 120) { Text = Strings.PriceScaleMarkerFontColor.Localize(), ColorText = Strings.Font.Localize(), SeparatorGroup = spgPsm, Relation = priceScaleMarkerRelation });

                // price line
                var priceLineRelation = new SettingItemRelationVisibility(Strings.ShowPriceLine, true);
                var spgPriceLine = new SettingItemSeparatorGroup(string.Empty, 50);

                // Only two choices are offered, matching the two enum members used elsewhere in
                // this class.
                var priceLineTypeSelectItems = new List<SelectItem>
                {
                    new (Strings.Left.Localize(), (int)TradingToolBaseStylePriceLineType.Left),
                    new (Strings.Right.Localize(), (int)TradingToolBaseStylePriceLineType.Right),
                };

                settings.Add(new SettingItemBoolean(Strings.ShowPriceLine, ShowPriceLine, 130) { Text = Strings.ShowPriceLine.Localize(), SeparatorGroup = spgPriceLine, Relation = visibilityRelation });
                // Looks up the current PriceLineType by its integer value among the two select
                // items.
                settings.Add(new SettingItemSelectorLocalized(Strings.PriceLineType, priceLineTypeSelectItems.GetItemByValue((int)PriceLineType), priceLineTypeSelectItems, 135) { Text = Strings.PriceLineType.Localize(), Relation = priceLineRelation, SeparatorGroup = spgPriceLine });
                // Width, style and color travel as one LineOptions value. The setter unpacks them
                // into three properties, and no enable checkbox is shown.
                settings.Add(new SettingItemLineOptions(Strings.PriceLine, new LineOptions { Width = PriceLineWidth, LineStyle = PriceLineStyle, Color = PriceLineColor, WithCheckBox = false }, 140) { Text = Strings.PriceLine.Localize(), SeparatorGroup = spgPriceLine, Relation = priceLineRelation });

                return settings;
            }
            set
            {
                try
                {
                    // Indexes the incoming items by name. Any name not present is skipped, so a
                    // partial list leaves the other properties unchanged.
                    var settingsByName = new SettingsHolder(value);

                    if (settingsByName.TryGetValue(Strings.Visible, out var si))
                        Visible = si.GetValue<bool>();

                    if (settingsByName.TryGetValue(Strings.MovedByLine, out si))
                        MovedByLine = si.GetValue<bool>();
                    
                    // The stored integer is read back as the enum through GetValue.
                    if (settingsByName.TryGetValue(Strings.PnLType, out si))
                        PnLType = si.GetValue<ChartTradingToolsRendererPnlType>();
                    
                    if (settingsByName.TryGetValue(Strings.PlateBackground, out si))
                        PlateBackgroundStyle.Color = si.GetValue<Color>();

                    if (settingsByName.TryGetValue(Strings.Plate, out si))
                        PlateStyle.Color = si.GetValue<Color>();

                    if (settingsByName.TryGetValue(Strings.PlateHover, out si))
                        PlateHoverStyle.Color = si.GetValue<Color>();

                    if (settingsByName.TryGetValue(Strings.PlateText, out si))
                        PlateTextStyle.Color = si.GetValue<Color>();

                    if (settingsByName.TryGetValue(Strings.PlateTextHover, out si))
                        PlateTextHoverStyle.Color = si.GetValue<Color>();
                    
                    if (settingsByName.TryGetValue(Strings.ShowPriceLabel, out si))
                        ShowPriceLabel = si.GetValue<bool>();

                    if (settingsByName.TryGetValue(Strings.PriceLabelBackground, out si))
                        PriceLabelBackgroundStyle.Color = si.GetValue<Color>();

                    if (settingsByName.TryGetValue(Strings.PriceLabelText, out si))
                        PriceLabelTextStyle.Color = si.GetValue<Color>();

                    if (settingsByName.TryGetValue(Strings.ShowPriceScaleMarker, out si))
                        ShowPriceScaleMarker = si.GetValue<bool>();

                    // Goes through the property setter, so the marker brush is rebuilt along with
                    // the color.
                    if (settingsByName.TryGetValue(Strings.PriceScaleMarkerColor, out si))
                        PriceScaleMarkerColor = si.GetValue<Color>();

                    if (settingsByName.TryGetValue(Strings.PriceScaleMarkerFontColor, out si))
                        PriceScaleMarkerFontColor = si.GetValue<Color>();

                    if (settingsByName.TryGetValue(Strings.ShowPriceLine, out si))
                        ShowPriceLine = si.GetValue<bool>();

                    // Applied only when the item's Value really is a LineOptions. The three
                    // assignments that follow can each rebuild the pens, up to three times, unless
                    // a value matches the current one and a pen already exists.
                    if (settingsByName.TryGetValue(Strings.PriceLine, out si) &&
                        si.Value is LineOptions lineOptions)
                    {
                        PriceLineWidth = lineOptions.Width;
                        PriceLineStyle = lineOptions.LineStyle;
                        PriceLineColor = lineOptions.Color;
                    }

                    // The selected item's integer is cast straight to the enum.
                    if (settingsByName.TryGetValue(Strings.PriceLineType, out si) &&
                        si.Value is SelectItem type)
                        PriceLineType = (TradingToolBaseStylePriceLineType)type.Value;
                }
                catch (Exception e)
                {
                    // An exception stops the remaining assignments, while the ones already made
                    // stay applied. The error is logged together with the tool's Name.
                    Core.Instance.Loggers.Log(e, Strings.ExceptionDuringSettingItemsOfTradingTool + Name + Strings._);
                }
            }
        }

        /// <summary>
        /// Theme change callback.
        /// </summary>
        public void OnThemeChanged()
        {
            // Keeps the theme color's RGB but sets alpha to 165 of 255, about 65 percent opacity,
            // so the plate background is partly see-through.
            PlateBackgroundStyle.Color = Color.FromArgb(165, Application.Instance.Themes.SelectedTheme.SecondaryBackColor);
            // Both plate text colors are set to the theme's secondary background color.
            PlateTextStyle.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            PlateTextHoverStyle.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            PriceScaleMarkerColor = Application.Instance.Themes.SelectedTheme.AccentColor;
            PriceScaleMarkerFontColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            // Assigning through the setter rebuilds the main pen if the color changed or no pen
            // exists yet.
            PriceLineColor = Application.Instance.Themes.SelectedTheme.AccentColor;
            PlateStyle.Color = Application.Instance.Themes.SelectedTheme.AccentHoverColor;
            PlateHoverStyle.Color = Application.Instance.Themes.SelectedTheme.AccentTextColor;
            PriceLabelBackgroundStyle.Color = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
            PriceLabelTextStyle.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            // This pen, with width 3, is replaced two lines later by UpdatePriceLineShadowPen. The
            // shadow pen that remains uses the price line's own width and style.
            PriceLineShadowPen = new Pen(Application.Instance.Themes.SelectedTheme.SecondaryBackColor, 3);
            
            UpdatePriceLineShadowPen();
        }

        private void UpdatePriceLinePen()
        {
            // Reads the backing fields, so it always reflects the latest values assigned by the
            // three price line setters.
            PriceLinePen = Utils.ProcessPen(priceLineColor, priceLineWidth, priceLineStyle);
        }
        
        private void UpdatePriceLineShadowPen()
        {
            // Reads the theme at call time. After a theme switch, the shadow color changes only
            // once OnThemeChanged or a width or style change calls this method.
            PriceLineShadowPen = Utils.ProcessPen(Application.Instance.Themes.SelectedTheme.SecondaryBackColor, priceLineWidth, priceLineStyle);
        }
    }
}
