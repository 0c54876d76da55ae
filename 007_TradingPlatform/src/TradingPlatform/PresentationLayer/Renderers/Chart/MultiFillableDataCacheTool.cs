/*
 * An abstract chart drawing tool that adds a fill mode (none, single or double) with one or two
 * fill colors to the base data-cache tool. Each color setter disposes the previous brush and
 * builds a new SolidBrush, and the tool exposes the brushes through read-only properties. The
 * Settings and ContextSettings getters append a mode selector, a single color item and a paired
 * color item; each color item is shown or hidden according to the selected mode. The setters hand
 * the list to the base first, then read back whichever of the three keys are present, and call
 * SettingsChanged once at the end.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// Represents MultiFillableDataCacheTool
/// </summary>
public abstract class MultiFillableDataCacheTool : DataCacheTool
{
    #region Properties
    /// <summary>
    /// The setter is protected, so outside code changes the mode only through the Settings or
    /// ContextSettings setters.
    /// </summary>
    private MultiFillableToolMode __fillableMode;
    public MultiFillableToolMode FillableMode
    {
        get => __fillableMode;
        protected set => __fillableMode = value;
    }

    /// <summary>
    /// Fill color for the SingleFill item
    /// </summary>
    private Color __singleFillColor;
    public Color SingleFillColor
    {
        get => __singleFillColor;
        set
        {
            // Assigning the same color again, such as when unchanged settings are reapplied, keeps
            // the existing brush instead of recreating it.
            if (__singleFillColor == value)
                return;

            __singleFillColor = value;
            // The old brush is disposed before it is replaced so its GDI+ resources are released.
            // The null-conditional covers the first assignment, when no brush exists yet.
            __singleFillBrush?.Dispose();
            __singleFillBrush = new SolidBrush(__singleFillColor);
        }
    }

    /// <summary>
    /// Brush for the SingleFill item
    /// </summary>
    private Brush __singleFillBrush;
    /// <summary>
    /// This object owns the brush and disposes it whenever SingleFillColor changes. A caller that
    /// keeps a reference across a color change ends up holding a disposed brush.
    /// </summary>
    public Brush SingleFillBrush => __singleFillBrush;

    /// <summary>
    /// Color for the primary fill brush
    /// </summary>
    private Color __doubleFillColor1;
    /// <summary>
    /// Virtual: an override that does not call this setter leaves DoubleFillBrush1 out of step with
    /// the color.
    /// </summary>
    public virtual Color DoubleFillColor1
    {
        get => __doubleFillColor1;
        set
        {
            if (__doubleFillColor1 == value)
                return;

            __doubleFillColor1 = value;
            // Same dispose-then-recreate step as the single fill, keeping DoubleFillBrush1 tied to
            // the current primary color.
            __doubleFillBrush1?.Dispose();
            __doubleFillBrush1 = new SolidBrush(__doubleFillColor1);
        }
    }
    
    /// <summary>
    /// DoubleFill primary brush
    /// </summary>
    private Brush __doubleFillBrush1;
    public Brush DoubleFillBrush1 => __doubleFillBrush1;

    /// <summary>
    /// Color for the secondary fill brush
    /// </summary>
    private Color __doubleFillColor2;
    /// <summary>
    /// Set together with DoubleFillColor1 from a single PairColor setting; it has no settings key
    /// of its own.
    /// </summary>
    public virtual Color DoubleFillColor2
    {
        get => __doubleFillColor2;
        set
        {
            if (__doubleFillColor2 == value)
                return;

            __doubleFillColor2 = value;
            __doubleFillBrush2?.Dispose();
            __doubleFillBrush2 = new SolidBrush(__doubleFillColor2);
        }
    }

    /// <summary>
    /// Brush for the DoubleFill secondary
    /// </summary>
    private Brush __doubleFillBrush2;
    public Brush DoubleFillBrush2 => __doubleFillBrush2;
    #endregion Properties

    /// <summary>
    /// Runs after the base constructor, so ColorAlpha and Color are read as the base left them. For
    /// example, alpha 50 and red give the same semi-transparent red for all three fills.
    /// </summary>
    public MultiFillableDataCacheTool()
    {
        // Single mode makes the single color item the visible one when settings are first shown.
        FillableMode = MultiFillableToolMode.Single;
        SingleFillColor = Color.FromArgb(ColorAlpha, Color);
        DoubleFillColor1 = Color.FromArgb(ColorAlpha, Color);
        DoubleFillColor2 = Color.FromArgb(ColorAlpha, Color);
    }

    /// <summary>
    /// The context version adds the mode selector with VisibilityMode.Hide. The two color items
    /// keep their visibility relations on FillableMode, so the item that matches the current mode
    /// is the one that applies.
    /// </summary>
    public override IList<SettingItem> ContextSettings
    {
        get
        {
            var settings = base.ContextSettings;
            // The current value uses the unlocalized description, while the options are localized.
            // Both carry the enum's integer value.
            settings.Add(new SettingItemSelectorLocalized(nameof(FillableMode),
                new SelectItem(FillableMode.GetDescription(), (int)FillableMode),
                new List<SelectItem> { 
                    new SelectItem(loc._(MultiFillableToolMode.None.GetDescription(), null, loc.ToolbarAndHotkeysTranslationKey), (int)MultiFillableToolMode.None), 
                    new SelectItem(loc._(MultiFillableToolMode.Single.GetDescription(), null, loc.ToolbarAndHotkeysTranslationKey), (int)MultiFillableToolMode.Single), 
                    new SelectItem(loc._(MultiFillableToolMode.Double.GetDescription(), null, loc.ToolbarAndHotkeysTranslationKey), (int)MultiFillableToolMode.Double) 
                })
            {
                Text = loc._(ChartLoc.MultiFillableMode, null, loc.ToolbarAndHotkeysTranslationKey),
                VisibilityMode = VisibilityMode.Hide
            });
            // Visible only while FillableMode holds the Single item's integer value.
            settings.Add(new SettingItemColor(nameof(SingleFillColor), SingleFillColor)
            {
                Text = loc._(ChartLoc.FillColor, null, loc.ToolbarAndHotkeysTranslationKey),
                ColorText = loc._(ChartLoc.FillColor, null, loc.ToolbarAndHotkeysTranslationKey),
                Relation = new SettingItemRelationVisibility(nameof(FillableMode), new SelectItem(loc._(MultiFillableToolMode.Single.GetDescription(), null, loc.ToolbarAndHotkeysTranslationKey), (int)MultiFillableToolMode.Single))
            });
            // Both double-fill colors travel in one PairColor item under the DoubleFillColor1 key.
            // The setters read them back from that same key.
            settings.Add(new SettingItemPairColor(nameof(DoubleFillColor1), new PairColor(DoubleFillColor1, DoubleFillColor2, loc._(ChartLoc.FirstColorText, null, loc.ToolbarAndHotkeysTranslationKey), loc._(ChartLoc.SecondColorText, null, loc.ToolbarAndHotkeysTranslationKey)))
            {
                Text = loc._(ChartLoc.FillColor, null, loc.ToolbarAndHotkeysTranslationKey),
                Relation = new SettingItemRelationVisibility(nameof(FillableMode), new SelectItem(loc._(MultiFillableToolMode.Double.GetDescription(), null, loc.ToolbarAndHotkeysTranslationKey), (int)MultiFillableToolMode.Double))
            });
            return settings;
        }
        set
        {
            // The base list is applied first, then this class's keys, and SettingsChanged fires
            // only after all of them are assigned.
            base.ContextSettings = value;
            var settings = new SettingsHolder(value);

            // Each key is optional. A missing key leaves the current mode or color as it is.
            if (settings.TryGetValue(nameof(FillableMode), out var fillableModeField))
            {
                FillableMode = fillableModeField.GetValue<MultiFillableToolMode>();
            }

            if(settings.TryGetValue(nameof(SingleFillColor), out var fillableColor))
            {
                SingleFillColor = fillableColor.GetValue<Color>();
            }

            if (settings.TryGetValue(nameof(DoubleFillColor1), out var doubleFillColors))
            {
                // Both colors come from the one pair item. Because each setter checks for
                // equality, only a color that actually changed gets a new brush.
                PairColor pairColor = doubleFillColors.GetValue<PairColor>();
                DoubleFillColor1 = pairColor.Color1;
                DoubleFillColor2 = pairColor.Color2;
            }

            SettingsChanged();
        }
    }

    /// <summary>
    /// The dialog version builds the same three items as ContextSettings, with these differences:
    /// the selector is not hidden, each item takes an extra argument of 4, and all three sit in one
    /// separator group.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = base.Settings;
            // A single group instance is shared by all three items so they appear together under
            // the parameters heading.
            SettingItemSeparatorGroup settingItemSeparatorGroup = new(loc._(ChartLoc.ParametersText, null, loc.ToolbarAndHotkeysTranslationKey), 0);
            settings.Add(new SettingItemSelectorLocalized(nameof(FillableMode),
                new SelectItem(FillableMode.GetDescription(), (int)FillableMode),
                new List<SelectItem> { 
                    new SelectItem(loc._(MultiFillableToolMode.None.GetDescription(), null, loc.ToolbarAndHotkeysTranslationKey), (int)MultiFillableToolMode.None), 
                    new SelectItem(loc._(MultiFillableToolMode.Single.GetDescription(), null, loc.ToolbarAndHotkeysTranslationKey), (int)MultiFillableToolMode.Single), 
                    new SelectItem(loc._(MultiFillableToolMode.Double.GetDescription(), null, loc.ToolbarAndHotkeysTranslationKey), (int)MultiFillableToolMode.Double) 
                }, 4)
            {
                Text = loc._(ChartLoc.MultiFillableMode, null, loc.ToolbarAndHotkeysTranslationKey),
                SeparatorGroup = settingItemSeparatorGroup
            });
            settings.Add(new SettingItemColor(nameof(SingleFillColor), SingleFillColor, 4)
            {
                Text = loc._(ChartLoc.FillColor, null, loc.ToolbarAndHotkeysTranslationKey),
                ColorText = loc._(ChartLoc.FillColor, null, loc.ToolbarAndHotkeysTranslationKey),
                SeparatorGroup = settingItemSeparatorGroup,
                Relation = new SettingItemRelationVisibility(nameof(FillableMode), new SelectItem(loc._(MultiFillableToolMode.Single.GetDescription(), null, loc.ToolbarAndHotkeysTranslationKey), (int)MultiFillableToolMode.Single))
            });
            settings.Add(new SettingItemPairColor(nameof(DoubleFillColor1), new PairColor(DoubleFillColor1, DoubleFillColor2, loc._(ChartLoc.FirstColorText, null, loc.ToolbarAndHotkeysTranslationKey), loc._(ChartLoc.SecondColorText, null, loc.ToolbarAndHotkeysTranslationKey)), 4)
            {
                Text = loc._(ChartLoc.FillColor, null, loc.ToolbarAndHotkeysTranslationKey),
                SeparatorGroup = settingItemSeparatorGroup,
                Relation = new SettingItemRelationVisibility(nameof(FillableMode), new SelectItem(loc._(MultiFillableToolMode.Double.GetDescription(), null, loc.ToolbarAndHotkeysTranslationKey), (int)MultiFillableToolMode.Double))
            });
            return settings;
        }
        set
        {
            // Mirrors the ContextSettings setter: the base first, then the optional mode, single
            // color and color pair, then one SettingsChanged call.
            base.Settings = value;
            var settings = new SettingsHolder(value);

            if (settings.TryGetValue(nameof(FillableMode), out var fillableModeField))
            {
                FillableMode = fillableModeField.GetValue<MultiFillableToolMode>();
            }

            if (settings.TryGetValue(nameof(SingleFillColor), out var fillableColor))
            {
                SingleFillColor = fillableColor.GetValue<Color>();
            }

            if (settings.TryGetValue(nameof(DoubleFillColor1), out var doubleFillColors))
            {
                PairColor pairColor = doubleFillColors.GetValue<PairColor>();
                DoubleFillColor1 = pairColor.Color1;
                DoubleFillColor2 = pairColor.Color2;
            }

            // Fires once for the whole assignment rather than once per changed property.
            SettingsChanged();
        }
    }
}
