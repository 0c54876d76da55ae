/*
 * Exposes the TPO chart's options as a list of SettingItem objects and reads such a list back. The
 * getter builds a fresh list on every call. It first creates option lists, separator groups and
 * relations, then adds one item per option seeded from the current property values, with the
 * volume profile's own settings nested as a single group. The setter takes a list, finds each item
 * by name and copies its value back into the matching properties. It skips names it cannot find
 * and, for most blocks, items of another type. A round trip works only while both sides agree on
 * item names, item types and the values inside each SelectItem.
 */
using System.Drawing;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO
{
    /// <summary>
    /// TPO chart settings.
    /// </summary>
    public partial class TPOChartSettings : ICustomizable, IThemeChanged
    {
        #region Properties
        #region Settings

        /// <summary>
        /// Settings has no storage of its own. The getter projects the current properties into new
        /// items, and the setter projects a list back into the properties. Editing an item in a
        /// list returned by the getter changes nothing until that list is passed to the setter.
        /// </summary>
        public IList<SettingItem> Settings
        {
            // Everything created here is local to one call, so no relation or option list is
            // shared between two returned lists. Inside one list, objects such as deltaRelation
            // and barRelation are shared by several items.
            get
            {
                // The named separator groups in this getter take the integers 0 through 13 in the
                // order they are declared. The unnamed group on the final item also passes 0.
                var separatorGeneralGroup = new SettingItemSeparatorGroup(Strings.General, 0);

                // List position and value differ here: position 0 holds TPOHA with value 1, and
                // position 1 holds TPOHR1 with value 0. GetItemByValue matches by value, while a
                // relation built with displayStyleItems[0] refers to the value-1 entry.
                var displayStyleItems = new List<SelectItem>
                {
                    new SelectItem(Strings.TPOHA, 1),
                    new SelectItem(Strings.TPOHR1, 0),
                };

                // Values match list positions 0 to 9, so coloringModeItems[n] has value n. The
                // four fill relations below cover positions 0, 1–2, 4–6 and 7–9. Position 3 is in
                // none of them, so with that mode no fill color item tied to those relations is
                // shown.
                var coloringModeItems = new List<SelectItem>
                {
                    new SelectItem(Strings.TPOStandardProfileDashup, 0),
                    new SelectItem(Strings.TPOStandardDayTPO, 1),
                    new SelectItem(Strings.TPOStandardDayTPODown, 2),
                    new SelectItem(Strings.TPOStandardVWAPBallMarkerUp, 3),
                    new SelectItem(Strings.TPOStandardTPODash, 4),
                    new SelectItem(Strings.TPOStandardTPOProfile, 5),
                    new SelectItem(Strings.TPOStandardProfileSticky, 6),
                    new SelectItem(Strings.TPOStandardDashDash, 7),
                    new SelectItem(Strings.TPOStandardDashup, 8),
                    new SelectItem(Strings.TPOStandardBallMarkerDashup, 9)
                };

                // Positions and values diverge after Close: position 3 is OpenAndClose with value
                // 4, and position 4 is Half with value 3. The relations below index by position,
                // so markerOnEachBarItems[3] means OpenAndClose, not the value-3 entry.
                var markerOnEachBarItems = new List<SelectItem>
                {
                    new SelectItem(Strings.None, 0),
                    new SelectItem(Strings.Open, 1),
                    new SelectItem(Strings.Close, 2),
                    new SelectItem(Strings.OpenAndClose, 4),
                    new SelectItem(Strings.Half, 3),
                    new SelectItem(Strings.All, 5),
                };

                // Each visibility relation names a controlling setting and the selector entries
                // for which its dependents are shown. This one ties the single profile fill color
                // to coloring mode position 0 only.
                var singleProfileRelation = new SettingItemRelationVisibility(nameof(ColoringMode), coloringModeItems[0]);
                // Shared by the BarUpColor pair and BarNoneColor, so both follow coloring mode
                // positions 1 and 2 together.
                var barRelation = new SettingItemRelationVisibility(nameof(ColoringMode), coloringModeItems[1], coloringModeItems[2]);
                // Shared by the DeltaUpColor pair and DeltaNoneColor, which show for coloring mode
                // positions 4, 5 and 6.
                var deltaRelation = new SettingItemRelationVisibility(nameof(ColoringMode), coloringModeItems[4], coloringModeItems[5], coloringModeItems[6]);
                // Used only by VolumeColor, for positions 7, 8 and 9. The volume text color
                // decides its visibility with its own predicate instead.
                var volumeRelation = new SettingItemRelationVisibility(nameof(ColoringMode), coloringModeItems[7], coloringModeItems[8], coloringModeItems[9]);
                // This is an enability relation, not a visibility one. Items under it stay in view
                // but are enabled only while ShowValueArea is true.
                var showValueAreaRelation = new SettingItemRelationEnability(nameof(ShowValueArea), true);
                // Shows the ShowBar fill and border pairs only while the ShowBar checkbox is true.
                var showBarRelation = new SettingItemRelationVisibility(nameof(ShowBar), true);
                // Open-marker colors show for Open, OpenAndClose and All, at positions 1, 3 and 5.
                // For example, choosing Half, at position 4, hides them because 4 is not in this
                // list.
                var eachBarOpenRelation = new SettingItemRelationVisibility(nameof(ShowMarkerOnEachBar), markerOnEachBarItems[1], markerOnEachBarItems[3], markerOnEachBarItems[5]);
                // Close-marker colors show for Close, OpenAndClose and All, at positions 2, 3 and
                // 5.
                var eachBarCloseRelation = new SettingItemRelationVisibility(nameof(ShowMarkerOnEachBar), markerOnEachBarItems[2], markerOnEachBarItems[3], markerOnEachBarItems[5]);
                // Half-marker colors show for Half and All, at positions 4 and 5. OpenAndClose at
                // position 3 does not include them.
                var eachBarHalfRelation = new SettingItemRelationVisibility(nameof(ShowMarkerOnEachBar), markerOnEachBarItems[4], markerOnEachBarItems[5]);
                // The per-bar marker type selector shows for every entry except None at position
                // 0.
                var eachBarTypeRelation = new SettingItemRelationVisibility(nameof(ShowMarkerOnEachBar), markerOnEachBarItems[1], markerOnEachBarItems[2], markerOnEachBarItems[3], markerOnEachBarItems[4], markerOnEachBarItems[5]);

                // Shared by every DrawLinesMode selector in this getter, with position equal to
                // value. Each line-options item below is shown for positions 1 to 3, that is, for
                // anything other than None.
                var drawLinesModeItems = new List<SelectItem>
                {
                    new SelectItem(Strings.None, 0),
                    new SelectItem(Strings.TPOStandardDayTPODown, 1),
                    new SelectItem(Strings.TPOStandardTPOProfile, 2),
                    new SelectItem(Strings.TPOStandardDashup, 3),
                };

                // ItemsEnabilitySettingName links this group's items to ShowValueArea. That
                // checkbox sits inside the group and has its lowest SortIndex, 65.
                var separatorVaGroup = new SettingItemSeparatorGroup(Strings.TPOValueArea, 1)
                {
                    ItemsEnabilitySettingName = nameof(ShowValueArea)
                };

                // Position and value coincide here. Only Custom, at position 2, reveals the custom
                // upper and lower color pair.
                var outOfValueAreaColoringModeItems = new List<SelectItem>
                {
                    new SelectItem(Strings.None, 0),
                    new SelectItem(Strings.Default, 1),
                    new SelectItem(Strings.Custom, 2),
                };

                // The POC group has no ItemsEnabilitySettingName, unlike the value area and
                // initial balance groups. Its items are driven by relations on POCType instead.
                var separatorPOCGroup = new SettingItemSeparatorGroup(Strings.POC, 2);

                // Position equals value. The final color shows for positions 1 and 3, the
                // migrating color for 2 and 3, and the POC line selector for 1, 2 and 3, so
                // FinalAndMigrating shows all three.
                var pocTypeItems = new List<SelectItem>
                {
                    new SelectItem(Strings.None, 0),
                    new SelectItem(Strings.Final, 1),
                    new SelectItem(Strings.Migrating, 2),
                    new SelectItem(Strings.FinalAndMigrating, 3),
                };

                // Open marker group. Its dependents are gated by the checkbox on the
                // OpenMarkerColor item rather than by a separate boolean setting.
                var separatorOpenGroup = new SettingItemSeparatorGroup(Strings.OpenMarker, 3);

                // The dictionary registers OpenMarkerColor as the watched setting with an empty
                // value list, and the predicate makes the decision. It finds the OpenMarkerColor
                // item in the live list and returns its Checked flag. If that item is missing or
                // not a SettingItemColor, the pattern fails and the result is false.
                var openMarkerRelation = new SettingItemRelation(
                    new Dictionary<string, IEnumerable<object>> { { nameof(OpenMarkerColor), new List<object>() } },
                    (relation, settingItem, settings) => settings.GetItemByName(nameof(OpenMarkerColor)) is SettingItemColor openMarkerColor && openMarkerColor.Checked);

                // Triangle has value 2 at position 1, and Line has value 1 at position 2. The
                // border color relations use positions 0 and 1, so they apply to Circle and
                // Triangle but not to Line.
                var markerTypeItems = new List<SelectItem>
                {
                    new SelectItem(Strings.Circle, 0),
                    new SelectItem(Strings.Triangle, 2),
                    new SelectItem(Strings.Line, 1),
                };

                // Close marker group, set up like the open marker group and gated by the
                // CloseMarkerColor checkbox.
                var separatorCloseGroup = new SettingItemSeparatorGroup(Strings.CloseMarker, 4);

                // Same shape as openMarkerRelation, reading Checked from the CloseMarkerColor
                // item, so a missing item yields false.
                var closeMarkerRelation = new SettingItemRelation(
                    new Dictionary<string, IEnumerable<object>> { { nameof(CloseMarkerColor), new List<object>() } },
                    (relation, settingItem, settings) => settings.GetItemByName(nameof(CloseMarkerColor)) is SettingItemColor closeMarkerColor && closeMarkerColor.Checked);

                // TPO flow group, holding the per-bar marker selector, its three color pairs and
                // its type selector.
                var separatorFlowGroup = new SettingItemSeparatorGroup(Strings.TPOFlow, 5);

                // Point has value 0 and Line has value 1. The setter casts the chosen value to
                // TPOChartMarkerType, the same enum used for the open and close markers, where
                // value 1 is also Line in markerTypeItems.
                var eachBarMarkerTypeItems = new List<SelectItem>
                {
                    new SelectItem(Strings.Point, 0),
                    new SelectItem(Strings.Line, 1),
                };

                // Group for the singles line options. Its lines-mode selector has no relation.
                var separatorSinglesGroup = new SettingItemSeparatorGroup(Strings.TPO, 6);

                // Mid point group, gated like the open and close markers by a checkbox on its
                // color item.
                var separatorMidGroup = new SettingItemSeparatorGroup(Strings.ParameterAndParameter, 7);

                // Reads Checked from the MidPointColor item, so the mid point line-mode selector
                // depends on the ShowMidPoint checkbox.
                var midPointRelation = new SettingItemRelation(
                    new Dictionary<string, IEnumerable<object>> { { nameof(MidPointColor), new List<object>() } },
                    (relation, settingItem, settings) => settings.GetItemByName(nameof(MidPointColor)) is SettingItemColor midPointColor && midPointColor.Checked);

                // Group items are enabled through ShowProfileRowCount. The alignment and color
                // items also carry showProfileRowCountRelation below.
                var separatorProfileRowCountGroup = new SettingItemSeparatorGroup(Strings.ProfileRowCount, 8)
                {
                    ItemsEnabilitySettingName = nameof(ShowProfileRowCount)
                };
                // Attached to the row alignment and the row color pair, enabling them only while
                // ShowProfileRowCount is true.
                var showProfileRowCountRelation = new SettingItemRelationEnability(nameof(ShowProfileRowCount), true);

                // The style options come from GetInitialBalanceStyleItems.
                // initialBalanceStyleRelation indexes that list at position 1, so it must hold at
                // least two entries for that indexer to succeed.
                var initialBalanceStyleItems = GetInitialBalanceStyleItems();
                // Initial balance items are enabled through ShowInitialBalance in two ways:
                // through this group's ItemsEnabilitySettingName and through
                // showInitialBalanceRelation on most of the items.
                var separatorInitialGroup = new SettingItemSeparatorGroup(Strings.InitialBalance, 9)
                {
                    ItemsEnabilitySettingName = nameof(ShowInitialBalance)
                };
                // Attached to the style selector, koeficient, period, color pair and the high, mid
                // and low line selectors.
                var showInitialBalanceRelation = new SettingItemRelationEnability(nameof(ShowInitialBalance), true);
                // Wrapped in a SettingItemMultipleRelation on the open-price marker checkbox. That
                // checkbox shows only while the style at position 1 of the style list is selected.
                var initialBalanceStyleRelation = new SettingItemRelationVisibility(nameof(InitialBalanceStyle), initialBalanceStyleItems[1]);
                // Option list for the InitialBalancePeriod selector. The getter finds the current
                // entry by the InitialBalancePeriod value, and the setter casts the chosen value
                // back to BasePeriod.
                var basePeriodItems = GetBasePeriodItems();

                // Each of the four extension groups holds a lines-mode selector, a count, and an
                // upper and a lower line. The count and both lines share one relation per group.
                var separatorInitialExtension1Group = new SettingItemSeparatorGroup(Strings.TPOExtension1, 10);
                // Extension 1's count and line options show while its lines mode is anything but
                // None, at positions 1 to 3.
                var initialBalanceExtension1Relation = new SettingItemRelationVisibility(nameof(InitialBalanceExtension1LinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3]);
                var separatorInitialExtension2Group = new SettingItemSeparatorGroup(Strings.TPOExtension2, 11);
                // Same rule for extension 2, keyed on InitialBalanceExtension2LinesMode.
                var initialBalanceExtension2Relation = new SettingItemRelationVisibility(nameof(InitialBalanceExtension2LinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3]);
                var separatorInitialExtension3Group = new SettingItemSeparatorGroup(Strings.TPOExtension3, 12);
                // Same rule for extension 3, keyed on InitialBalanceExtension3LinesMode.
                var initialBalanceExtension3Relation = new SettingItemRelationVisibility(nameof(InitialBalanceExtension3LinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3]);
                var separatorInitialExtension4Group = new SettingItemSeparatorGroup(Strings.TPOExtension4, 13);
                // Same rule for extension 4, keyed on InitialBalanceExtension4LinesMode.
                var initialBalanceExtension4Relation = new SettingItemRelationVisibility(nameof(InitialBalanceExtension4LinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3]);

                // nameof on a member access yields only the last name, so this group is named
                // "Settings", and the setter looks it up under that same name. The nested list is
                // the Settings output of VolumeProfileContentSettings, embedded as one item.
                var volumeProfileGroup = new SettingItemGroup(nameof(VolumeProfileContentSettings.Settings), VolumeProfileContentSettings.Settings);
                // The group's Value is cast back to the list it was built from, so that two of its
                // items can be searched for their separator groups.
                var volumeProfileSettings = (IList<SettingItem>)volumeProfileGroup.Value;
                // Reuses the separator groups of the nested items named "ValueArea" and "POC", so
                // the TPO-level volume analysis line items are placed in those groups. If a name
                // is not found, the null-conditional yields null and the item gets a null
                // SeparatorGroup.
                var separatorVolumeAnalysisValueAreaGroup = volumeProfileSettings.GetItemByName("ValueArea")?.SeparatorGroup;
                var separatorVolumeAnalysisPOCGroup = volumeProfileSettings.GetItemByName("POC")?.SeparatorGroup;
                // Visibility relation shared by the two volume analysis line-mode selectors. It is
                // keyed on the setting named VAWidthPercentage and the value true.
                var volumeAnalysisRelation = new SettingItemRelationVisibility(nameof(VAWidthPercentage), true);

                // Item names come from nameof, and the setter finds items by the same names, so
                // renaming a property keeps both sides in step.
                var items = new List<SettingItem>
                {
                    new SettingItemInteger(nameof(BuildFromKoeficient), BuildFromKoeficient)
                    {
                        // Seven items are marked Internal: the build-from and profile koeficients
                        // and periods, the history range, the custom step flag and the custom
                        // step. The setter restores them like any other item. Enum periods are
                        // stored as int here and cast back to BasePeriod on the way in.
                        VisibilityMode = VisibilityMode.Internal
                    },
                    new SettingItemInteger(nameof(BuildFromPeriod), (int)BuildFromPeriod)
                    {
                        VisibilityMode = VisibilityMode.Internal
                    },
                    new SettingItemInteger(nameof(ProfileKoeficient), ProfileKoeficient)
                    {
                        VisibilityMode = VisibilityMode.Internal
                    },
                    new SettingItemInteger(nameof(ProfilePeriod), (int)ProfilePeriod)
                    {
                        VisibilityMode = VisibilityMode.Internal
                    },
                    new SettingItemRangeSelector(nameof(HistoryRange), HistoryRange)
                    {
                        VisibilityMode = VisibilityMode.Internal
                    },
                    new SettingItemBoolean(nameof(UseCustomStep), UseCustomStep)
                    {
                        VisibilityMode = VisibilityMode.Internal
                    },
                    new SettingItemInteger(nameof(CustomStep), CustomStep)
                    {
                        VisibilityMode = VisibilityMode.Internal
                    },

                    new SettingItemSelectorLocalized(nameof(DisplayStyle), displayStyleItems.GetItemByValue((int)DisplayStyle), displayStyleItems)
                    {
                        // GetItemByValue matches the current DisplayStyle by its integer value,
                        // not by position. With DisplayStyle value 0, the selected entry is TPOHR1
                        // at position 1.
                        Text = Strings.StyleInChart, SortIndex = 50, SeparatorGroup = separatorGeneralGroup
                    },

                    new SettingItemSelectorLocalized(nameof(ColoringMode), coloringModeItems.GetItemByValue((int)ColoringMode), coloringModeItems)
                    {
                        // Several fill items below share SortIndex 62. Their relations cover
                        // disjoint ColoringMode positions (0, 1–2, 4–6 and 7–9), so at most one of
                        // those fill groups is visible for a given mode.
                        Text = Strings.Mode, SortIndex = 60, SeparatorGroup = separatorGeneralGroup
                    },

                    new SettingItemColor(nameof(SingleProfileColor), SingleProfileColor.Color) { Text = string.Format(Strings.TPOProfile), ColorText = Strings.FillColor, SeparatorGroup = separatorGeneralGroup, SortIndex = 62, Relation = singleProfileRelation },

                    new SettingItemColor(nameof(SingleProfileTextColor), SingleProfileTextColor.Color)
                    {
                        Text = string.Format(Strings.TPOProfile), ColorText = Strings.TextColor, SeparatorGroup = separatorGeneralGroup, SortIndex = 63,
                        Relation = new SettingItemRelation(
                            new Dictionary<string, IEnumerable<object>>
                            {
                                { nameof(DisplayStyle), new List<object>() },
                                { nameof(ColoringMode), new List<object>() }
                            },
                            (relation, settingItem, settings) =>
                            {
                                // The predicate receives the whole live settings list and searches
                                // it by name each time it runs.
                                var singleProfileTextColor = settings.GetItemByName(nameof(SingleProfileTextColor));
                                // This is a reference comparison. The predicate reports true only
                                // when it is evaluated for this very item, and returns false for
                                // any other item.
                                if (settingItem == singleProfileTextColor)
                                {
                                    // The relation indexer returns the current value of the
                                    // watched setting. The as-cast gives null when that value is
                                    // missing or not a SelectItem.
                                    var displayStyleValue = relation[nameof(DisplayStyle)] as SelectItem;
                                    var coloringModeValue = relation[nameof(ColoringMode)] as SelectItem;
                                    // && binds tighter than ||. With DisplayStyle index 0 and
                                    // ColoringMode index 1, the first clause is true. With
                                    // DisplayStyle index 1 and ColoringMode index 3, the second
                                    // clause is true. If coloringModeValue is null, ?.Index != 1
                                    // is true, so DisplayStyle index 1 alone makes this color
                                    // visible.
                                    return displayStyleValue?.Index == 0 && coloringModeValue?.Index == 1 || displayStyleValue?.Index == 1 && coloringModeValue?.Index != 1;
                                }
                                // Fallback for every item other than SingleProfileTextColor.
                                return false;
                            })
                    },

                    new SettingItemColor(nameof(VolumeColor), VolumeColor.Color)
                    {
                        Text = string.Format(Strings.TPOProfile),
                        ColorText = Strings.FillColor,
                        SeparatorGroup = separatorGeneralGroup,
                        SortIndex = 62,
                        Relation = volumeRelation
                    },

                    new SettingItemColor(nameof(VolumeTextColor), VolumeTextColor.Color)
                    {
                        Text = string.Format(Strings.TPOProfile),
                        ColorText = Strings.TextColor, SeparatorGroup = separatorGeneralGroup, SortIndex = 65,
                        Relation = new SettingItemRelation(
                            new Dictionary<string, IEnumerable<object>> { { nameof(DisplayStyle), new List<object>() }, { nameof(ColoringMode), new List<object>() } },
                            (relation, settingItem, settings) =>
                            {
                                // Watches the same two settings as the single profile text color,
                                // but this predicate checks identity against the VolumeTextColor
                                // item.
                                var volumeTextColor = settings.GetItemByName(nameof(VolumeTextColor));
                                if (settingItem == volumeTextColor)
                                {
                                    var displayStyleValue = relation[nameof(DisplayStyle)] as SelectItem;
                                    var coloringModeValue = relation[nameof(ColoringMode)] as SelectItem;
                                    // This mirrors the single profile text rule. For non-null
                                    // indices with DisplayStyle index 0 or 1, exactly one of the
                                    // two predicates is true. For example, DisplayStyle 0 with
                                    // ColoringMode 2 shows this color and hides the single profile
                                    // text color.
                                    return displayStyleValue?.Index == 1 && coloringModeValue?.Index == 1 || displayStyleValue?.Index == 0 && coloringModeValue?.Index != 1;
                                }
                                return false;
                            })
                    },

                    new SettingItemColor(nameof(HeatmapTextColor), HeatmapTextColor.Color)
                    {
                        Text = string.Format(Strings.TPOProfile), ColorText = Strings.TextColor,
                        SeparatorGroup = separatorGeneralGroup,
                        SortIndex = 65,
                        Relation = new SettingItemRelation(
                            new Dictionary<string, IEnumerable<object>> { { nameof(DisplayStyle), new List<object>() }, { nameof(ColoringMode), new List<object>() } },
                            (relation, settingItem, settings) =>
                            {
                                // Heatmap text color uses the same lookup-then-compare shape and
                                // the same SortIndex 65 as the other text colors.
                                var heatmapTextColor = settings.GetItemByName(nameof(HeatmapTextColor));
                                if (settingItem == heatmapTextColor)
                                {
                                    var displayStyleValue = relation[nameof(DisplayStyle)] as SelectItem;
                                    var coloringModeValue = relation[nameof(ColoringMode)] as SelectItem;
                                    // True for DisplayStyle index 1 with any ColoringMode index
                                    // but 1, or for DisplayStyle index 0 with ColoringMode index
                                    // 2. For example, DisplayStyle 0 with ColoringMode 1 fails
                                    // both clauses and hides this color.
                                    return displayStyleValue?.Index == 1 && coloringModeValue?.Index != 1 || displayStyleValue?.Index == 0 && coloringModeValue?.Index == 2;
                                }
                                return false;
                            })
                    },

                    new SettingItemPairColor(nameof(DeltaUpColor), new PairColor(DeltaUpColor.Color, DeltaDownColor.Color, Strings.Bullish, Strings.Bearish))
                    {
                        Text = Strings.DeltaFill, SeparatorGroup = separatorGeneralGroup, SortIndex = 62,
                        Relation = deltaRelation
                    },

                    new SettingItemColor(nameof(DeltaNoneColor), DeltaNoneColor.Color)
                    {
                        Text = string.Format(Strings.DeltaFill), ColorText = Strings.FillColor,
                        SeparatorGroup = separatorGeneralGroup, SortIndex = 63,
                        Relation = deltaRelation
                    },

                    new SettingItemPairColor(nameof(DeltaUpTextColor), new PairColor(DeltaUpTextColor.Color, DeltaDownTextColor.Color, Strings.Bullish, Strings.Bearish))
                    {
                        Text = Strings.DeltaTextColor, SeparatorGroup = separatorGeneralGroup, SortIndex = 64,
                        Relation = new SettingItemRelation(
                            new Dictionary<string, IEnumerable<object>>
                            {
                                { nameof(DisplayStyle), new List<object>() }, { nameof(ColoringMode), new List<object>() }
                            },
                            (relation, settingItem, settings) =>
                            {
                                // The delta text color pair is checked against its own name, so
                                // this predicate returns false when run for any other item.
                                var deltaUpTextColor = settings.GetItemByName(nameof(DeltaUpTextColor));
                                if (settingItem == deltaUpTextColor)
                                {
                                    var displayStyleValue = relation[nameof(DisplayStyle)] as SelectItem;
                                    var coloringModeValue = relation[nameof(ColoringMode)] as SelectItem;
                                    // True for DisplayStyle index 4, 5 or 7 whatever ColoringMode
                                    // holds, or for DisplayStyle index 1 when the ColoringMode
                                    // index is not 0. For example, DisplayStyle 1 with
                                    // ColoringMode 0 gives false, and with ColoringMode 4 gives
                                    // true. A null display style makes every comparison false.
                                    return displayStyleValue?.Index == 4 || displayStyleValue?.Index == 5 || displayStyleValue?.Index == 7 ||
                                           (displayStyleValue?.Index == 1 && coloringModeValue?.Index != 0);
                                }
                                return false;
                            })
                    },

                    new SettingItemColor(nameof(DeltaNoneTextColor), DeltaNoneTextColor.Color)
                    {
                        Text = string.Format(Strings.DeltaTextColor),
                        ColorText = Strings.TextColor, SeparatorGroup = separatorGeneralGroup, SortIndex = 65,
                        Relation = new SettingItemRelation(
                            new Dictionary<string, IEnumerable<object>> { { nameof(DisplayStyle), new List<object>() }, { nameof(ColoringMode), new List<object>() } },
                            (relation, settingItem, settings) =>
                            {
                                // Looks up DeltaNoneTextColor for the identity check that follows.
                                var deltaNoneTextColor = settings.GetItemByName(nameof(DeltaNoneTextColor));
                                if (settingItem == deltaNoneTextColor)
                                {
                                    var displayStyleValue = relation[nameof(DisplayStyle)] as SelectItem;
                                    var coloringModeValue = relation[nameof(ColoringMode)] as SelectItem;
                                    // DisplayStyle index 1 appears as a bare alternative, so with
                                    // index 1 the result is true whatever ColoringMode holds.
                                    // Indices 4, 5 and 7 are also true, and all other display
                                    // style indices, including null, give false.
                                    return displayStyleValue?.Index == 4 || displayStyleValue?.Index == 5 ||
                                           displayStyleValue?.Index == 7 || displayStyleValue?.Index == 1 ||
                                           (displayStyleValue?.Index == 1 && coloringModeValue?.Index != 0);
                                }
                                return false;
                            })
                    },

                    new SettingItemPairColor(nameof(BarUpColor), new PairColor(BarUpColor.Color, BarDownColor.Color, Strings.Bullish, Strings.Bearish))
                    {
                        Text = Strings.BarFill, SeparatorGroup = separatorGeneralGroup, SortIndex = 62,
                        Relation = barRelation
                    },

                    new SettingItemColor(nameof(BarNoneColor), BarNoneColor.Color)
                    {
                        Text = string.Format(Strings.BarFill), ColorText = Strings.FillColor,
                        SeparatorGroup = separatorGeneralGroup, SortIndex = 63,
                        Relation = barRelation
                    },

                    new SettingItemPairColor(nameof(BarUpTextColor),
                        new PairColor(BarUpTextColor.Color, BarDownTextColor.Color, Strings.Bullish, Strings.Bearish))
                    {
                        Text = Strings.DeltaTextColor, SeparatorGroup = separatorGeneralGroup, SortIndex = 64,
                        Relation = new SettingItemRelation(
                            new Dictionary<string, IEnumerable<object>>
                            {
                                { nameof(DisplayStyle), new List<object>() }, { nameof(ColoringMode), new List<object>() }
                            },
                            (relation, settingItem, settings) =>
                            {
                                // Same predicate shape as the delta up text pair, checked against
                                // the BarUpTextColor item.
                                var barUpTextColor = settings.GetItemByName(nameof(BarUpTextColor));
                                if (settingItem == barUpTextColor)
                                {
                                    var displayStyleValue = relation[nameof(DisplayStyle)] as SelectItem;
                                    var coloringModeValue = relation[nameof(ColoringMode)] as SelectItem;
                                    // Same conditions as the delta up text pair: DisplayStyle
                                    // index 4, 5 or 7, or index 1 with a ColoringMode index other
                                    // than 0.
                                    return displayStyleValue?.Index == 4 || displayStyleValue?.Index == 5 || displayStyleValue?.Index == 7 ||
                                           (displayStyleValue?.Index == 1 && coloringModeValue?.Index != 0);
                                }
                                return false;
                            })
                    },

                    new SettingItemColor(nameof(BarNoneTextColor), BarNoneTextColor.Color)
                    {
                        Text = string.Format(Strings.DeltaTextColor),
                        ColorText = Strings.TextColor, SeparatorGroup = separatorGeneralGroup, SortIndex = 65,
                        Relation = new SettingItemRelation(
                            new Dictionary<string, IEnumerable<object>>
                            {
                                { nameof(DisplayStyle), new List<object>() }, { nameof(ColoringMode), new List<object>() }
                            },
                            (relation, settingItem, settings) =>
                            {
                                // Same predicate shape as the delta none text color, checked
                                // against the BarNoneTextColor item.
                                var barNoneTextColor = settings.GetItemByName(nameof(BarNoneTextColor));
                                if (settingItem == barNoneTextColor)
                                {
                                    var displayStyleValue = relation[nameof(DisplayStyle)] as SelectItem;
                                    var coloringModeValue = relation[nameof(ColoringMode)] as SelectItem;
                                    // True whenever the DisplayStyle index is 1, 4, 5 or 7,
                                    // whatever the ColoringMode index.
                                    return displayStyleValue?.Index == 4 || displayStyleValue?.Index == 5 ||
                                           displayStyleValue?.Index == 7 || displayStyleValue?.Index == 1 ||
                                           (displayStyleValue?.Index == 1 && coloringModeValue?.Index != 0);
                                }
                                return false;
                            })
                    },

                    new SettingItemColor(nameof(LetterBorderColor), LetterBorderColor.Color)
                    {
                        Text = string.Format(Strings.ParameterParameter),
                        ColorText = Strings.ProfileBorderColor, SeparatorGroup = separatorGeneralGroup, SortIndex = 66,
                        Relation = new SettingItemRelationVisibility(nameof(DisplayStyle), displayStyleItems[0])
                    },

                    new SettingItemLineOptions(nameof(ProfileFrameColorHovered), new LineOptions
                    {
                        Color = ProfileFrameColorHovered,
                        LineStyle = ProfileFrameStyleHovered,
                        Width = ProfileFrameWidthHovered,
                        WithCheckBox = false
                    })
                    {
                        // ProfileFrameColorHovered is passed as the color itself rather than
                        // through .Color, and the setter assigns the returned color straight back.
                        // WithCheckBox is false for every LineOptions in this getter, and the
                        // setter reads only color, style and width.
                        Text = Strings.Duplicate,
                        SeparatorGroup = separatorGeneralGroup,
                        SortIndex = 67
                    },

                    new SettingItemLineOptions(nameof(ProfileFrameColorSelected), new LineOptions
                    {
                        Color = ProfileFrameColorSelected,
                        LineStyle = ProfileFrameStyleSelected,
                        Width = ProfileFrameWidthSelected,
                        WithCheckBox = false
                    })
                    {
                        // Selected-state frame. The setter unpacks its color, style and width into
                        // the three ProfileFrame Selected properties.
                        Text = Strings.Selected,
                        SeparatorGroup = separatorGeneralGroup,
                        SortIndex = 68
                    },

                    new SettingItemColor(nameof(LetterHoveredBackgroundColor), LetterHoveredBackgroundColor.Color)
                    {
                        Text = string.Format(Strings.ParameterHovered),
                        ColorText = Strings.BackColor, SeparatorGroup = separatorGeneralGroup, SortIndex = 69
                    },

                    new SettingItemBoolean(nameof(FixedRatio), FixedRatio)
                    {
                        Text = Strings.TPOStandardOptionTPOTick,
                        SortIndex = 70,
                        SeparatorGroup = separatorGeneralGroup
                    },

                    new SettingItemBoolean(nameof(ShowBar), ShowBar)
                    {
                        Text = Strings.Bar, SortIndex = 71,
                        SeparatorGroup = separatorGeneralGroup
                    },

                    new SettingItemPairColor(nameof(ShowBarBarUpColor), new PairColor(ShowBarBarUpColor.Color, ShowBarBarDownColor.Color, Strings.Bullish, Strings.Bearish))
                    { Text = Strings.BarFill, SeparatorGroup = separatorGeneralGroup, SortIndex = 72, Relation = showBarRelation },
                    new SettingItemPairColor(nameof(ShowBarBarUpBorderColor), new PairColor(ShowBarBarUpBorderColor.Color, ShowBarBarDownBorderColor.Color, Strings.Bullish, Strings.Bearish)) { Text = Strings.BarBorder, SeparatorGroup = separatorGeneralGroup, SortIndex = 73, Relation = showBarRelation },

                    new SettingItemFont(nameof(Font), Font)
                    {
                        Text = Strings.Font,
                        SeparatorGroup = separatorGeneralGroup, SortIndex = 75
                    },

                    new SettingItemBoolean(nameof(ShowValueArea), ShowValueArea)
                    {
                        Text = Strings.TPODisplay, SortIndex = 65, SeparatorGroup = separatorVaGroup
                    },

                    new SettingItemInteger(nameof(ValueAreaPercent), (int)System.Math.Round(ValueAreaPercent * 100))
                    {
                        Text = Strings.TPOPercent, SortIndex = 66, Minimum = 1, Maximum = 100,
                        SeparatorGroup = separatorVaGroup, Relation = showValueAreaRelation
                    },

                    new SettingItemSelectorLocalized(nameof(OutOfValueAreaColoringMode), outOfValueAreaColoringModeItems.GetItemByValue((int)OutOfValueAreaColoringMode), outOfValueAreaColoringModeItems)
                    {
                        // This selector and the ValueAreaPercent spinner above it carry
                        // showValueAreaRelation, so both are enabled only while ShowValueArea is
                        // checked. The spinner shows the fraction as a whole percent: a
                        // ValueAreaPercent of 0.7 appears as 70, limited to 1 through 100.
                        Text = Strings.TPOOutsideVAColors, SortIndex = 67,
                        Relation = showValueAreaRelation,
                        SeparatorGroup = separatorVaGroup,
                    },

                    new SettingItemPairColor(nameof(OutOfValueAreaCustomTextColor),
                        new PairColor(OutOfValueAreaCustomTextColor.Color, OutOfValueAreaCustomBackColor.Color, Strings.UpperPart, Strings.LowerPart))
                    {
                        Text = Strings.TPOCustomColor,
                        SeparatorGroup = separatorVaGroup, SortIndex = 68,
                        Relation = new SettingItemRelationVisibility(nameof(OutOfValueAreaColoringMode), outOfValueAreaColoringModeItems[2])
                    },

                    new SettingItemSelectorLocalized(nameof(ValueAreaLinesMode), drawLinesModeItems.GetItemByValue((int)ValueAreaLinesMode), drawLinesModeItems)
                    {
                        // Chooses how the value area lines are drawn. Its three non-None entries
                        // reveal the VAHVAL line options below.
                        Text = Strings.TPOShow, SortIndex = 69, Relation = showValueAreaRelation, SeparatorGroup = separatorVaGroup
                    },

                    new SettingItemLineOptions(nameof(VAHVALColor), new LineOptions
                    {
                        Color = VAHVALColor.Color,
                        LineStyle = VAHVALLineStyle,
                        Width = VAHVALLineWidth,
                        WithCheckBox = false
                    })
                    {
                        // Shown for ValueAreaLinesMode positions 1 to 3. The setter writes the
                        // color, style and width back separately.
                        Text = Strings.TPOLines,
                        SeparatorGroup = separatorVaGroup,
                        SortIndex = 70,
                        Relation = new SettingItemRelationVisibility(nameof(ValueAreaLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemSelectorLocalized(nameof(POCType), pocTypeItems.GetItemByValue((int)POCType), pocTypeItems)
                    {
                        // POCType drives the visibility of both POC colors and of the POC
                        // line-mode selector.
                        Text = Strings.DisplayFormat, SortIndex = 70, SeparatorGroup = separatorPOCGroup
                    },

                    new SettingItemColor(nameof(POCFinalColor), POCFinalColor.Color)
                    {
                        Text = string.Format(Strings.TPOParameterColor), SeparatorGroup = separatorPOCGroup, SortIndex = 76,
                        Relation = new SettingItemRelationVisibility(nameof(POCType), pocTypeItems[1], pocTypeItems[3])
                    },

                    new SettingItemColor(nameof(POCMigratingColor), POCMigratingColor.Color)
                    {
                        Text = string.Format(Strings.TPOParameterColor), SeparatorGroup = separatorPOCGroup, SortIndex = 77,
                        Relation = new SettingItemRelationVisibility(nameof(POCType), pocTypeItems[2], pocTypeItems[3])
                    },

                    new SettingItemSelectorLocalized(nameof(POCDrawLinesMode), drawLinesModeItems.GetItemByValue((int)POCDrawLinesMode), drawLinesModeItems)
                    {
                        // Hidden when POCType is None, at position 0, so the POC line mode is
                        // offered only while some POC is shown.
                        Text = Strings.TPOShow,
                        SortIndex = 78, SeparatorGroup = separatorPOCGroup, Relation = new SettingItemRelationVisibility(nameof(POCType), pocTypeItems[1], pocTypeItems[2], pocTypeItems[3])
                    },

                    new SettingItemLineOptions(nameof(POCColor), new LineOptions
                    {
                        Color = POCColor.Color,
                        LineStyle = POCLineStyle,
                        Width = POCLineWidth,
                        WithCheckBox = false
                    })
                    {
                        // Follows POCDrawLinesMode positions 1 to 3 only. This relation does not
                        // itself watch POCType.
                        Text = Strings.TPOLines,
                        SeparatorGroup = separatorPOCGroup,
                        SortIndex = 80,
                        Relation = new SettingItemRelationVisibility(nameof(POCDrawLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemColor(nameof(OpenMarkerColor), OpenMarkerColor.Color)
                    {
                        Text = Strings.CaptionOpenMarker, WithCheckBox = true, Checked = ShowOpenMarkers, SeparatorGroup = separatorOpenGroup, SortIndex = 10
                    },

                    new SettingItemSelectorLocalized(nameof(OpenMarkersType), markerTypeItems.GetItemByValue((int)OpenMarkersType), markerTypeItems)
                    { Text = Strings.DisplayFormat, SortIndex = 11, SeparatorGroup = separatorOpenGroup, Relation = openMarkerRelation },

                    new SettingItemColor(nameof(OpenMarkerBorderColor), OpenMarkerBorderColor.Color) { Text = Strings.BorderColor, SeparatorGroup = separatorOpenGroup, SortIndex = 12, Relation = new SettingItemRelationVisibility(nameof(OpenMarkersType), markerTypeItems[0], markerTypeItems[1]) },

                    new SettingItemSelectorLocalized(nameof(OpenMarkersDrawLinesMode), drawLinesModeItems.GetItemByValue((int)OpenMarkersDrawLinesMode), drawLinesModeItems)
                    {
                        // Uses openMarkerRelation, so this line mode and the marker type both
                        // depend on the OpenMarkerColor checkbox.
                        Text = Strings.TPOShow,
                        SortIndex = 13, SeparatorGroup = separatorOpenGroup, Relation = openMarkerRelation
                    },

                    new SettingItemLineOptions(nameof(ExtendOpenMarkersColor), new LineOptions
                    {
                        Color = ExtendOpenMarkersColor.Color,
                        LineStyle = ExtendOpenMarkersLineStyle,
                        Width = ExtendOpenMarkersLineWidth,
                        WithCheckBox = false
                    })
                    {
                        // Shown for OpenMarkersDrawLinesMode positions 1 to 3. It watches only
                        // that selector, not the open marker checkbox.
                        Text = Strings.TPOLines,
                        SeparatorGroup = separatorOpenGroup,
                        SortIndex = 15,
                        Relation = new SettingItemRelationVisibility(nameof(OpenMarkersDrawLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemColor(nameof(CloseMarkerColor), CloseMarkerColor.Color)
                    {
                        Text = Strings.CaptionCloseMarker, WithCheckBox = true, Checked = ShowCloseMarkers, SeparatorGroup = separatorCloseGroup, SortIndex = 20
                    },

                    new SettingItemSelectorLocalized(nameof(CloseMarkersType), markerTypeItems.GetItemByValue((int)CloseMarkersType), markerTypeItems)
                    { Text = Strings.DisplayFormat, SortIndex = 22, SeparatorGroup = separatorCloseGroup, Relation = closeMarkerRelation },

                    new SettingItemColor(nameof(CloseMarkerBorderColor), CloseMarkerBorderColor.Color)
                    {
                        Text = Strings.BorderColor, SeparatorGroup = separatorCloseGroup, SortIndex = 23, Relation = new SettingItemRelationVisibility(nameof(CloseMarkersType), markerTypeItems[0], markerTypeItems[1])
                    },

                    new SettingItemSelectorLocalized(nameof(CloseMarkersDrawLinesMode), drawLinesModeItems.GetItemByValue((int)CloseMarkersDrawLinesMode), drawLinesModeItems)
                    { Text = Strings.TPOShow, SortIndex = 24, SeparatorGroup = separatorCloseGroup, Relation = closeMarkerRelation },

                    new SettingItemLineOptions(nameof(ExtendCloseMarkersColor), new LineOptions
                    {
                        Color = ExtendCloseMarkersColor.Color,
                        LineStyle = ExtendCloseMarkersLineStyle,
                        Width = ExtendCloseMarkersLineWidth,
                        WithCheckBox = false
                    })
                    {
                        // Close-marker line options, following CloseMarkersDrawLinesMode positions
                        // 1 to 3.
                        Text = Strings.TPOLines,
                        SeparatorGroup = separatorCloseGroup,
                        SortIndex = 25,
                        Relation = new SettingItemRelationVisibility(nameof(CloseMarkersDrawLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemSelectorLocalized(nameof(ShowMarkerOnEachBar), markerOnEachBarItems.GetItemByValue((int)ShowMarkerOnEachBar), markerOnEachBarItems)
                    { Text = Strings.Type, SortIndex = 30, SeparatorGroup = separatorFlowGroup },

                    new SettingItemPairColor(nameof(EachBarMarkerOpenColor),
                        new PairColor(EachBarMarkerOpenColor.Color, EachBarMarkerOpenBorderColor.Color, Strings.FillColor, Strings.UpperPart))
                    {
                        Text = string.Format(Strings.TPOCustomColor),
                        SeparatorGroup = separatorFlowGroup, SortIndex = 40,
                        Relation = eachBarOpenRelation
                    },

                    new SettingItemPairColor(nameof(EachBarMarkerCloseColor),
                        new PairColor(EachBarMarkerCloseColor.Color, EachBarMarkerCloseBorderColor.Color, Strings.FillColor, Strings.UpperPart))
                    {
                        Text = string.Format(Strings.TPOCustomColor),
                        SeparatorGroup = separatorFlowGroup, SortIndex = 41,
                        Relation = eachBarCloseRelation
                    },

                    new SettingItemPairColor(nameof(EachBarMarkerHalfBackColor),
                        new PairColor(EachBarMarkerHalfBackColor.Color, EachBarMarkerHalfBackBorderColor.Color, Strings.FillColor, Strings.UpperPart))
                    {
                        Text = string.Format(Strings.TPOCustomColor),
                        SeparatorGroup = separatorFlowGroup, SortIndex = 42,
                        Relation = eachBarHalfRelation
                    },

                    new SettingItemSelectorLocalized(nameof(EachBarMarkersType),
                            eachBarMarkerTypeItems.GetItemByValue((int)EachBarMarkersType), eachBarMarkerTypeItems)
                    {
                        // Uses eachBarTypeRelation, so a marker shape is offered for every
                        // ShowMarkerOnEachBar choice except None.
                        Text = Strings.DisplayFormat, SortIndex = 43, SeparatorGroup = separatorFlowGroup,
                        Relation = eachBarTypeRelation
                    },

                    new SettingItemSelectorLocalized(nameof(SinglesDrawLinesMode), drawLinesModeItems.GetItemByValue((int)SinglesDrawLinesMode), drawLinesModeItems)
                    { Text = Strings.TPOShow, SortIndex = 25, SeparatorGroup = separatorSinglesGroup },

                    new SettingItemLineOptions(nameof(SinglesColor), new LineOptions
                    {
                        Color = SinglesColor.Color,
                        LineStyle = SinglesLineStyle,
                        Width = SinglesLineWidth,
                        WithCheckBox = false
                    })
                    {
                        // Singles line options, shown for SinglesDrawLinesMode positions 1 to 3.
                        Text = Strings.TPOLines,
                        SeparatorGroup = separatorSinglesGroup,
                        SortIndex = 70,
                        Relation = new SettingItemRelationVisibility(nameof(SinglesDrawLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemColor(nameof(MidPointColor), MidPointColor.Color) { Text = Strings.ShowMidPoint, WithCheckBox = true, Checked = ShowMidPoint, SeparatorGroup = separatorMidGroup, SortIndex = 74 },
                    new SettingItemSelectorLocalized(nameof(MidPointDrawLinesMode), drawLinesModeItems.GetItemByValue((int)MidPointDrawLinesMode), drawLinesModeItems)
                    { Text = Strings.TPOShow, SortIndex = 75, SeparatorGroup = separatorMidGroup, Relation = midPointRelation },

                    new SettingItemLineOptions(nameof(ExtendMidPointColor), new LineOptions
                    {
                        Color = ExtendMidPointColor.Color,
                        LineStyle = ExtendMidPointLineStyle,
                        Width = ExtendMidPointLineWidth,
                        WithCheckBox = false
                    })
                    {
                        // Mid point extension lines follow MidPointDrawLinesMode, whose own
                        // selector is gated by the mid point checkbox.
                        Text = Strings.TPOLines,
                        SeparatorGroup = separatorMidGroup,
                        SortIndex = 76,
                        Relation = new SettingItemRelationVisibility(nameof(MidPointDrawLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemBoolean(nameof(ShowProfileRowCount), ShowProfileRowCount)
                    { Text = Strings.TPODisplay, SortIndex = 76, SeparatorGroup = separatorProfileRowCountGroup },
                    new SettingItemAlignment(nameof(ProfileRowTextAligment), ProfileRowTextAligment)
                    { Text = Strings.Alignment, SortIndex = 77, SeparatorGroup = separatorProfileRowCountGroup, Relation = showProfileRowCountRelation },
                    new SettingItemPairColor(nameof(ProfileRowCountBackColor), new PairColor(ProfileRowCountBackColor.Color, ProfileRowCountForeColor.Color, Strings.FillColor, Strings.TextColor))
                    { Text = Strings.TPOCustomColor, SeparatorGroup = separatorProfileRowCountGroup, SortIndex = 78, Relation = showProfileRowCountRelation },

                    new SettingItemBoolean(nameof(ShowInitialBalance), ShowInitialBalance)
                    { Text = Strings.TPODisplay, SortIndex = 78, SeparatorGroup = separatorInitialGroup },
                    new SettingItemSelectorLocalized(nameof(InitialBalanceStyle), initialBalanceStyleItems.GetItemByValue((int)InitialBalanceStyle), initialBalanceStyleItems)
                    { Text = Strings.DisplayFormat, SortIndex = 79, SeparatorGroup = separatorInitialGroup, Relation = showInitialBalanceRelation },

                    new SettingItemBoolean(nameof(InitialBalanceShowOpenPriceMarkerOnIBBar), InitialBalanceShowOpenPriceMarkerOnIBBar)
                    {
                        Text = Strings.TPOOpen, SortIndex = 80, SeparatorGroup = separatorInitialGroup,
                        Relation = new SettingItemMultipleRelation(new[] { initialBalanceStyleRelation })
                    },

                    new SettingItemInteger(nameof(InitialBalanceKoeficient), InitialBalanceKoeficient)
                    {
                        Text = Strings.Koeficient, SortIndex = 81, Minimum = 1, Maximum = 10000,
                        SeparatorGroup = separatorInitialGroup, Relation = showInitialBalanceRelation, Visible = ShowInitialBalance
                    },

                    new SettingItemSelectorLocalized(nameof(InitialBalancePeriod), basePeriodItems.GetItemByValue(InitialBalancePeriod), basePeriodItems)
                    {
                        Text = Strings.Period, SortIndex = 82, SeparatorGroup = separatorInitialGroup, Relation = showInitialBalanceRelation,
                        Visible = ShowInitialBalance
                    },

                    new SettingItemPairColor(nameof(InitialBalanceColor), new PairColor(InitialBalanceColor.Color, InitialBalanceBorderColor.Color, Strings.FillColor, Strings.UpperPart))
                    {
                        Text = string.Format(Strings.Color), SeparatorGroup = separatorInitialGroup, SortIndex = 83, Relation = showInitialBalanceRelation
                    },

                    new SettingItemSelectorLocalized(nameof(InitialBalanceHighDrawLinesMode), drawLinesModeItems.GetItemByValue((int)InitialBalanceHighDrawLinesMode), drawLinesModeItems)
                    { Text = Strings.TPOHigh, SortIndex = 84, SeparatorGroup = separatorInitialGroup, Relation = showInitialBalanceRelation },
                    new SettingItemLineOptions(nameof(InitialBalanceHighLineColor),
                        new LineOptions { Color = InitialBalanceHighLineColor.Color, LineStyle = InitialBalanceHighLineStyle, Width = InitialBalanceHighLineWidth, WithCheckBox = false })
                    {
                        // Each of the high, mid and low line selectors is enabled by
                        // ShowInitialBalance, and each line item follows only its own selector.
                        Text = Strings.TPOLines, SeparatorGroup = separatorInitialGroup, SortIndex = 85, Relation = new SettingItemRelationVisibility(nameof(InitialBalanceHighDrawLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemSelectorLocalized(nameof(InitialBalanceMidDrawLinesMode), drawLinesModeItems.GetItemByValue((int)InitialBalanceMidDrawLinesMode), drawLinesModeItems)
                    { Text = Strings.TPOMid, SortIndex = 86, SeparatorGroup = separatorInitialGroup, Relation = showInitialBalanceRelation },
                    new SettingItemLineOptions(nameof(InitialBalanceMidLineColor),
                        new LineOptions { Color = InitialBalanceMidLineColor.Color, LineStyle = InitialBalanceMidLineStyle, Width = InitialBalanceMidLineWidth, WithCheckBox = false })
                    {
                        // Mid line options for the initial balance, shown for
                        // InitialBalanceMidDrawLinesMode positions 1 to 3.
                        Text = Strings.TPOLines, SeparatorGroup = separatorInitialGroup, SortIndex = 87, Relation = new SettingItemRelationVisibility(nameof(InitialBalanceMidDrawLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemSelectorLocalized(nameof(InitialBalanceLowDrawLinesMode), drawLinesModeItems.GetItemByValue((int)InitialBalanceLowDrawLinesMode), drawLinesModeItems)
                    { Text = Strings.TPOLow, SortIndex = 88, SeparatorGroup = separatorInitialGroup, Relation = showInitialBalanceRelation },
                    new SettingItemLineOptions(nameof(InitialBalanceLowLineColor),
                        new LineOptions { Color = InitialBalanceLowLineColor.Color, LineStyle = InitialBalanceLowLineStyle, Width = InitialBalanceLowLineWidth, WithCheckBox = false })
                    {
                        // Low line options, with the same rule keyed on
                        // InitialBalanceLowDrawLinesMode.
                        Text = Strings.TPOLines, SeparatorGroup = separatorInitialGroup, SortIndex = 89, Relation = new SettingItemRelationVisibility(nameof(InitialBalanceLowDrawLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemSelectorLocalized(nameof(InitialBalanceExtension1LinesMode), drawLinesModeItems.GetItemByValue((int)InitialBalanceExtension1LinesMode), drawLinesModeItems)
                    { Text = Strings.TPOShow, SortIndex = 80, SeparatorGroup = separatorInitialExtension1Group },
                    new SettingItemInteger(nameof(InitialBalanceExtension1Value), InitialBalanceExtension1Value) { Text = Strings.TPOCount, SortIndex = 90, SeparatorGroup = separatorInitialExtension1Group, Relation = initialBalanceExtension1Relation, Minimum = 1, Maximum = 1000, Increment = 1 },
                    new SettingItemLineOptions(nameof(InitialBalanceExtension1UpperLineColor),
                        new LineOptions { Color = InitialBalanceExtension1UpperLineColor.Color, LineStyle = InitialBalanceExtension1UpperLineStyle, Width = InitialBalanceExtension1UpperLineWidth, WithCheckBox = false })
                    {
                        // Extension counts accept 1 to 1000 in steps of 1. The count and both
                        // lines of extension 1 share initialBalanceExtension1Relation.
                        Text = Strings.TPOUp, SeparatorGroup = separatorInitialExtension1Group, SortIndex = 100, Relation = initialBalanceExtension1Relation
                    },
                    new SettingItemLineOptions(nameof(InitialBalanceExtension1BottomLineColor),
                        new LineOptions { Color = InitialBalanceExtension1BottomLineColor.Color, LineStyle = InitialBalanceExtension1BottomLineStyle, Width = InitialBalanceExtension1BottomLineWidth,
                            WithCheckBox = false })
                    {
                        // Lower line of extension 1, read back by the setter under
                        // InitialBalanceExtension1BottomLineColor.
                        Text = Strings.TPODown, SeparatorGroup = separatorInitialExtension1Group, SortIndex = 110, Relation = initialBalanceExtension1Relation
                    },

                    new SettingItemSelectorLocalized(nameof(InitialBalanceExtension2LinesMode), drawLinesModeItems.GetItemByValue((int)InitialBalanceExtension2LinesMode), drawLinesModeItems)
                    { Text = Strings.TPOShow, SortIndex = 80, SeparatorGroup = separatorInitialExtension2Group },
                    new SettingItemInteger(nameof(InitialBalanceExtension2Value), InitialBalanceExtension2Value)
                    { Text = Strings.TPOCount, SortIndex = 90, SeparatorGroup = separatorInitialExtension2Group, Relation = initialBalanceExtension2Relation, Minimum = 1, Maximum = 1000, Increment = 1 },
                    new SettingItemLineOptions(nameof(InitialBalanceExtension2UpperLineColor),
                        new LineOptions { Color = InitialBalanceExtension2UpperLineColor.Color, LineStyle = InitialBalanceExtension2UpperLineStyle, Width = InitialBalanceExtension2UpperLineWidth, WithCheckBox = false })
                    {
                        // Upper line of extension 2, tied to initialBalanceExtension2Relation.
                        Text = Strings.TPOUp, SeparatorGroup = separatorInitialExtension2Group, SortIndex = 100, Relation = initialBalanceExtension2Relation
                    },
                    new SettingItemLineOptions(nameof(InitialBalanceExtension2BottomLineColor),
                        new LineOptions { Color = InitialBalanceExtension2BottomLineColor.Color, LineStyle = InitialBalanceExtension2BottomLineStyle, Width = InitialBalanceExtension2BottomLineWidth,
                            WithCheckBox = false })
                    {
                        // Lower line of extension 2, using the same relation as its count and
                        // upper line.
                        Text = Strings.TPODown, SortIndex = 110, SeparatorGroup = separatorInitialExtension2Group, Relation = initialBalanceExtension2Relation
                    },

                    new SettingItemSelectorLocalized(nameof(InitialBalanceExtension3LinesMode), drawLinesModeItems.GetItemByValue((int)InitialBalanceExtension3LinesMode), drawLinesModeItems)
                    { Text = Strings.TPOShow, SortIndex = 80, SeparatorGroup = separatorInitialExtension3Group },
                    new SettingItemInteger(nameof(InitialBalanceExtension3Value), InitialBalanceExtension3Value)
                    { Text = Strings.TPOCount, SortIndex = 90, SeparatorGroup = separatorInitialExtension3Group, Relation = initialBalanceExtension3Relation, Minimum = 1, Maximum = 1000, Increment = 1 },
                    new SettingItemLineOptions(nameof(InitialBalanceExtension3UpperLineColor),
                        new LineOptions { Color = InitialBalanceExtension3UpperLineColor.Color, LineStyle = InitialBalanceExtension3UpperLineStyle, Width = InitialBalanceExtension3UpperLineWidth, WithCheckBox = false })
                    {
                        // Upper line of extension 3, tied to initialBalanceExtension3Relation.
                        Text = Strings.TPOUp, SeparatorGroup = separatorInitialExtension3Group, SortIndex = 100, Relation = initialBalanceExtension3Relation
                    },
                    new SettingItemLineOptions(nameof(InitialBalanceExtension3BottomLineColor),
                        new LineOptions { Color = InitialBalanceExtension3BottomLineColor.Color, LineStyle = InitialBalanceExtension3BottomLineStyle, Width = InitialBalanceExtension3BottomLineWidth,
                            WithCheckBox = false })
                    {
                        // Lower line of extension 3, using the same relation as its count and
                        // upper line.
                        Text = Strings.TPODown, SeparatorGroup = separatorInitialExtension3Group, SortIndex = 110, Relation = initialBalanceExtension3Relation
                    },

                    new SettingItemSelectorLocalized(nameof(InitialBalanceExtension4LinesMode), drawLinesModeItems.GetItemByValue((int)InitialBalanceExtension4LinesMode), drawLinesModeItems)
                    { Text = Strings.TPOShow, SortIndex = 80, SeparatorGroup = separatorInitialExtension4Group },
                    new SettingItemInteger(nameof(InitialBalanceExtension4Value), InitialBalanceExtension4Value)
                    { Text = Strings.TPOCount, SortIndex = 90, SeparatorGroup = separatorInitialExtension4Group, Relation = initialBalanceExtension4Relation, Minimum = 1, Maximum = 1000, Increment = 1 },
                    new SettingItemLineOptions(nameof(InitialBalanceExtension4UpperLineColor),
                        new LineOptions { Color = InitialBalanceExtension4UpperLineColor.Color, LineStyle = InitialBalanceExtension4UpperLineStyle, Width = InitialBalanceExtension4UpperLineWidth, WithCheckBox = false })
                    {
                        // Upper line of extension 4, tied to initialBalanceExtension4Relation.
                        Text = Strings.TPOUp, SeparatorGroup = separatorInitialExtension4Group, SortIndex = 100, Relation = initialBalanceExtension4Relation
                    },
                    new SettingItemLineOptions(nameof(InitialBalanceExtension4BottomLineColor),
                        new LineOptions { Color = InitialBalanceExtension4BottomLineColor.Color, LineStyle = InitialBalanceExtension4BottomLineStyle, Width = InitialBalanceExtension4BottomLineWidth,
                            WithCheckBox = false })
                    {
                        // Lower line of extension 4, the last item of the extension groups.
                        Text = Strings.TPODown, SeparatorGroup = separatorInitialExtension4Group, SortIndex = 110, Relation = initialBalanceExtension4Relation
                    },

                    volumeProfileGroup,

                    new SettingItemSelectorLocalized(nameof(VolumeAnalysisPOCDrawLinesMode), drawLinesModeItems.GetItemByValue((int)VolumeAnalysisPOCDrawLinesMode), drawLinesModeItems)
                    {
                        // Placed in the separator group borrowed from the nested "POC" item, which
                        // is null when that item was not found.
                        Text = Strings.TPOShow, SortIndex = 110, SeparatorGroup = separatorVolumeAnalysisPOCGroup,
                        Relation = volumeAnalysisRelation
                    },

                    new SettingItemLineOptions(nameof(VolumeAnalysisPOCLineColor), new LineOptions
                    {
                        Color = VolumeAnalysisPOCLineColor.Color,
                        LineStyle = VolumeAnalysisPOCLineStyle,
                        Width = VolumeAnalysisPOCLineWidth,
                        WithCheckBox = false
                    })
                    {
                        // Volume analysis POC lines, shown for VolumeAnalysisPOCDrawLinesMode
                        // positions 1 to 3.
                        Text = Strings.TPOLines,
                        SeparatorGroup = separatorVolumeAnalysisPOCGroup,
                        SortIndex = 120,
                        Relation = new SettingItemRelationVisibility(nameof(VolumeAnalysisPOCDrawLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemSelectorLocalized(nameof(VolumeAnalysisValueAreaDrawLinesMode), drawLinesModeItems.GetItemByValue((int)VolumeAnalysisValueAreaDrawLinesMode), drawLinesModeItems)
                    {
                        // Placed in the group borrowed from the nested "ValueArea" item, and
                        // shares volumeAnalysisRelation with the POC line selector.
                        Text = Strings.TPOShow, SortIndex = 130, SeparatorGroup = separatorVolumeAnalysisValueAreaGroup,
                        Relation = volumeAnalysisRelation
                    },

                    new SettingItemLineOptions(nameof(VolumeAnalysisValueAreaLineColor),
                        new LineOptions { Color = VolumeAnalysisValueAreaLineColor.Color,
                            LineStyle = VolumeAnalysisValueAreaLineStyle, Width = VolumeAnalysisValueAreaLineWidth,
                            WithCheckBox = false })
                    {
                        // Value area line options for volume analysis, following
                        // VolumeAnalysisValueAreaDrawLinesMode positions 1 to 3.
                        Text = Strings.TPOLines,
                        SeparatorGroup = separatorVolumeAnalysisValueAreaGroup,
                        SortIndex = 140,
                        Relation = new SettingItemRelationVisibility(nameof(VolumeAnalysisValueAreaDrawLinesMode), drawLinesModeItems[1], drawLinesModeItems[2], drawLinesModeItems[3])
                    },

                    new SettingItemBoolean(nameof(SynhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep), SynhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep)
                    {
                        Text = Strings.TPOSynchronize,
                        SortIndex = 90,
                        SeparatorGroup = new SettingItemSeparatorGroup(null, 0)
                    }
                };

                // The returned list is new on each call, and its items only hold copies of values,
                // so edits reach the properties only through the setter.
                return items;
            }
            // Each block looks up one item by name and updates its property only when the item is
            // found. Absent items leave their property unchanged, so a partial list updates only
            // the options it names. Blocks using an is-pattern also skip items of another type,
            // while blocks testing only for null cast Value directly and throw if it holds a
            // different type.
            set
            {
                //General
                var fixedRatio = value.GetItemByName(nameof(FixedRatio));
                // FixedRatio expects Value to hold a boxed bool.
                if (fixedRatio != null) FixedRatio = (bool)fixedRatio.Value;

                var synhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep = value.GetItemByName(nameof(SynhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep));
                if (synhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep != null) SynhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep = (bool)synhronizeVolumeAnalysisCustomeStepWithTPOCustomeStep.Value;

                var showValueArea = value.GetItemByName(nameof(ShowValueArea));
                if (showValueArea != null) ShowValueArea = (bool)showValueArea.Value;

                // Selector values take three steps. Value is the chosen SelectItem, its Value is
                // unboxed to int, and the int is cast to the enum. For example, picking the
                // drawLinesModeItems entry with value 2 yields the TPODrawLinesMode whose
                // underlying value is 2.
                if (value.GetItemByName(nameof(ValueAreaLinesMode)) is SettingItemSelectorLocalized valueAreaLineMode) ValueAreaLinesMode = (TPODrawLinesMode)(int)((SelectItem)valueAreaLineMode.Value).Value;

                if (value.GetItemByName(nameof(POCDrawLinesMode)) is SettingItemSelectorLocalized pocDrawLineMode) POCDrawLinesMode = (TPODrawLinesMode)(int)((SelectItem)pocDrawLineMode.Value).Value;

                var valueAreaPercent = value.GetItemByName(nameof(ValueAreaPercent));
                // This reverses the getter's scaling: the whole percent is unboxed as int, widened
                // to double and divided by 100. For example, 70 becomes 0.7. A stored 0.683 is
                // shown as 68 and comes back as 0.68, so precision below one percent is lost on a
                // round trip.
                if (valueAreaPercent != null) ValueAreaPercent = (double)(int)valueAreaPercent.Value / 100;

                if (value.GetItemByName(nameof(SinglesDrawLinesMode)) is SettingItemSelectorLocalized singlesDrawLineMode) SinglesDrawLinesMode = (TPODrawLinesMode)(int)((SelectItem)singlesDrawLineMode.Value).Value;

                if (value.GetItemByName(nameof(OutOfValueAreaColoringMode)) is SettingItemSelectorLocalized outOfValueAreaModeColoring) OutOfValueAreaColoringMode = (TPOOutOfValueAreaColoringMode)(int)((SelectItem)outOfValueAreaModeColoring.Value).Value;

                // Color1 goes to the custom text color and Color2 to the custom back color, the
                // same order the getter used when building the pair.
                if (value.GetItemByName(nameof(OutOfValueAreaCustomTextColor)) is SettingItemPairColor outOfValueAreaCustomStyleCustomColors) { OutOfValueAreaCustomTextColor.Color = ((PairColor)outOfValueAreaCustomStyleCustomColors.Value).Color1; OutOfValueAreaCustomBackColor.Color = ((PairColor)outOfValueAreaCustomStyleCustomColors.Value).Color2; }

                // Line options unpack into three properties: color, line style and width.
                if (value.GetItemByName(nameof(SinglesColor)) is SettingItemLineOptions singlesColor) { SinglesColor.Color = ((LineOptions)singlesColor.Value).Color; SinglesLineStyle = ((LineOptions)singlesColor.Value).LineStyle; SinglesLineWidth = ((LineOptions)singlesColor.Value).Width; }

                if (value.GetItemByName(nameof(VAHVALColor)) is SettingItemLineOptions vahvalColor) { VAHVALColor.Color = ((LineOptions)vahvalColor.Value).Color; VAHVALLineStyle = ((LineOptions)vahvalColor.Value).LineStyle; VAHVALLineWidth = ((LineOptions)vahvalColor.Value).Width; }

                if (value.GetItemByName(nameof(POCColor)) is SettingItemLineOptions pocColor) { POCColor.Color = ((LineOptions)pocColor.Value).Color; POCLineStyle = ((LineOptions)pocColor.Value).LineStyle; POCLineWidth = ((LineOptions)pocColor.Value).Width; }

                var showBar = value.GetItemByName(nameof(ShowBar));
                if (showBar != null) ShowBar = (bool)showBar.Value;

                if (value.GetItemByName(nameof(POCType)) is SettingItemSelectorLocalized poctype) POCType = (TPOChartPOCType)(int)((SelectItem)poctype.Value).Value;

                // ColoringMode and DisplayStyle are assigned from the chosen values, not from list
                // positions, so the reversed order of displayStyleItems has no effect here.
                if (value.GetItemByName(nameof(ColoringMode)) is SettingItemSelectorLocalized coloringMode) ColoringMode = (TPOChartColoringMode)(int)((SelectItem)coloringMode.Value).Value;

                if (value.GetItemByName(nameof(DisplayStyle)) is SettingItemSelectorLocalized displayStyle) DisplayStyle = (TPOChartDisplayStyle)(int)((SelectItem)displayStyle.Value).Value;

                if (value.GetItemByName(nameof(VAPositionType)) is SettingItemSelectorLocalized vaPosition) VAPositionType = (TPOChartVAProfilePosition)(int)((SelectItem)vaPosition.Value).Value;

                var vaWidthPercent = value.GetItemByName(nameof(VAWidthPercentage));
                // VAWidthPercentage is taken as a plain int, with no range check in this setter.
                if (vaWidthPercent != null) VAWidthPercentage = (int)vaWidthPercent.Value;

                // The SelectItem value reaches ShowMarkerOnEachBar, not its position. Picking
                // OpenAndClose stores value 4, and Half stores 3.
                if (value.GetItemByName(nameof(ShowMarkerOnEachBar)) is SettingItemSelectorLocalized showMarkerOnEachBar) ShowMarkerOnEachBar = (TPOChartBarPriceType)(int)((SelectItem)showMarkerOnEachBar.Value).Value;

                // The color item carries two values: its color goes to OpenMarkerColor and its
                // checkbox to ShowOpenMarkers, matching Checked = ShowOpenMarkers in the getter.
                if (value.GetItemByName(nameof(OpenMarkerColor)) is SettingItemColor openMarkerColor) { OpenMarkerColor.Color = openMarkerColor.GetValue<Color>(); ShowOpenMarkers = openMarkerColor.Checked; }

                if (value.GetItemByName(nameof(OpenMarkerBorderColor)) is SettingItemColor openMarkerBorderColor) { OpenMarkerBorderColor.Color = openMarkerBorderColor.GetValue<Color>(); }

                // OpenMarkersType receives the SelectItem value, so Triangle arrives as 2 and Line
                // as 1.
                if (value.GetItemByName(nameof(OpenMarkersType)) is SettingItemSelectorLocalized openMarkersType) OpenMarkersType = (TPOChartMarkerType)(int)((SelectItem)openMarkersType.Value).Value;

                if (value.GetItemByName(nameof(OpenMarkersDrawLinesMode)) is SettingItemSelectorLocalized openMarkerDrawLinesMode) OpenMarkersDrawLinesMode = (TPODrawLinesMode)(int)((SelectItem)openMarkerDrawLinesMode.Value).Value;

                // Extended open-marker lines unpack color, style and width from the same
                // LineOptions value.
                if (value.GetItemByName(nameof(ExtendOpenMarkersColor)) is SettingItemLineOptions extendOpenMarkersColor) { ExtendOpenMarkersColor.Color = ((LineOptions)(extendOpenMarkersColor).Value).Color; ExtendOpenMarkersLineStyle = ((LineOptions)(extendOpenMarkersColor).Value).LineStyle; ExtendOpenMarkersLineWidth = ((LineOptions)(extendOpenMarkersColor).Value).Width; }

                // Same two-part read for the close marker: its color, plus ShowCloseMarkers from
                // the checkbox.
                if (value.GetItemByName(nameof(CloseMarkerColor)) is SettingItemColor closeMarkerColor) { CloseMarkerColor.Color = closeMarkerColor.GetValue<Color>(); ShowCloseMarkers = closeMarkerColor.Checked; }

                if (value.GetItemByName(nameof(CloseMarkerBorderColor)) is SettingItemColor closeMarkerBorderColor) { CloseMarkerBorderColor.Color = closeMarkerBorderColor.GetValue<Color>(); }

                if (value.GetItemByName(nameof(CloseMarkersType)) is SettingItemSelectorLocalized closeMarkersType) CloseMarkersType = (TPOChartMarkerType)(int)((SelectItem)closeMarkersType.Value).Value;

                if (value.GetItemByName(nameof(CloseMarkersDrawLinesMode)) is SettingItemSelectorLocalized closeMarkersDrawLinesMode) CloseMarkersDrawLinesMode = (TPODrawLinesMode)(int)((SelectItem)closeMarkersDrawLinesMode.Value).Value;

                if (value.GetItemByName(nameof(ExtendCloseMarkersColor)) is SettingItemLineOptions extendCloseMarkerColor) { ExtendCloseMarkersColor.Color = ((LineOptions)extendCloseMarkerColor.Value).Color; ExtendCloseMarkersLineStyle = ((LineOptions)extendCloseMarkerColor.Value).LineStyle; ExtendCloseMarkersLineWidth = ((LineOptions)extendCloseMarkerColor.Value).Width; }

                // For each per-bar marker pair, Color1 is the fill color and Color2 the border
                // color.
                if (value.GetItemByName(nameof(EachBarMarkerOpenColor)) is SettingItemPairColor eachBarMarkerOpenColor) { EachBarMarkerOpenColor.Color = ((PairColor)eachBarMarkerOpenColor.Value).Color1; EachBarMarkerOpenBorderColor.Color = ((PairColor)eachBarMarkerOpenColor.Value).Color2; }

                if (value.GetItemByName(nameof(EachBarMarkerCloseColor)) is SettingItemPairColor eachBarMarkerCloseColor) { EachBarMarkerCloseColor.Color = ((PairColor)eachBarMarkerCloseColor.Value).Color1; EachBarMarkerCloseBorderColor.Color = ((PairColor)eachBarMarkerCloseColor.Value).Color2; }

                if (value.GetItemByName(nameof(EachBarMarkerHalfBackColor)) is SettingItemPairColor eachBarMarkerHalfColor) { EachBarMarkerHalfBackColor.Color = ((PairColor)eachBarMarkerHalfColor.Value).Color1; EachBarMarkerHalfBackBorderColor.Color = ((PairColor)eachBarMarkerHalfColor.Value).Color2; }

                // The per-bar marker type comes from the Point/Line list but is stored in the
                // TPOChartMarkerType enum.
                if (value.GetItemByName(nameof(EachBarMarkersType)) is SettingItemSelectorLocalized eachBarType) EachBarMarkersType = (TPOChartMarkerType)(int)((SelectItem)eachBarType.Value).Value;

                var showInitialBalance = value.GetItemByName(nameof(ShowInitialBalance));
                if (showInitialBalance != null) ShowInitialBalance = (bool)showInitialBalance.Value;

                var initialBalanceShowOpenPriceMarkerOnIBBar = value.GetItemByName(nameof(InitialBalanceShowOpenPriceMarkerOnIBBar));
                if (initialBalanceShowOpenPriceMarkerOnIBBar != null) InitialBalanceShowOpenPriceMarkerOnIBBar = (bool)initialBalanceShowOpenPriceMarkerOnIBBar.Value;

                var showProfileRowCount = value.GetItemByName(nameof(ShowProfileRowCount));
                if (showProfileRowCount != null) ShowProfileRowCount = (bool)showProfileRowCount.Value;

                // The name here is a string literal rather than nameof. It matches the getter's
                // nameof(BuildFromKoeficient), but renaming the property would not update this
                // lookup.
                if (value.GetItemByName("BuildFromKoeficient") is SettingItemInteger buildFromKoeficient) BuildFromKoeficient = (int)buildFromKoeficient.Value;

                if (value.GetItemByName(nameof(ProfileKoeficient)) is SettingItemInteger profileKoeficient) ProfileKoeficient = (int)profileKoeficient.Value;

                if (value.GetItemByName(nameof(InitialBalanceKoeficient)) is SettingItemInteger initialBalanceKoeficient) InitialBalanceKoeficient = (int)initialBalanceKoeficient.Value;

                // Value holds the int the getter stored and is unboxed directly to BasePeriod,
                // which the runtime permits when BasePeriod's underlying type is int.
                if (value.GetItemByName(nameof(BuildFromPeriod)) is SettingItemInteger buildFromPeriod) BuildFromPeriod = (BasePeriod)buildFromPeriod.Value;

                if (value.GetItemByName(nameof(ProfilePeriod)) is SettingItemInteger profilePeriod) ProfilePeriod = (BasePeriod)profilePeriod.Value;

                // This period comes from a selector, so it goes through SelectItem.Value and int
                // like the other selectors, unlike the Internal integer periods above.
                if (value.GetItemByName(nameof(InitialBalancePeriod)) is SettingItemSelectorLocalized initBalancePeriod) InitialBalancePeriod = (BasePeriod)(int)((SelectItem)initBalancePeriod.Value).Value;

                if (value.GetItemByName(nameof(InitialBalanceStyle)) is SettingItemSelectorLocalized initialBalanceStyle) InitialBalanceStyle = (TPOChartInitialBalanceStyle)(int)((SelectItem)initialBalanceStyle.Value).Value;

                // Each initial balance level is read as a pair: first its lines-mode selector,
                // then its line options.
                if (value.GetItemByName(nameof(InitialBalanceHighDrawLinesMode)) is SettingItemSelectorLocalized initialBalanceHighLineMode) {InitialBalanceHighDrawLinesMode = (TPODrawLinesMode)(int)((SelectItem)initialBalanceHighLineMode.Value).Value; }

                if (value.GetItemByName(nameof(InitialBalanceHighLineColor)) is SettingItemLineOptions initialBalanceHighLineColor) { InitialBalanceHighLineColor.Color = ((LineOptions)initialBalanceHighLineColor.Value).Color; InitialBalanceHighLineStyle = ((LineOptions)initialBalanceHighLineColor.Value).LineStyle; InitialBalanceHighLineWidth = ((LineOptions)initialBalanceHighLineColor.Value).Width; }

                if (value.GetItemByName(nameof(InitialBalanceLowDrawLinesMode)) is SettingItemSelectorLocalized initialBalanceLowLineMode) {InitialBalanceLowDrawLinesMode = (TPODrawLinesMode)(int)((SelectItem)initialBalanceLowLineMode.Value).Value; }

                if (value.GetItemByName(nameof(InitialBalanceLowLineColor)) is SettingItemLineOptions initialBalanceLowLineColor) { InitialBalanceLowLineColor.Color = ((LineOptions)initialBalanceLowLineColor.Value).Color; InitialBalanceLowLineStyle = ((LineOptions)initialBalanceLowLineColor.Value).LineStyle; InitialBalanceLowLineWidth = ((LineOptions)initialBalanceLowLineColor.Value).Width; }

                if (value.GetItemByName(nameof(InitialBalanceMidDrawLinesMode)) is SettingItemSelectorLocalized initialBalanceMidLineMode) {InitialBalanceMidDrawLinesMode = (TPODrawLinesMode)(int)((SelectItem)initialBalanceMidLineMode.Value).Value; }

                if (value.GetItemByName(nameof(InitialBalanceMidLineColor)) is SettingItemLineOptions initialBalanceMidLineColor) { InitialBalanceMidLineColor.Color = ((LineOptions)initialBalanceMidLineColor.Value).Color; InitialBalanceMidLineStyle = ((LineOptions)initialBalanceMidLineColor.Value).LineStyle; InitialBalanceMidLineWidth = ((LineOptions)initialBalanceMidLineColor.Value).Width; }

                // The four extension line modes are read together, before the extension counts and
                // line options.
                if (value.GetItemByName(nameof(InitialBalanceExtension1LinesMode)) is SettingItemSelectorLocalized initialBalanceExtension1LineMode) {InitialBalanceExtension1LinesMode = (TPODrawLinesMode)(int)((SelectItem)initialBalanceExtension1LineMode.Value).Value; }

                if (value.GetItemByName(nameof(InitialBalanceExtension2LinesMode)) is SettingItemSelectorLocalized initialBalanceExtension2LineMode) {InitialBalanceExtension2LinesMode = (TPODrawLinesMode)(int)((SelectItem)initialBalanceExtension2LineMode.Value).Value; }

                if (value.GetItemByName(nameof(InitialBalanceExtension3LinesMode)) is SettingItemSelectorLocalized initialBalanceExtension3LineMode) {InitialBalanceExtension3LinesMode = (TPODrawLinesMode)(int)((SelectItem)initialBalanceExtension3LineMode.Value).Value; }

                if (value.GetItemByName(nameof(InitialBalanceExtension4LinesMode)) is SettingItemSelectorLocalized initialBalanceExtension4LineMode) {InitialBalanceExtension4LinesMode = (TPODrawLinesMode)(int)((SelectItem)initialBalanceExtension4LineMode.Value).Value; }

                // Extension counts are unboxed as int. The getter's Minimum of 1 and Maximum of
                // 1000 are not checked again here.
                if (value.GetItemByName(nameof(InitialBalanceExtension1Value)) is SettingItemInteger initialBalanceExtension1Value) InitialBalanceExtension1Value = (int)initialBalanceExtension1Value.Value;

                // The upper and bottom lines of each extension unpack into color, style and width
                // like every other line option.
                if (value.GetItemByName(nameof(InitialBalanceExtension1UpperLineColor)) is SettingItemLineOptions initialBalanceExtension1UpperLineColor) { InitialBalanceExtension1UpperLineColor.Color = ((LineOptions)initialBalanceExtension1UpperLineColor.Value).Color; InitialBalanceExtension1UpperLineStyle = ((LineOptions)initialBalanceExtension1UpperLineColor.Value).LineStyle; InitialBalanceExtension1UpperLineWidth = ((LineOptions)initialBalanceExtension1UpperLineColor.Value).Width; }

                if (value.GetItemByName(nameof(InitialBalanceExtension1BottomLineColor)) is SettingItemLineOptions initialBalanceExtension1BottomLineColor) { InitialBalanceExtension1BottomLineColor.Color = ((LineOptions)initialBalanceExtension1BottomLineColor.Value).Color; InitialBalanceExtension1BottomLineStyle = ((LineOptions)initialBalanceExtension1BottomLineColor.Value).LineStyle; InitialBalanceExtension1BottomLineWidth = ((LineOptions)initialBalanceExtension1BottomLineColor.Value).Width; }

                if (value.GetItemByName(nameof(InitialBalanceExtension2Value)) is SettingItemInteger initialBalanceExtension2Value) InitialBalanceExtension2Value = (int)initialBalanceExtension2Value.Value;

                if (value.GetItemByName(nameof(InitialBalanceExtension2UpperLineColor)) is SettingItemLineOptions initialBalanceExtension2UpperLineColor) { InitialBalanceExtension2UpperLineColor.Color = ((LineOptions)initialBalanceExtension2UpperLineColor.Value).Color; InitialBalanceExtension2UpperLineStyle = ((LineOptions)initialBalanceExtension2UpperLineColor.Value).LineStyle; InitialBalanceExtension2UpperLineWidth = ((LineOptions)initialBalanceExtension2UpperLineColor.Value).Width; }

                if (value.GetItemByName(nameof(InitialBalanceExtension2BottomLineColor)) is SettingItemLineOptions initialBalanceExtension2BottomLineColor) { InitialBalanceExtension2BottomLineColor.Color = ((LineOptions)initialBalanceExtension2BottomLineColor.Value).Color; InitialBalanceExtension2BottomLineStyle = ((LineOptions)initialBalanceExtension2BottomLineColor.Value).LineStyle; InitialBalanceExtension2BottomLineWidth = ((LineOptions)initialBalanceExtension2BottomLineColor.Value).Width; }

                if (value.GetItemByName(nameof(InitialBalanceExtension3Value)) is SettingItemInteger initialBalanceExtension3Value) InitialBalanceExtension3Value = (int)initialBalanceExtension3Value.Value;

                if (value.GetItemByName(nameof(InitialBalanceExtension3UpperLineColor)) is SettingItemLineOptions initialBalanceExtension3UpperLineColor) { InitialBalanceExtension3UpperLineColor.Color = ((LineOptions)initialBalanceExtension3UpperLineColor.Value).Color; InitialBalanceExtension3UpperLineStyle = ((LineOptions)initialBalanceExtension3UpperLineColor.Value).LineStyle; InitialBalanceExtension3UpperLineWidth = ((LineOptions)initialBalanceExtension3UpperLineColor.Value).Width; }

                if (value.GetItemByName(nameof(InitialBalanceExtension3BottomLineColor)) is SettingItemLineOptions initialBalanceExtension3BottomLineColor) { InitialBalanceExtension3BottomLineColor.Color = ((LineOptions)initialBalanceExtension3BottomLineColor.Value).Color; InitialBalanceExtension3BottomLineStyle = ((LineOptions)initialBalanceExtension3BottomLineColor.Value).LineStyle; InitialBalanceExtension3BottomLineWidth = ((LineOptions)initialBalanceExtension3BottomLineColor.Value).Width; }

                if (value.GetItemByName(nameof(InitialBalanceExtension4Value)) is SettingItemInteger initialBalanceExtension4Value) InitialBalanceExtension4Value = (int)initialBalanceExtension4Value.Value;

                if (value.GetItemByName(nameof(InitialBalanceExtension4UpperLineColor)) is SettingItemLineOptions initialBalanceExtension4UpperLineColor) { InitialBalanceExtension4UpperLineColor.Color = ((LineOptions)initialBalanceExtension4UpperLineColor.Value).Color; InitialBalanceExtension4UpperLineStyle = ((LineOptions)initialBalanceExtension4UpperLineColor.Value).LineStyle; InitialBalanceExtension4UpperLineWidth = ((LineOptions)initialBalanceExtension4UpperLineColor.Value).Width; }

                if (value.GetItemByName(nameof(InitialBalanceExtension4BottomLineColor)) is SettingItemLineOptions initialBalanceExtension4BottomLineColor) { InitialBalanceExtension4BottomLineColor.Color = ((LineOptions)initialBalanceExtension4BottomLineColor.Value).Color; InitialBalanceExtension4BottomLineStyle = ((LineOptions)initialBalanceExtension4BottomLineColor.Value).LineStyle; InitialBalanceExtension4BottomLineWidth = ((LineOptions)initialBalanceExtension4BottomLineColor.Value).Width; }

                // Both patterns must match: the item must be a range selector and its Value a
                // DateTimeRange. A null or differently typed Value leaves HistoryRange unchanged.
                if (value.GetItemByName(nameof(HistoryRange)) is SettingItemRangeSelector historyRange)
                    if (historyRange.Value is DateTimeRange range)
                        HistoryRange = range;

                var useCustomStep = value.GetItemByName(nameof(UseCustomStep));
                // UseCustomStep and CustomStep come from the Internal items in the getter.
                if (useCustomStep != null) UseCustomStep = (bool)useCustomStep.Value;

                if (value.GetItemByName(nameof(CustomStep)) is SettingItemInteger customStep) CustomStep = (int)customStep.Value;

                // Mid point follows the marker pattern: its color, plus ShowMidPoint from the
                // checkbox.
                if (value.GetItemByName(nameof(MidPointColor)) is SettingItemColor midPointColor) { MidPointColor.Color = midPointColor.GetValue<Color>(); ShowMidPoint = midPointColor.Checked; }

                if (value.GetItemByName(nameof(MidPointDrawLinesMode)) is SettingItemSelectorLocalized midPointDrawLineMode) {MidPointDrawLinesMode = (TPODrawLinesMode)(int)((SelectItem)midPointDrawLineMode.Value).Value; }

                if (value.GetItemByName(nameof(ExtendMidPointColor)) is SettingItemLineOptions extendMidPointColor) { ExtendMidPointColor.Color = ((LineOptions)extendMidPointColor.Value).Color; ExtendMidPointLineStyle = ((LineOptions)extendMidPointColor.Value).LineStyle; ExtendMidPointLineWidth = ((LineOptions)extendMidPointColor.Value).Width; }

                // The frame color is assigned directly, because the getter passed
                // ProfileFrameColorHovered itself rather than its .Color.
                if (value.GetItemByName(nameof(ProfileFrameColorHovered)) is SettingItemLineOptions profileFrameHoverColor) { ProfileFrameColorHovered = ((LineOptions)(profileFrameHoverColor.Value)).Color; ProfileFrameStyleHovered = ((LineOptions)(profileFrameHoverColor.Value)).LineStyle; ProfileFrameWidthHovered = ((LineOptions)(profileFrameHoverColor.Value)).Width; }

                if (value.GetItemByName(nameof(ProfileFrameColorSelected)) is SettingItemLineOptions profileFrameSelectedColor) { ProfileFrameColorSelected = ((LineOptions)(profileFrameSelectedColor.Value)).Color; ProfileFrameStyleSelected = ((LineOptions)(profileFrameSelectedColor.Value)).LineStyle; ProfileFrameWidthSelected = ((LineOptions)(profileFrameSelectedColor.Value)).Width; }

                // Plain color items are unboxed straight to Color, while the open, close and mid
                // point items use GetValue<Color>() instead.
                if (value.GetItemByName(nameof(LetterHoveredBackgroundColor)) is SettingItemColor letterHoveredBackgroundColor) LetterHoveredBackgroundColor.Color = (Color)letterHoveredBackgroundColor.Value;

                if (value.GetItemByName(nameof(LetterBorderColor)) is SettingItemColor letterBorderColor) LetterBorderColor.Color = (Color)letterBorderColor.Value;

                if (value.GetItemByName(nameof(SingleProfileColor)) is SettingItemColor singleProfileFillColor) SingleProfileColor.Color = (Color)singleProfileFillColor.Value;

                if (value.GetItemByName(nameof(SingleProfileTextColor)) is SettingItemColor sigleProfileTextColor) SingleProfileTextColor.Color = (Color)sigleProfileTextColor.Value;

                if (value.GetItemByName(nameof(VolumeColor)) is SettingItemColor volumeFillColor) VolumeColor.Color = (Color)volumeFillColor.Value;

                if (value.GetItemByName(nameof(VolumeTextColor)) is SettingItemColor volumeTextColor) VolumeTextColor.Color = (Color)volumeTextColor.Value;

                if (value.GetItemByName(nameof(HeatmapTextColor)) is SettingItemColor heatmapTextColor) HeatmapTextColor.Color = (Color)heatmapTextColor.Value;

                // Delta and bar pairs split into the up color from Color1 and the down color from
                // Color2, matching the Bullish and Bearish order in the getter.
                if (value.GetItemByName(nameof(DeltaUpColor)) is SettingItemPairColor deltaColor) { DeltaUpColor.Color = ((PairColor)deltaColor.Value).Color1; DeltaDownColor.Color = ((PairColor)deltaColor.Value).Color2; }

                if (value.GetItemByName(nameof(DeltaUpTextColor)) is SettingItemPairColor deltaTextColor) { DeltaUpTextColor.Color = ((PairColor)deltaTextColor.Value).Color1; DeltaDownTextColor.Color = ((PairColor)deltaTextColor.Value).Color2; }

                if (value.GetItemByName(nameof(DeltaNoneColor)) is SettingItemColor deltaNoneColor) DeltaNoneColor.Color = (Color)deltaNoneColor.Value;

                if (value.GetItemByName(nameof(DeltaNoneTextColor)) is SettingItemColor deltaNoneTextColor) DeltaNoneTextColor.Color = (Color)deltaNoneTextColor.Value;

                // Color1 is the initial balance fill and Color2 its border.
                if (value.GetItemByName(nameof(InitialBalanceColor)) is SettingItemPairColor initialBalanceColor) { InitialBalanceColor.Color = ((PairColor)initialBalanceColor.Value).Color1; InitialBalanceBorderColor.Color = ((PairColor)initialBalanceColor.Value).Color2; }

                if (value.GetItemByName(nameof(BarUpColor)) is SettingItemPairColor barColor) { BarUpColor.Color = ((PairColor)barColor.Value).Color1; BarDownColor.Color = ((PairColor)barColor.Value).Color2; }

                if (value.GetItemByName(nameof(BarUpTextColor)) is SettingItemPairColor barTextColor) { BarUpTextColor.Color = ((PairColor)barTextColor.Value).Color1; BarDownTextColor.Color = ((PairColor)barTextColor.Value).Color2; }

                if (value.GetItemByName(nameof(ShowBarBarUpColor)) is SettingItemPairColor showBarFillColor) { ShowBarBarUpColor.Color = ((PairColor)showBarFillColor.Value).Color1; ShowBarBarDownColor.Color = ((PairColor)showBarFillColor.Value).Color2; }

                if (value.GetItemByName(nameof(ShowBarBarUpBorderColor)) is SettingItemPairColor showBarBorderColor) { ShowBarBarUpBorderColor.Color = ((PairColor)showBarBorderColor.Value).Color1; ShowBarBarDownBorderColor.Color = ((PairColor)showBarBorderColor.Value).Color2; }

                // Color1 is the row count back color and Color2 the fore color, matching the
                // FillColor and TextColor labels in the getter.
                if (value.GetItemByName(nameof(ProfileRowCountBackColor)) is SettingItemPairColor profileRowCountColor) { ProfileRowCountBackColor.Color = ((PairColor)profileRowCountColor.Value).Color1; ProfileRowCountForeColor.Color = ((PairColor)profileRowCountColor.Value).Color2; }

                // The alignment value is cast straight to NativeAlignment.
                if (value.GetItemByName(nameof(ProfileRowTextAligment)) is SettingItemAlignment profileRowTextColor) ProfileRowTextAligment = (NativeAlignment)profileRowTextColor.Value;

                if (value.GetItemByName(nameof(BarNoneColor)) is SettingItemColor barNoneColor) BarNoneColor.Color = (Color)barNoneColor.Value;

                if (value.GetItemByName(nameof(BarNoneTextColor)) is SettingItemColor barNoneTextColor) BarNoneTextColor.Color = (Color)barNoneTextColor.Value;

                if (value.GetItemByName(nameof(POCColor)) is SettingItemColor pocFill) POCColor.Color = (Color)pocFill.Value;

                if (value.GetItemByName(nameof(Font)) is SettingItemFont font) Font = (System.Drawing.Font)font.Value;

                if (value.GetItemByName(nameof(POCFinalColor)) is SettingItemColor pocFinalColor) POCFinalColor.Color = (Color)pocFinalColor.Value;

                if (value.GetItemByName(nameof(POCMigratingColor)) is SettingItemColor pocMigratingColor) POCMigratingColor.Color = (Color)pocMigratingColor.Value;

                // Volume analysis POC and value area lines are stored at the TPO level, outside
                // the nested volume profile list.
                if (value.GetItemByName(nameof(VolumeAnalysisPOCDrawLinesMode)) is SettingItemSelectorLocalized volumeAnalysisPOCLineMode) { VolumeAnalysisPOCDrawLinesMode = (TPODrawLinesMode)(int)((SelectItem)volumeAnalysisPOCLineMode.Value).Value; }

                if (value.GetItemByName(nameof(VolumeAnalysisPOCLineColor)) is SettingItemLineOptions volumeAnalysisPOCLineColor) { VolumeAnalysisPOCLineColor.Color = ((LineOptions)volumeAnalysisPOCLineColor.Value).Color; VolumeAnalysisPOCLineStyle = ((LineOptions)volumeAnalysisPOCLineColor.Value).LineStyle; VolumeAnalysisPOCLineWidth = ((LineOptions)volumeAnalysisPOCLineColor.Value).Width; }

                if (value.GetItemByName(nameof(VolumeAnalysisValueAreaDrawLinesMode)) is SettingItemSelectorLocalized volumeAnalysisValueAreaLineMode) { VolumeAnalysisValueAreaDrawLinesMode = (TPODrawLinesMode)(int)((SelectItem)volumeAnalysisValueAreaLineMode.Value).Value; }

                if (value.GetItemByName(nameof(VolumeAnalysisValueAreaLineColor)) is SettingItemLineOptions volumeAnalysisValueAreaLineColor) { VolumeAnalysisValueAreaLineColor.Color = ((LineOptions)volumeAnalysisValueAreaLineColor.Value).Color; VolumeAnalysisValueAreaLineStyle = ((LineOptions)volumeAnalysisValueAreaLineColor.Value).LineStyle; VolumeAnalysisValueAreaLineWidth = ((LineOptions)volumeAnalysisValueAreaLineColor.Value).Width; }

                // Assigns the whole nested list from the group named "Settings" back to
                // VolumeProfileContentSettings.Settings.
                if (value.GetItemByName(nameof(VolumeProfileContentSettings.Settings)) is SettingItemGroup volumeProfileSettings) VolumeProfileContentSettings.Settings = (IList<SettingItem>)volumeProfileSettings.Value;
            }
        }
        #endregion

        #endregion Properties
    }
}
