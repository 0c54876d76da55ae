/*
 * Holds the state of a two-point rectangle drawing and converts it to and from the settings list
 * the user edits. Several property setters rebuild drawing objects as a side effect: the alignment
 * rebuilds a StringFormat, the inner text colour rebuilds a brush, and the middle line style and
 * the ray style rebuild two pens. The Settings getter extends the base list with ray toggles, a
 * ray style, a middle line, price label options and, while UseInnerTextSetting is on, inner text
 * options. The Settings setter reads the same keys back, applying the ray style before the middle
 * line so the middle line's ray pen picks up the new style. The constructor sets defaults through
 * those setters, so the derived brush, format and pens exist from construction.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

/// <summary>
/// MinPointsCount and MaxPointsCount are both 2, so the rectangle is placed with exactly two anchor
/// points.
/// </summary>
public class RectangleDataCacheTool : MultiFillableDataCacheTool
{
    /// <summary>
    /// Members take the implicit values 0, 1 and 2 in declaration order. The Settings selector
    /// stores these integers and casts them back, so reordering the members changes which stored
    /// choice maps to which position.
    /// </summary>
    public enum VerticalAlignment
    {
        Top,
        Inside,
        Bottom
    }

    private bool showPriceLabels;

    private bool showInnerText;

    private string innerRectText;

    private Font innerTextFont;

    private NativeAlignment innerTextAlignment;

    private StringFormat innerTextStringFormat;

    /// <summary>
    /// Unlike the other options, this is a plain field with no setter logic, so assigning it
    /// rebuilds nothing.
    /// </summary>
    public VerticalAlignment Position;

    private Color innerTextFontColor;

    private Brush innerTextFontBrush;

    /// <summary>
    /// Gates the inner text entries in both the Settings getter and setter; while it is false those
    /// keys are neither offered nor read.
    /// </summary>
    private bool useInnerTextSetting;

    private LineOptions middleLineStyle;

    private Pen middleLinePen;

    private Pen middleLinePenRay;

    public override DrawingType Type => DrawingType.Rectangle;

    public bool ShowPriceLabels
    {
        get
        {
            return showPriceLabels;
        }
        private set
        {
            showPriceLabels = value;
        }
    }

    public bool ShowInnerText
    {
        get
        {
            return showInnerText;
        }
        private set
        {
            showInnerText = value;
        }
    }

    public string InnerRectText
    {
        get
        {
            return innerRectText;
        }
        private set
        {
            innerRectText = value;
        }
    }

    public Font InnerTextFont
    {
        get
        {
            return innerTextFont;
        }
        private set
        {
            innerTextFont = value;
        }
    }

    public NativeAlignment InnerTextAlignment
    {
        get
        {
            return innerTextAlignment;
        }
        // Each assignment replaces InnerTextStringFormat: text is always centred vertically, and
        // the horizontal alignment comes from ToStringAlignment, e.g. Right gives Far.
        set
        {
            innerTextAlignment = value;
            InnerTextStringFormat = new StringFormat
            {
                LineAlignment = StringAlignment.Center,
                Alignment = ToStringAlignment(value)
            };
        }
    }

    public StringFormat InnerTextStringFormat
    {
        get
        {
            return innerTextStringFormat;
        }
        private set
        {
            innerTextStringFormat = value;
        }
    }

    public Color InnerTextFontColor
    {
        get
        {
            return innerTextFontColor;
        }
        // Setting the colour also creates a new SolidBrush, so InnerTextFontBrush always matches
        // the last colour assigned.
        set
        {
            innerTextFontColor = value;
            InnerTextFontBrush = new SolidBrush(innerTextFontColor);
        }
    }

    public Brush InnerTextFontBrush
    {
        get
        {
            return innerTextFontBrush;
        }
        private set
        {
            innerTextFontBrush = value;
        }
    }

    /// <summary>
    /// Protected, so a derived type can switch the inner text settings off after the constructor
    /// turns them on.
    /// </summary>
    protected bool UseInnerTextSetting
    {
        get
        {
            return useInnerTextSetting;
        }
        set
        {
            useInnerTextSetting = value;
        }
    }

    public LineOptions MiddleLineStyle
    {
        get
        {
            return middleLineStyle;
        }
        set
        {
            // A null value is ignored, leaving the previous style and both pens in place.
            if (value != null)
            {
                middleLineStyle = value;
                MiddleLinePen = Utils.ProcessPen(value);
                // The ray pen keeps this style's colour and width but takes its dash style from
                // the current StyleRay.
                MiddleLinePenRay = Utils.ProcessPen(value.Color, value.Width, StyleRay);
            }
        }
    }

    internal Pen MiddleLinePen
    {
        get
        {
            return middleLinePen;
        }
        private set
        {
            middleLinePen = value;
        }
    }

    internal Pen MiddleLinePenRay
    {
        get
        {
            return middleLinePenRay;
        }
        private set
        {
            middleLinePenRay = value;
        }
    }

    protected override LineStyle StyleRay
    {
        get
        {
            return base.StyleRay;
        }
        set
        {
            base.StyleRay = value;
            // middleLineStyle is null until the constructor assigns it, so the check skips
            // rebuilding the ray pen if the ray style changes before that.
            if (middleLineStyle != null)
            {
                MiddleLinePenRay = Utils.ProcessPen(middleLineStyle.Color, middleLineStyle.Width, value);
            }
        }
    }

    public override int MinPointsCount => 2;

    public override int MaxPointsCount => 2;

    public override IList<SettingItem> Settings
    {
        get
        {
            // Extends the base class's list rather than building a new one; SortIndex values place
            // the added items among the base ones.
            IList<SettingItem> list = base.Settings;

            // The two toggles are derived from RayType: DoubleRay sets both, LeftRay only the
            // first, RightRay only the second.
            list.Add(new SettingItemBoolean(g.qf.납넅(), RayType == DrawingRayType.LeftRay || RayType == DrawingRayType.DoubleRay)
            {
                Text = loc.@_(g.qf.납넅()),
                SortIndex = 3
            });
            list.Add(new SettingItemBoolean(g.qf.납냑(), RayType == DrawingRayType.RightRay || RayType == DrawingRayType.DoubleRay)
            {
                Text = loc.@_(g.qf.납냑()),
                SortIndex = 3
            });
            // Colour, width and checkbox are hidden, so this item carries only the ray's
            // LineStyle, which the setter reads back into StyleRay.
            list.Add(new SettingItemLineOptions(g.qf.낙냧(), new LineOptions
            {
                WithCheckBox = false,
                WithColor = false,
                WithNumeric = false,
                LineStyle = StyleRay
            })
            {
                Text = loc.@_(g.qf.낙냧()),
                SortIndex = 6
            });

            list.Add(new SettingItemLineOptions(g.qf.냮냛(), MiddleLineStyle)
            {
                Text = loc.@_(g.qf.냮낧()),
                SortIndex = 50
            });
            // Uses the same key as the price label checkbox below, tying the font and colour items
            // that reference it to that checkbox.
            SettingItemRelationEnability relation = new SettingItemRelationEnability(g.qf.냮냢(), true);
            SettingItemSeparatorGroup separatorGroup = new SettingItemSeparatorGroup(string.Empty)
            {
                SortIndex = 90
            };
            list.Add(new SettingItemBoolean(g.qf.냮냢(), ShowPriceLabels)
            {
                Text = loc.@_(g.qf.냮냙()),
                SortIndex = 100,
                SeparatorGroup = separatorGroup
            });
            list.Add(new SettingItemFont(g.qf.낙냇(), Font)
            {
                Text = loc.@_(g.qf.낒냵()),
                SortIndex = 110,
                Relation = relation,
                SeparatorGroup = separatorGroup
            });
            list.Add(new SettingItemPairColor(g.qf.낙넏(), new PairColor(FontColor, BilletColor, loc.@_(g.qf.냔()), loc.@_(g.qf.냦())))
            {
                Text = loc.@_(g.qf.낣냆()),
                SortIndex = 120,
                Relation = relation,
                SeparatorGroup = separatorGroup
            });
            // Every item in this block shares relation2, keyed like the ShowInnerText checkbox,
            // and the separator group sorted at 100.
            if (UseInnerTextSetting)
            {
                SettingItemRelationEnability relation2 = new SettingItemRelationEnability(g.qf.냮넅(), true);
                SettingItemSeparatorGroup separatorGroup2 = new SettingItemSeparatorGroup(string.Empty)
                {
                    SortIndex = 100
                };
                list.Add(new SettingItemBoolean(g.qf.냮넅(), ShowInnerText)
                {
                    Text = loc.@_(g.qf.냮냑()),
                    SortIndex = 130,
                    SeparatorGroup = separatorGroup2
                });
                list.Add(new SettingItemBigTextArea(g.qf.냮나(), InnerRectText)
                {
                    Text = loc.@_(g.qf.냔()),
                    SortIndex = 140,
                    Relation = relation2,
                    SeparatorGroup = separatorGroup2
                });
                list.Add(new SettingItemFont(g.qf.냮넍(), InnerTextFont)
                {
                    Text = loc.@_(g.qf.낒냵()),
                    SortIndex = 150,
                    Relation = relation2,
                    SeparatorGroup = separatorGroup2
                });
                list.Add(new SettingItemColor(g.qf.냮냅(), InnerTextFontColor)
                {
                    Text = loc.@_(g.qf.낭남()),
                    ColorText = loc.@_(g.qf.넌낡()),
                    SortIndex = 160,
                    Relation = relation2,
                    SeparatorGroup = separatorGroup2
                });
                list.Add(new SettingItemAlignment(g.qf.냮낞(), InnerTextAlignment)
                {
                    Text = loc.@_(g.qf.난넆()),
                    SortIndex = 170,
                    Relation = relation2,
                    SeparatorGroup = separatorGroup2
                });
                // Item values 0, 1 and 2 mirror the enum values, so (int)Position finds the
                // matching item; e.g. Inside gives 1, the second item.
                List<SelectItem> list2 = new List<SelectItem>
                {
                    new SelectItem(loc.@_(g.qf.냮낮()), 0),
                    new SelectItem(loc.@_(g.qf.냴낿()), 1),
                    new SelectItem(loc.@_(g.qf.냴낒()), 2)
                };
                list.Add(new SettingItemSelectorLocalized(g.qf.냴낭(), list2.GetItemByValue((int)Position), list2)
                {
                    Text = loc.@_(g.qf.낙냄()),
                    Relation = relation2,
                    SeparatorGroup = separatorGroup2,
                    SortIndex = 165
                });
            }
            return list;
        }
        set
        {
            // The base class applies its own settings first; later steps here, such as GetRayType,
            // take the RayType in effect after that step as the fallback.
            base.Settings = value;
            SettingsHolder settingHolder = new SettingsHolder(value);
            
            if (settingHolder.TryGetValue(g.qf.낙냧(), out SettingItem item))
            {
                LineOptions lineOptions = (LineOptions)item.Value;
                // Setting StyleRay here also refreshes the middle line's ray pen if a middle line
                // style exists.
                StyleRay = lineOptions.LineStyle;
            }

            RayType = DataCacheTool.GetRayType(value, RayType);
            if (settingHolder.TryGetValue(g.qf.냮냢(), out item))
            {
                ShowPriceLabels = (bool)item.Value;
            }

            if (settingHolder.TryGetValue(g.qf.낙냇(), out item))
            {
                Font = (Font)item.Value;
            }

            // Handled after StyleRay, so MiddleLinePenRay is built with the ray style just read; a
            // null value leaves the old style.
            if (settingHolder.TryGetValue(g.qf.냮냛(), out item))
            {
                MiddleLineStyle = (LineOptions)item.Value;
            }
            if (UseInnerTextSetting)
            {
                // Each inner text entry is applied only when its value has the expected type;
                // otherwise the current value stays.
                if (settingHolder.TryGetValue(g.qf.냮나(), out item) && item.Value is string innerRectText)
                {
                    InnerRectText = innerRectText;
                }
                if (settingHolder.TryGetValue(g.qf.냮넅(), out item) && item.Value is bool showInnerText)
                {
                    ShowInnerText = showInnerText;
                }
                if (settingHolder.TryGetValue(g.qf.냮넍(), out item) && item.Value is Font innerTextFont)
                {
                    InnerTextFont = innerTextFont;
                }
                if (settingHolder.TryGetValue(g.qf.냮냅(), out item) && item.Value is Color innerTextFontColor)
                {
                    InnerTextFontColor = innerTextFontColor;
                }
                if (settingHolder.TryGetValue(g.qf.냴낭(), out item))
                {
                    // The stored SelectItem's integer is cast straight to the enum, so 0, 1 and 2
                    // become Top, Inside and Bottom.
                    Position = (VerticalAlignment)((SelectItem)item.Value).Value;
                }
                if (settingHolder.TryGetValue(g.qf.냮낞(), out item) && item.Value is NativeAlignment innerTextAlignment)
                {
                    InnerTextAlignment = innerTextAlignment;
                }
            }
            if (settingHolder.TryGetValue(g.qf.낙넏(), out item))
            {
                // Color1 becomes FontColor and Color2 BilletColor, the same order in which the
                // getter builds the pair.
                PairColor pairColor = (PairColor)item.Value;
                FontColor = pairColor.Color1;
                BilletColor = pairColor.Color2;
            }
        }
    }

    /// <summary>
    /// Defaults are assigned through the property setters so the brush, StringFormat and pens they
    /// create exist straight after construction.
    /// </summary>
    public RectangleDataCacheTool()
    {
        UseInnerTextSetting = true;
        InnerRectText = string.Empty;
        InnerTextFont = new Font(g.qf.낒넏(), 12f, FontStyle.Regular, GraphicsUnit.Pixel);
        // Starts from the base drawing's Color; the setter builds InnerTextFontBrush from it.
        InnerTextFontColor = Color;
        InnerTextAlignment = NativeAlignment.Center;
        Position = VerticalAlignment.Inside;
        // The middle line starts with the drawing's own colour, width and line style; the setter
        // derives both pens, the ray pen using the current StyleRay.
        MiddleLineStyle = new LineOptions
        {
            Color = Color,
            Width = Width,
            Enabled = true,
            LineStyle = Style,
            WithCheckBox = true
        };
        InitPoints(8);
    }

    /// <summary>
    /// Left maps to Near and Right to Far; Center and any other value fall to the default, Center.
    /// </summary>
    private static StringAlignment ToStringAlignment(NativeAlignment alignment)
    {
        switch (alignment)
        {
        case NativeAlignment.Left:
            return StringAlignment.Near;
        case NativeAlignment.Right:
            return StringAlignment.Far;
        default:
            return StringAlignment.Center;
        }
    }
}
