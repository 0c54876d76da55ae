/*
 * Holds the settings and defaults for chart drawings: a two-point line with an optional text
 * label, and three Fibonacci tools with preset levels. The line tool's Settings getter appends its
 * own items to base.Settings under fixed names, and its setter reads the same names back. Each
 * item's key and value type must therefore match between the two. The Fibonacci tools swap in
 * seven levels and create level objects of the IxvevioFibonacciLevelOptions type. Their
 * constructors then cast each entry of levelsOptions to that type to set its extension line. The
 * move-down tool differs from move-up only in IsReversed.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;


/// <summary>
/// Line drawing of type Line with optional left and right rays, a ray style, and a label whose
/// text, format, alignment, font and colours come from the settings list.
/// </summary>
public class LineDataCacheTool : DataCacheTool, ILineDrawing, IRotationStepDrawing
{
    public override DrawingType Type => DrawingType.Line;

    /// <summary>
    /// Only the Settings setter changes this after construction; the constructor sets it to true.
    /// </summary>
    public bool ShowLabel { get; private set; }
    /// <summary>
    /// Stays null until a settings list holding a CustomText item is applied.
    /// </summary>
    public string CustomText { get; private set; }
    public enum DataFormat
    {
        None,
        Degree
    }

    public enum LineLabelPosition
    {
        TopLeft,
        TopCenter,
        TopRight,
        MiddleLeft,
        MiddleCenter,
        MiddleRight,
        BottomLeft,
        BottomCenter,
        BottomRight
    }

    /// <summary>
    /// Public field whose name, through nameof, is the setting key in both the getter and the
    /// setter, so renaming it changes that key. It defaults to Degree.
    /// </summary>
    public DataFormat dataFormat = DataFormat.Degree;
    /// <summary>
    /// Starts at TopLeft, the enum's first member, until settings change it.
    /// </summary>
    public LineLabelPosition CustomTextLabelAlignment { get; set; }
    /// <summary>
    /// Two points match MinPointsCount; FloatingLeft is one of the four positions the Position
    /// selector offers, so the selector can find the current value.
    /// </summary>
    public LineDataCacheTool() : base()
    {
        BilletPosition = DrawingBilletPosition.FloatingLeft;
        ShowLabel = true;
        InitPoints(2);
        InitBlock();
    
    }

    /// <summary>
    /// Only calls the base, so overriding it here adds no line-specific setup.
    /// </summary>
    protected override void InitBlock()
    {
        base.InitBlock();
    }

    public override int MinPointsCount => 2;

	/// <summary>
	/// Each get builds a new list by appending to whatever base.Settings returns, so callers can
	/// change the result without affecting the drawing until they assign it back.
	/// </summary>
	public override IList<SettingItem> Settings
	{
		get
		{
			IList<SettingItem> settings = base.Settings;

            // The left-ray box is checked for LeftRay or DoubleRay. For DoubleRay both boxes are
            // checked. The setter turns the two booleans back into a RayType.
            settings.Add(new SettingItemBoolean(nameof(StringResources.LeftRay), RayType == DrawingRayType.LeftRay || RayType == DrawingRayType.DoubleRay, 4)
            {
                Text = loc._(nameof(StringResources.LeftRay))
            });
            settings.Add(new SettingItemBoolean(nameof(StringResources.RightRay), RayType == DrawingRayType.RightRay || RayType == DrawingRayType.DoubleRay, 5)
            {
                Text = loc._(nameof(StringResources.RightRay))
            });
            // Only the line style is editable here; the setter reads back just LineStyle from the
            // LineOptions value.
            settings.Add(new SettingItemLineOptions(nameof(StyleRay), new LineOptions
            {
                WithCheckBox = false,
                WithColor = false,
                WithNumeric = false,
                LineStyle = StyleRay,
            }, 6)
            {
                Text = loc._(nameof(StyleRay))
            });

            // Label
            SettingItemSeparatorGroup label = new(StringResources.Label);

            settings.Add(new SettingItemBooleanSwitcher(nameof(ShowLabel), ShowLabel)
            {
                Text = loc._(StringResources.Visible),
                SeparatorGroup = label
            });

            // Shared by several label items, which stay enabled only while ShowLabel is true.
            var LabelRelationborder = new SettingItemRelationEnability(nameof(ShowLabel), new object[] { true });

            // Item values are the DataFormat members cast to int; the setter casts the chosen
            // SelectItem value back to DataFormat.
            List<SelectItem> labelFormatItems = [
                new SelectItem(loc._(StringResources.NO), (int)DataFormat.None),
                new SelectItem(loc._(StringResources.Degree), (int)DataFormat.Degree)
                ];

            // GetItemByValue picks the item matching the current format so the selector opens on
            // it.
            settings.Add(new SettingItemSelectorLocalized(nameof(dataFormat), labelFormatItems.GetItemByValue((int)dataFormat), labelFormatItems, 7)
            {
                Text = loc._(StringResources.Format),
                SeparatorGroup = label,
                Relation = LabelRelationborder
            });

            var itemsPositions = new List<SelectItem>
            {
                new SelectItem(loc._(StringResources.Left), (int)DrawingBilletPosition.FixedLeft),
                new SelectItem(loc._(StringResources.Right), (int)DrawingBilletPosition.FixedRight),
                new SelectItem(loc._(StringResources.FloatingLeft), (int)DrawingBilletPosition.FloatingLeft),
                new SelectItem(loc._(StringResources.FloatingRight), (int)DrawingBilletPosition.FloatingRight)
            };

            // Position requires both conditions (And): ShowLabel true and dataFormat in the list
            // of items whose value is not None, which here is only the Degree item. For example, a
            // shown label with format None leaves Position disabled.
            settings.Add(new SettingItemSelectorLocalized(nameof(BilletPosition), itemsPositions.GetItemByValue((int)BilletPosition),
                itemsPositions, 8)
            {
                Text = loc._(StringResources.Position),
                SeparatorGroup = label,
                Relation = new SettingItemRelationEnability(new Dictionary<string, IEnumerable<object>>
                {
                    [nameof(ShowLabel)] = new object[] { true },
                    [nameof(dataFormat)] = labelFormatItems.Where(x => (int)x.Value != (int)LineDataCacheTool.DataFormat.None).ToArray()

                })
                {
                    MultipleRelationCondition = MultipleRelationCondition.And
                }
            });

            // Multi-line custom label text, editable only while the label is shown.
            settings.Add(new SettingItemBigTextArea(nameof(CustomText), CustomText, 30)
            {
                Text = loc._(StringResources.CustomLabel),
                SeparatorGroup = label,
                Relation = LabelRelationborder
            });

            var itemsCustomPositions = new List<SelectItem>
            {
                new SelectItem(loc._(StringResources.TopLeft), (int)LineLabelPosition.TopLeft),
                new SelectItem(loc._(StringResources.TopCenter), (int)LineLabelPosition.TopCenter),
                new SelectItem(loc._(StringResources.TopRight), (int)LineLabelPosition.TopRight),
                new SelectItem(loc._(StringResources.MiddleLeft), (int)LineLabelPosition.MiddleLeft),

                new SelectItem(loc._(StringResources.MiddleCenter), (int)LineLabelPosition.MiddleCenter),
                new SelectItem(loc._(StringResources.MiddleRight), (int)LineLabelPosition.MiddleRight),
                new SelectItem(loc._(StringResources.BottomLeft), (int)LineLabelPosition.BottomLeft),
                new SelectItem(loc._(StringResources.BottomCenter), (int)LineLabelPosition.BottomCenter),
                new SelectItem(loc._(StringResources.BottomRight), (int)LineLabelPosition.BottomRight)
            };

            // GetItemByValue selects the entry for the current alignment, TopLeft by default.
            settings.Add(new SettingItemSelectorLocalized(nameof(CustomTextLabelAlignment), itemsCustomPositions.GetItemByValue((int)CustomTextLabelAlignment),
                itemsCustomPositions, 31)
            {
                Text = loc._(StringResources.CustomTextLabelAlignment),
                SeparatorGroup = label,
                Relation = LabelRelationborder
            });

            settings.Add(new SettingItemFont(nameof(Font), Font, 31)
            {
                Text = loc._(StringResources.FontLabel),
                SeparatorGroup = label,
                Relation = LabelRelationborder
            });

            // One item carries two colours under the FontColor key: the text colour first and the
            // billet background second, matching the setter's Color1 and Color2.
            settings.Add(new SettingItemPairColor(nameof(FontColor), new(FontColor, BilletColor, loc._(StringResources.Text), loc._(StringResources.Background)), 32)
            {
                Text = loc._(StringResources.FontAndBackground),
                SeparatorGroup = label,
                Relation = LabelRelationborder
            });


            return settings;
        }

		// Applies base settings first, then each known key. A key missing from the list leaves
		// that property unchanged. Each cast assumes the value type the getter created; any other
		// type throws InvalidCastException.
		set
		{
			base.Settings = value;

            Dictionary<string, SettingItem> settingsHolder = new SettingsHolder(value);

            if (settingsHolder.TryGetValue(nameof(StyleRay), out SettingItem item))
            {
                StyleRay = ((LineOptions)item.Value).LineStyle;
            }
            // Matches a key equal to the FontLabel resource text. If the list also holds a key
            // named Font, the later lookup overwrites this value.
            if (settingsHolder.TryGetValue(StringResources.FontLabel, out item))
            {
                Font = (Font)item.Value;
            }

            // Works out RayType from the LeftRay and RightRay items in the whole list, passing the
            // current RayType in as well.
            RayType = DataCacheTool.GetRayType(value, RayType);

            if (settingsHolder.TryGetValue(nameof(Font), out item))
            {
                Font = (Font)item.Value;
            }
            if (settingsHolder.TryGetValue(nameof(BilletPosition), out item))
            {
                // The selector value is the int form of DrawingBilletPosition, cast straight back
                // to the enum.
                BilletPosition = (DrawingBilletPosition)((SelectItem)item.Value).Value;
            }

            if (settingsHolder.TryGetValue(nameof(dataFormat), out item))
            {
                dataFormat = (DataFormat)((SelectItem)item.Value).Value;
            }

            if (settingsHolder.TryGetValue(nameof(FontColor), out item))
            {
                var pairColor = (PairColor)item.Value;
                FontColor = pairColor.Color1;
                BilletColor = pairColor.Color2;
            }
            if (settingsHolder.TryGetValue(nameof(ShowLabel), out item))
            {
                ShowLabel = (bool)item.Value;
            }
            if (settingsHolder.TryGetValue(nameof(CustomText), out item))
            {
                CustomText = (string)item.Value;
            }
            if (settingsHolder.TryGetValue(nameof(CustomTextLabelAlignment), out item))
            {
                // The alignment selector stores the int form of LineLabelPosition, so it casts
                // back the same way as the position.
                CustomTextLabelAlignment = (LineLabelPosition)((SelectItem)item.Value).Value;
            }
        }
	}
}

/// <summary>
/// Four-point retracement with seven levels shown as percentages. Extension lines are configured
/// per level rather than through one shared toggle.
/// </summary>
public class IxvevioFibonacciRetracementMoveUpDataCacheTool : FibonacciRetracementDataCacheTool
{
    public override DrawingType Type => DrawingType.IxvevioFibonacciRetracementMoveUp;

    /// <summary>
    /// The constructor indexes levelsOptions up to entry 6, so it needs at least seven level
    /// options.
    /// </summary>
    protected override double[] FibonacciLevels => [
        0D, 61.8, 78.6, 129, 229, 329, 429
    ];

    public IxvevioFibonacciRetracementMoveUpDataCacheTool() : base()
    {
        // Four points match both MinPointsCount and MaxPointsCount.
        InitPoints(4);
        IsReversed = false;

        ((IxvevioFibonacciLevelOptions)levelsOptions[0]).ShowExtension = false;

        // One border colour goes to every level's extension line.
        var color = System.Drawing.Color.FromArgb(110, 222, 250);

        displayVariants = DataDisplayVariants.Percent;

        // After colouring all extensions, levels 0 and 2 hide theirs and levels 1, 3, 4, 5 and 6
        // show one. For levels 3 to 6 each extension sits 32.8 above its level, e.g. 129 + 32.8 =
        // 161.8 and 429 + 32.8 = 461.8. Level 61.8 pairs with 67.
        for (int i = 0; i < levelsOptions.Length; i++)
        {
            ((IxvevioFibonacciLevelOptions)levelsOptions[i]).ExtensionBorderColor = color;
        }
        ((IxvevioFibonacciLevelOptions)levelsOptions[1]).ShowExtension = true;
        ((IxvevioFibonacciLevelOptions)levelsOptions[1]).ExtensionLevel = 67;
        ((IxvevioFibonacciLevelOptions)levelsOptions[1]).ExtensionLabel = FibonacciVaribales.FIB_67;

        ((IxvevioFibonacciLevelOptions)levelsOptions[2]).ShowExtension = false;

        ((IxvevioFibonacciLevelOptions)levelsOptions[3]).ShowExtension = true;
        ((IxvevioFibonacciLevelOptions)levelsOptions[3]).ExtensionLevel = 161.8;
        ((IxvevioFibonacciLevelOptions)levelsOptions[3]).ExtensionLabel = FibonacciVaribales.FIB_1618;
        ((IxvevioFibonacciLevelOptions)levelsOptions[4]).ShowExtension = true;
        ((IxvevioFibonacciLevelOptions)levelsOptions[4]).ExtensionLevel = 261.8;
        ((IxvevioFibonacciLevelOptions)levelsOptions[4]).ExtensionLabel = FibonacciVaribales.FIB_2618;
        ((IxvevioFibonacciLevelOptions)levelsOptions[5]).ShowExtension = true;
        ((IxvevioFibonacciLevelOptions)levelsOptions[5]).ExtensionLevel = 361.8;
        ((IxvevioFibonacciLevelOptions)levelsOptions[5]).ExtensionLabel = FibonacciVaribales.FIB_3618;
        ((IxvevioFibonacciLevelOptions)levelsOptions[6]).ShowExtension = true;
        ((IxvevioFibonacciLevelOptions)levelsOptions[6]).ExtensionLevel = 461.8;
        ((IxvevioFibonacciLevelOptions)levelsOptions[6]).ExtensionLabel = FibonacciVaribales.FIB_4618;
    }

    public override int MinPointsCount => 4;
    public override int MaxPointsCount => 4;

    /// <summary>
    /// Levels must be IxvevioFibonacciLevelOptions, because the constructor casts each entry to
    /// that type to set its extension.
    /// </summary>
    protected override FibonacciLevelOptions CreateLevel(double value)
    {
        return new IxvevioFibonacciLevelOptions(value);
    }

    /// <summary>
    /// Supplies the settings item type that edits these level options.
    /// </summary>
    protected override SettingItemFibonacciLevelOptions CreateFibonacciLevelsSettingItem(string name, List<FibonacciLevelOptions> items)
    {
        return new SettingItemIxvevioFibonacciLevelOptions(name, items);
    }

    /// <summary>
    /// The getter removes the shared extension-lines row if base.Settings has one, because each
    /// level sets its own extension. The setter passes the list straight to the base.
    /// </summary>
    public override IList<SettingItem> Settings
    {
        get
        {
            var settings = base.Settings;
            var extensionLinesRowSettingItem = settings.GetItemByName(FibonacciVaribales.showExtensionLines);
            if (extensionLinesRowSettingItem is not null)
            {
                settings.Remove(extensionLinesRowSettingItem);
            }
            return settings;
        }
        set
        {
            base.Settings = value;
        }
    }

}

/// <summary>
/// Reuses the full level and point setup from move-up and then sets IsReversed to true, which
/// overrides the false set in the base constructor.
/// </summary>
public class IxvevioFibonacciRetracementMoveDownDataCacheTool : IxvevioFibonacciRetracementMoveUpDataCacheTool
{
    public override DrawingType Type => DrawingType.IxvevioFibonacciRetracementMoveDown;

    public IxvevioFibonacciRetracementMoveDownDataCacheTool() : base()
    {
        IsReversed = true;
    }
}

/// <summary>
/// Price-extension variant with the same seven levels and per-level extensions. It does not call
/// InitPoints or override the point counts, and it keeps the extension-lines settings row.
/// </summary>
public class IxvevioFibonacciPriceExtensionDataCacheTool : FibonacciPriceExpansionDataCacheTool
{
    public override DrawingType Type => DrawingType.IxvevioFibonacciPriceExtension;
    protected override double[] FibonacciLevels =>
    [
        0D, 61.8, 78.6, 129, 229, 329, 429
    ];

    /// <summary>
    /// Makes the same per-level casts and settings as the retracement tool, so CreateLevel must
    /// return IxvevioFibonacciLevelOptions.
    /// </summary>
    public IxvevioFibonacciPriceExtensionDataCacheTool() : base()
    {
        ((IxvevioFibonacciLevelOptions)levelsOptions[0]).ShowExtension = false;

        // All extension borders share this colour. Then levels 0 and 2 hide their extensions and
        // levels 1 and 3 to 6 show theirs at 67, 161.8, 261.8, 361.8 and 461.8.
        var color = System.Drawing.Color.FromArgb(110, 222, 250);

        for (int i = 0; i < levelsOptions.Length; i++)
        {
            ((IxvevioFibonacciLevelOptions)levelsOptions[i]).ExtensionBorderColor = color;
        }

        displayVariants = DataDisplayVariants.Percent;

        ((IxvevioFibonacciLevelOptions)levelsOptions[1]).ShowExtension = true;
        ((IxvevioFibonacciLevelOptions)levelsOptions[1]).ExtensionLevel = 67;
        ((IxvevioFibonacciLevelOptions)levelsOptions[1]).ExtensionLabel = FibonacciVaribales.FIB_67;

        ((IxvevioFibonacciLevelOptions)levelsOptions[2]).ShowExtension = false;

        ((IxvevioFibonacciLevelOptions)levelsOptions[3]).ShowExtension = true;
        ((IxvevioFibonacciLevelOptions)levelsOptions[3]).ExtensionLevel = 161.8;
        ((IxvevioFibonacciLevelOptions)levelsOptions[3]).ExtensionLabel = FibonacciVaribales.FIB_1618;
        ((IxvevioFibonacciLevelOptions)levelsOptions[4]).ShowExtension = true;
        ((IxvevioFibonacciLevelOptions)levelsOptions[4]).ExtensionLevel = 261.8;
        ((IxvevioFibonacciLevelOptions)levelsOptions[4]).ExtensionLabel = FibonacciVaribales.FIB_2618;
        ((IxvevioFibonacciLevelOptions)levelsOptions[5]).ShowExtension = true;
        ((IxvevioFibonacciLevelOptions)levelsOptions[5]).ExtensionLevel = 361.8;
        ((IxvevioFibonacciLevelOptions)levelsOptions[5]).ExtensionLabel = FibonacciVaribales.FIB_3618;
        ((IxvevioFibonacciLevelOptions)levelsOptions[6]).ShowExtension = true;
        ((IxvevioFibonacciLevelOptions)levelsOptions[6]).ExtensionLevel = 461.8;
        ((IxvevioFibonacciLevelOptions)levelsOptions[6]).ExtensionLabel = FibonacciVaribales.FIB_4618;
    }

    /// <summary>
    /// Levels must be IxvevioFibonacciLevelOptions, because the constructor casts each entry to
    /// that type to set its extension.
    /// </summary>
    protected override FibonacciLevelOptions CreateLevel(double value)
    {
        return new IxvevioFibonacciLevelOptions(value);
    }

    /// <summary>
    /// Supplies the settings item type that edits the extension-aware level options.
    /// </summary>
    protected override SettingItemFibonacciLevelOptions CreateFibonacciLevelsSettingItem(string name, List<FibonacciLevelOptions> items)
    {
        return new SettingItemIxvevioFibonacciLevelOptions(name, items);
    }
}
