/*
 * Exposes the chart's mouse-wheel preferences as a static list of setting items and writes edited
 * items back into values reached through Utils, alongside a few instance properties and a helper
 * that re-adds indicators. The getter first builds two option lists, one of wheel actions and one
 * of scroll types. It then emits, for each of four modifier combinations (none, CTRL, SHIFT,
 * SHIFT+CTRL), an action selector followed by a scroll-type selector and integer fields for
 * percent, bar count and price-scroll percent, each tied to the selectors by visibility relations.
 * The setter looks up those same names in a SettingsHolder, so a name changed in one half must be
 * changed in the other. Both halves are static, so no chart instance takes part in reading or
 * storing these values.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;

namespace TradingPlatform.PresentationLayer.Renderers.Chart;

public partial class Chart : ChartBase, ICustomizable, IScrollableChart, ICrosshairable, IMvcView<ModelDataType>, IChart
{
    /// <summary>
    /// Each read builds new SettingItem objects whose initial values are the current Utils values,
    /// so callers get a snapshot and must assign the edited list back through the setter for
    /// changes to take effect.
    /// </summary>
    public static IList<SettingItem> StaticSettings
    {
        get
        {
            // Wheel-action options, shared by all four modifier selectors. Each item's value is
            // the enum cast to int and its Text is the enum description passed through loc._ with
            // the Utils prefix.
            var mouseWheelActions = new List<SelectItem>();
            // Later code picks entries with mouseWheelActions[(int)ChartMouseWheelAction.X], which
            // reads by list position. That lookup returns the intended item only while each enum
            // member's integer value equals its position here, so the order of these Add calls has
            // to follow the enum values.
            mouseWheelActions.Add(new SelectItem(ChartMouseWheelAction.Scroll.ToString(), (int)ChartMouseWheelAction.Scroll)
            {
                Text = loc._(ChartMouseWheelAction.Scroll.GetDescription(), prefix: nameof(Utils))
            });
            mouseWheelActions.Add(new SelectItem(ChartMouseWheelAction.Zoom.ToString(), (int)ChartMouseWheelAction.Zoom)
            {
                Text = loc._(ChartMouseWheelAction.Zoom.GetDescription(), prefix: nameof(Utils))
            });
            mouseWheelActions.Add(new SelectItem(ChartMouseWheelAction.ZoomToCursor.ToString(), (int)ChartMouseWheelAction.ZoomToCursor)
            {
                Text = loc._(ChartMouseWheelAction.ZoomToCursor.GetDescription(), prefix: nameof(Utils))
            });
            mouseWheelActions.Add(new SelectItem(ChartMouseWheelAction.PriceZoom.ToString(), (int)ChartMouseWheelAction.PriceZoom)
            {
                Text = loc._(ChartMouseWheelAction.PriceZoom.GetDescription(), prefix: nameof(Utils))
            });
            mouseWheelActions.Add(new SelectItem(ChartMouseWheelAction.PriceScroll.ToString(), (int)ChartMouseWheelAction.PriceScroll)
            {
                Text = loc._(ChartMouseWheelAction.PriceScroll.GetDescription(), prefix: nameof(Utils))
            });
            // None is added last, so by the positional rule above its integer value must be 5, one
            // past PriceScroll.
            mouseWheelActions.Add(new SelectItem(ChartMouseWheelAction.None.ToString(), (int)ChartMouseWheelAction.None)
            {
                Text = loc._(ChartMouseWheelAction.None.GetDescription(), prefix: nameof(Utils))
            });

            // Scroll-type options. They are indexed by (int)ChartMouseScrollActionType later on,
            // so Percent and Bar must keep positions matching their enum values, just like the
            // wheel-action list.
            var scrollTypes = new List<SelectItem>();
            scrollTypes.Add(new SelectItem(ChartMouseScrollActionType.Percent.ToString(), (int)ChartMouseScrollActionType.Percent)
            {
                Text = loc._(ChartMouseScrollActionType.Percent.GetDescription(), prefix: nameof(Utils))
            });
            scrollTypes.Add(new SelectItem(ChartMouseScrollActionType.Bar.ToString(), (int)ChartMouseScrollActionType.Bar)
            {
                Text = loc._(ChartMouseScrollActionType.Bar.GetDescription(), prefix: nameof(Utils))
            });

            // Visibility condition that matches only when the plain wheel selector holds the
            // Scroll item. The same object is reused by the scroll-type selector and both of its
            // number fields, so all three depend on that one setting.
            var on = new SettingItemRelationVisibility(nameof(Utils.ChartMouseWheelAction),
                new object[] { mouseWheelActions[(int)ChartMouseWheelAction.Scroll] });

            // The CTRL, SHIFT and SHIFT+CTRL conditions below follow the same pattern, each keyed
            // to its own modifier selector and to the same Scroll item.
            var onCTRL = new SettingItemRelationVisibility(nameof(Utils.ChartMouseWheelActionCTRL),
                new object[] { mouseWheelActions[(int)ChartMouseWheelAction.Scroll] });

            var onShift = new SettingItemRelationVisibility(nameof(Utils.ChartMouseWheelActionShift),
                new object[] { mouseWheelActions[(int)ChartMouseWheelAction.Scroll] });

            var onShiftCtrl = new SettingItemRelationVisibility(nameof(Utils.ChartMouseWheelActionShiftCtrl),
                new object[] { mouseWheelActions[(int)ChartMouseWheelAction.Scroll] });

            // A single separator group object is assigned to every item, which places all mouse
            // settings in the same "Mouse" group.
            var sepGrp = new SettingItemSeparatorGroup("Mouse", 1);

            #region Create list of 'StaticSettings'

            // Items are appended in display order. SortIndex values are set explicitly and several
            // of them repeat, so the ordering between items with equal indexes rests on whatever
            // the settings UI does with ties.
            var sets = new List<SettingItem>();

            // The selected item comes from GetItemByValue applied to the current action cast to
            // int, so the value shown in the selector is taken from the stored Utils value rather
            // than a fixed default.
            sets.Add(new SettingItemSelectorLocalized(
                    nameof(Utils.ChartMouseWheelAction),
                    mouseWheelActions.GetItemByValue<int>((int)Utils.ChartMouseWheelAction),
                    mouseWheelActions)
                    {
                        Text = loc._("Zoom/Scroll", prefix: nameof(Utils)),
                        SortIndex = 24,
                        SeparatorGroup = sepGrp
                    });

            // Scroll-type selector for the plain wheel. It depends on 'on', so it matters only
            // when the wheel action is Scroll.
            sets.Add(new SettingItemSelectorLocalized(
                nameof(Utils.ChartMouseWheelActionScrollType),
                scrollTypes.GetItemByValue<int>((int)Utils.ChartMouseWheelActionScrollType),
                scrollTypes)
                {
                    Text = loc._("Scroll Type", prefix: nameof(Utils)),
                    SortIndex = 25,
                    Relation = on,
                    SeparatorGroup = sepGrp
                });

            // Percent step used when scrolling by percent, limited to 1..1000. Its
            // MultipleRelation joins two conditions: the wheel action is Scroll and the scroll
            // type is Percent. With action Scroll and type Bar this field is hidden and the
            // bar-count field below is shown instead.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionScrollPercent),
                Utils.ChartMouseWheelActionScrollPercent)
            {
                Text = loc._("Percent", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 1000,
                SortIndex = 26,
                Relation = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    on,
                    new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelActionScrollType),
                        new object[]{ scrollTypes[(int)ChartMouseScrollActionType.Percent] })
                }),
                SeparatorGroup = sepGrp
            });

            // Bar-count step, limited to 1..999999, with the same two-part condition as the
            // percent field except that it requires the Bar scroll type.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionScrollBarsCount),
                Utils.ChartMouseWheelActionScrollBarsCount)
            {
                Text = loc._("Bar Count", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 999999,
                SortIndex = 27,
                Relation = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    on,
                    new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelActionScrollType),
                        new object[]{ scrollTypes[(int)ChartMouseScrollActionType.Bar] })
                }),
                SeparatorGroup = sepGrp
            });

            // Price-scroll percent, limited to 1..100 rather than 1..1000. It uses only one
            // condition, the wheel action being PriceScroll, because the scroll type has no
            // bearing on price scrolling.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionPriceScrollPercent),
                Utils.ChartMouseWheelActionPriceScrollPercent)
            {
                Text = loc._("Percent", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 100,
                SortIndex = 26,
                Relation = new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelAction),
                        new object[]{ mouseWheelActions[(int)ChartMouseWheelAction.PriceScroll] }),
                SeparatorGroup = sepGrp
            });

            // CTRL variant of the action selector. It uses the same option list, so any of the six
            // actions, including None, can be bound to CTRL plus wheel.
            sets.Add(new SettingItemSelectorLocalized(
                nameof(Utils.ChartMouseWheelActionCTRL),
                mouseWheelActions.GetItemByValue<int>((int)Utils.ChartMouseWheelActionCTRL),
                mouseWheelActions)
            {
                Text = loc._("Zoom/Scroll + CTRL", prefix: nameof(Utils)),
                SortIndex = 28,
                SeparatorGroup = sepGrp
            });

            // Scroll type for CTRL plus wheel. It is tied to onCTRL, so only the CTRL action
            // decides whether it is relevant and the plain wheel action has no effect on it.
            sets.Add(new SettingItemSelectorLocalized(
                nameof(Utils.ChartMouseWheelActionCTRLScrollType),
                scrollTypes.GetItemByValue<int>((int)Utils.ChartMouseWheelActionCTRLScrollType),
                scrollTypes)
            {
                Text = loc._("Scroll Type", prefix: nameof(Utils)),
                SortIndex = 29,
                Relation = onCTRL,
                SeparatorGroup = sepGrp
            });

            // CTRL percent step, 1..1000, used when the CTRL action is Scroll and the CTRL scroll
            // type is Percent.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionCTRLScrollPercent),
                Utils.ChartMouseWheelActionCTRLScrollPercent)
            {
                Text = loc._("Percent", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 1000,
                SortIndex = 30,
                Relation = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    onCTRL,
                    new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelActionCTRLScrollType),
                        new object[]{ scrollTypes[(int)ChartMouseScrollActionType.Percent] })
                }),
                SeparatorGroup = sepGrp
            });

            // The name here is ChartMouseWheelActionCTRLScrollBarCount, singular, while the other
            // modifiers use ...BarsCount. The setter uses the same singular name, so the two
            // halves match each other and the name must not be aligned with the others in only one
            // place.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionCTRLScrollBarCount),
                Utils.ChartMouseWheelActionCTRLScrollBarCount)
            {
                Text = loc._("Bar Count", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 999999,
                SortIndex = 31,
                Relation = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    onCTRL,
                    new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelActionCTRLScrollType),
                        new object[]{ scrollTypes[(int)ChartMouseScrollActionType.Bar] })
                }),
                SeparatorGroup = sepGrp
            });

            // CTRL price-scroll percent, 1..100, tied to the CTRL selector holding PriceScroll.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionCTRLPriceScrollPercent),
                Utils.ChartMouseWheelActionCTRLPriceScrollPercent)
            {
                Text = loc._("Percent", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 100,
                SortIndex = 30,
                Relation = new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelActionCTRL),
                        new object[]{ mouseWheelActions[(int)ChartMouseWheelAction.PriceScroll] }),
                SeparatorGroup = sepGrp
            });

            // SHIFT variant of the action selector, built from the same option list and set up the
            // same way as the CTRL one.
            sets.Add(new SettingItemSelectorLocalized(
                    nameof(Utils.ChartMouseWheelActionShift),
                    mouseWheelActions.GetItemByValue<int>((int)Utils.ChartMouseWheelActionShift),
                    mouseWheelActions)
            {
                Text = loc._("Zoom/Scroll + SHIFT", prefix: nameof(Utils)),
                SortIndex = 32,
                SeparatorGroup = sepGrp
            });

            // Scroll type for SHIFT plus wheel, relevant only while the SHIFT action is Scroll.
            sets.Add(new SettingItemSelectorLocalized(
                nameof(Utils.ChartMouseWheelActionShiftScrollType),
                scrollTypes.GetItemByValue<int>((int)Utils.ChartMouseWheelActionShiftScrollType),
                scrollTypes)
            {
                Text = loc._("Scroll Type", prefix: nameof(Utils)),
                SortIndex = 33,
                Relation = onShift,
                SeparatorGroup = sepGrp
            });

            // SHIFT percent step, 1..1000, requiring both the SHIFT Scroll action and the Percent
            // scroll type.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionShiftScrollPercent),
                Utils.ChartMouseWheelActionShiftScrollPercent)
            {
                Text = loc._("Percent", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 1000,
                SortIndex = 34,
                Relation = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    onShift,
                    new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelActionShiftScrollType),
                        new object[]{ scrollTypes[(int)ChartMouseScrollActionType.Percent] })
                }),
                SeparatorGroup = sepGrp
            });

            // SHIFT bar-count step, 1..999999, requiring both the SHIFT Scroll action and the Bar
            // scroll type.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionShiftScrollBarsCount),
                Utils.ChartMouseWheelActionShiftScrollBarsCount)
            {
                Text = loc._("Bar Count", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 999999,
                SortIndex = 35,
                Relation = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    onShift,
                    new SettingItemRelationVisibility(nameof(Utils.ChartMouseWheelActionShiftScrollType),
                        new object[]{ scrollTypes[(int)ChartMouseScrollActionType.Bar] })
                }),
                SeparatorGroup = sepGrp
            });

            // SHIFT price-scroll percent, 1..100, depending only on the SHIFT selector holding
            // PriceScroll.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionShiftPriceScrollPercent),
                Utils.ChartMouseWheelActionShiftPriceScrollPercent)
            {
                Text = loc._("Percent", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 100,
                SortIndex = 34,
                Relation = new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelActionShift),
                        new object[]{ mouseWheelActions[(int)ChartMouseWheelAction.PriceScroll] }),
                SeparatorGroup = sepGrp
            });

            // SHIFT+CTRL action selector. This and every SHIFT+CTRL item that follows uses
            // SortIndex 35.
            sets.Add(new SettingItemSelectorLocalized(
                    nameof(Utils.ChartMouseWheelActionShiftCtrl),
                    mouseWheelActions.GetItemByValue<int>((int)Utils.ChartMouseWheelActionShiftCtrl),
                    mouseWheelActions)
            {
                Text = loc._("Zoom/Scroll + SHIFT + CTRL", prefix: nameof(Utils)),
                SortIndex = 35,
                SeparatorGroup = sepGrp
            });

            // Scroll type for SHIFT+CTRL plus wheel, relevant only while the SHIFT+CTRL action is
            // Scroll.
            sets.Add(new SettingItemSelectorLocalized(
                nameof(Utils.ChartMouseWheelActionShiftCtrlScrollType),
                scrollTypes.GetItemByValue<int>((int)Utils.ChartMouseWheelActionShiftCtrlScrollType),
                scrollTypes)
            {
                Text = loc._("Scroll Type", prefix: nameof(Utils)),
                SortIndex = 35,
                Relation = onShiftCtrl,
                SeparatorGroup = sepGrp
            });

            // SHIFT+CTRL percent step, 1..1000, shown for the Scroll action with the Percent
            // scroll type.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionShiftCtrlScrollPercent),
                Utils.ChartMouseWheelActionShiftCtrlScrollPercent)
            {
                Text = loc._("Percent", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 1000,
                SortIndex = 35,
                Relation = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    onShiftCtrl,
                    new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelActionShiftCtrlScrollType),
                        new object[]{ scrollTypes[(int)ChartMouseScrollActionType.Percent] })
                }),
                SeparatorGroup = sepGrp
            });

            // SHIFT+CTRL bar-count step, 1..999999, shown for the Scroll action with the Bar
            // scroll type.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionShiftCtrlScrollBarsCount),
                Utils.ChartMouseWheelActionShiftCtrlScrollBarsCount)
            {
                Text = loc._("Bar Count", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 999999,
                SortIndex = 35,
                Relation = new SettingItemMultipleRelation(new SettingItemRelation[]
                {
                    onShiftCtrl,
                    new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelActionShiftCtrlScrollType),
                        new object[]{ scrollTypes[(int)ChartMouseScrollActionType.Bar] })
                }),
                SeparatorGroup = sepGrp
            });

            // SHIFT+CTRL price-scroll percent, 1..100, depending only on the SHIFT+CTRL selector
            // holding PriceScroll.
            sets.Add(new SettingItemInteger(nameof(Utils.ChartMouseWheelActionShiftCtrlPriceScrollPercent),
                Utils.ChartMouseWheelActionShiftCtrlPriceScrollPercent)
            {
                Text = loc._("Percent", prefix: nameof(Utils)),
                Minimum = 1,
                Maximum = 100,
                SortIndex = 35,
                Relation = new SettingItemRelationVisibility(
                        nameof(Utils.ChartMouseWheelActionShiftCtrl),
                        new object[]{ mouseWheelActions[(int)ChartMouseWheelAction.PriceScroll] }),
                SeparatorGroup = sepGrp
            });

            // The result holds 20 items: for each of the four modifier combinations, one action
            // selector, one scroll-type selector and three integer fields.
            return sets;
            #endregion
        }

        // Each name is applied on its own. A name missing from the incoming list leaves its Utils
        // value unchanged, so a partial list updates only what it contains, and an empty list
        // changes nothing.
        set
        {
            // SettingsHolder wraps the incoming list so each value can be found by its setting
            // name through TryGetValue instead of by position.
            var settings = new SettingsHolder(value);

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelAction), out var parameter))
            {
                // Selector values arrive as SelectItem objects. The int held in SelectItem.Value
                // is cast back to the enum, so a stored 1 becomes whichever ChartMouseWheelAction
                // member has value 1. A value that is not a SelectItem fails the cast with
                // InvalidCastException.
                Utils.ChartMouseWheelAction = (ChartMouseWheelAction)((SelectItem)parameter.Value).Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionScrollType), out parameter))
            {
                Utils.ChartMouseWheelActionScrollType = (ChartMouseScrollActionType)((SelectItem)parameter.Value).Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionScrollPercent), out parameter))
            {
                // Integer settings are unboxed with (int), so the boxed value must be an int
                // exactly. A long or a string would throw InvalidCastException instead of being
                // converted. The Minimum and Maximum limits are not checked again here.
                Utils.ChartMouseWheelActionScrollPercent = (int)parameter.Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionScrollBarsCount), out parameter))
            {
                Utils.ChartMouseWheelActionScrollBarsCount = (int)parameter.Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionPriceScrollPercent), out parameter))
            {
                Utils.ChartMouseWheelActionPriceScrollPercent = (int)parameter.Value;
            }

            // The CTRL values are read in the same way as the plain ones. Every assignment is
            // independent of the others, so the order of the blocks does not affect the result.
            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionCTRL), out parameter))
            {
                Utils.ChartMouseWheelActionCTRL = (ChartMouseWheelAction)((SelectItem)parameter.Value).Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionCTRLScrollType), out parameter))
            {
                Utils.ChartMouseWheelActionCTRLScrollType = (ChartMouseScrollActionType)((SelectItem)parameter.Value).Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionCTRLScrollPercent), out parameter))
            {
                Utils.ChartMouseWheelActionCTRLScrollPercent = (int)parameter.Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionCTRLScrollBarCount), out parameter))
            {
                Utils.ChartMouseWheelActionCTRLScrollBarCount = (int)parameter.Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionCTRLPriceScrollPercent), out parameter))
            {
                Utils.ChartMouseWheelActionCTRLPriceScrollPercent = (int)parameter.Value;
            }

            // The SHIFT action is read before the SHIFT+CTRL action, and the remaining SHIFT and
            // SHIFT+CTRL values are read afterwards. The order differs from the getter but has no
            // effect, because nothing here reads a value back.
            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionShift), out parameter))
            {
                Utils.ChartMouseWheelActionShift = (ChartMouseWheelAction)((SelectItem)parameter.Value).Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionShiftCtrl), out parameter))
            {
                Utils.ChartMouseWheelActionShiftCtrl = (ChartMouseWheelAction)((SelectItem)parameter.Value).Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionShiftScrollType), out parameter))
            {
                Utils.ChartMouseWheelActionShiftScrollType = (ChartMouseScrollActionType)((SelectItem)parameter.Value).Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionShiftScrollPercent), out parameter))
            {
                Utils.ChartMouseWheelActionShiftScrollPercent = (int)parameter.Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionShiftScrollBarsCount), out parameter))
            {
                Utils.ChartMouseWheelActionShiftScrollBarsCount = (int)parameter.Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionShiftPriceScrollPercent), out parameter))
            {
                Utils.ChartMouseWheelActionShiftPriceScrollPercent = (int)parameter.Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionShiftCtrlScrollType), out parameter))
            {
                Utils.ChartMouseWheelActionShiftCtrlScrollType = (ChartMouseScrollActionType)((SelectItem)parameter.Value).Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionShiftCtrlScrollPercent), out parameter))
            {
                Utils.ChartMouseWheelActionShiftCtrlScrollPercent = (int)parameter.Value;
            }

            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionShiftCtrlPriceScrollPercent), out parameter))
            {
                Utils.ChartMouseWheelActionShiftCtrlPriceScrollPercent = (int)parameter.Value;
            }

            // The bar count is the last name read. If any earlier cast throws, every assignment
            // made before it stays in place and the ones after it are skipped.
            if (settings.TryGetValue(nameof(Utils.ChartMouseWheelActionShiftCtrlScrollBarsCount), out parameter))
            {
                Utils.ChartMouseWheelActionShiftCtrlScrollBarsCount = (int)parameter.Value;
            }
        }
    }

    /// <summary>
    /// Pass-through to the backing field 낒냠납, with no validation or change notification on set.
    /// </summary>
    public Color BottomColor
    {
        get => 낒냠납;
        set => 낒냠납 = value;
    }

    /// <summary>
    /// Pass-through to the backing field 낒냠낷. Like BottomColor, setting it only stores the value.
    /// </summary>
    public Color TopColor
    {
        get => 낒냠낷;
        set => 낒냠낷 = value;
    }

    /// <summary>
    /// Exposes the backing field 낒냠냂 directly, so reading and writing it has no side effects.
    /// </summary>
    public DrawingAvailability DefaultDrawingAvailability
    {
        get => 낒냠냂;
        set => 낒냠냂 = value;
    }

    /// <summary>
    /// For each entry returned by 냶 for the given settings, calls AddIndicator with that entry's
    /// Indicator and IndicatorRendererParameters and fixed flag values (false, true, true). Entries
    /// are added in the order 냶 yields them.
    /// </summary>
    private void AddIndicatorsFromSettings(SettingsHolder settings)
    {
        foreach (var s in 냶(settings))
        {
            AddIndicator(s.Indicator, false, s.IndicatorRendererParameters, true, true);
        }
    }
}
