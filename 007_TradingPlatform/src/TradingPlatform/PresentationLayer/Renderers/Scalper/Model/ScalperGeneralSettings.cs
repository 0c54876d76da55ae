/*
 * Holds the general scalper options: font, main and alternative colors, group cancellation mode,
 * cancel priority, SL/TP and stop-instead-of-limit flags, redraw delay and scroll step. It exposes
 * them through ICustomizable. The Settings getter builds a new list of setting items from the
 * current values on each read. The setter looks items up under the same names the getter used and
 * copies any it finds into the fields. The alternative coloring items are offered and read back
 * only while AllowAlternativeColoring is true. Colors start from the selected theme, and
 * ThemeChanged overwrites them.
 */
using g;
using System;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Model
{
    public class ScalperGeneralSettings : ICustomizable
    {
        /// <summary>
        /// GridType defaults to horizontal and is not among the items that Settings exposes.
        /// </summary>
        public GridType GridType = GridType.Horizontal;
        public Font MainTextFont;
        /// <summary>
        /// These holders are created once in the constructor. ThemeChanged and the Settings setter
        /// replace their Color value, not the holder objects.
        /// </summary>
        public ColorResource BackgroundColor, MainTextColor;
        public ColorResource AlternativeBackgroundColor, AlternativeMainTextColor;

        private bool useAlternativeColoring;
        private bool allowAlternativeColoring = false;
        private ScalperGroupCancellationMode ordersGroupCancellationMode;
        /// <summary>
        /// Neither priority is assigned in the constructor, so both start at the enum default. Only
        /// CancelationPriority appears in Settings.
        /// </summary>
        public ScalperPopType CancelationPriority, ModificationOrderPriority;
        private bool allowNewSLTP;
        private bool useStopInsteadLimit;
        private IFormattedValueProvider formattedValueProvider;
        private int ticksToScroll;
        private int redrawDelayMs;

        /// <summary>
        /// Properties with a private setter change only through the constructor or the Settings
        /// setter.
        /// </summary>
        public bool UseAlternativeColoring { get => useAlternativeColoring; private set => useAlternativeColoring = value; }
        public bool AllowAlternativeColoring { get => allowAlternativeColoring; set => allowAlternativeColoring = value; }

        public ScalperGroupCancellationMode OrdersGroupCancellationMode { get => ordersGroupCancellationMode; private set => ordersGroupCancellationMode = value; }
        public bool AllowNewSLTP { get => allowNewSLTP; private set => allowNewSLTP = value; }
        public bool UseStopInsteadLimit { get => useStopInsteadLimit; private set => useStopInsteadLimit = value; }
        /// <summary>
        /// FormattedValueProvider is never assigned in this class, so it stays null until other
        /// code in the assembly sets it.
        /// </summary>
        internal IFormattedValueProvider FormattedValueProvider { get => formattedValueProvider; set => formattedValueProvider = value; }
        internal int TicksToScroll { get => ticksToScroll; private set => ticksToScroll = value; }
        public int RedrawDelayMs { get => redrawDelayMs; set => redrawDelayMs = value; }

        public ScalperGeneralSettings()
        {
            // The defaults are: cancel every order in a group, allow new SL/TP, redraw every 100
            // ms and scroll one tick.
            OrdersGroupCancellationMode = ScalperGroupCancellationMode.All;
            AllowNewSLTP = true;
            RedrawDelayMs = 100;
            TicksToScroll = 1;

            // All four holders must exist before ThemeChanged runs at the end of the constructor,
            // because it writes into each of them.
            MainTextColor = new ColorResource();
            BackgroundColor = new ColorResource();
            AlternativeMainTextColor = new ColorResource();
            AlternativeBackgroundColor = new ColorResource();

            // This is an 11-point font; the first argument to Font is its family name.
            MainTextFont = new Font(qf.낒넏(), 11, GraphicsUnit.Point);

            // Alternative coloring starts off and is not offered in Settings until a caller sets
            // AllowAlternativeColoring to true.
            UseAlternativeColoring = false;
            AllowAlternativeColoring = false;

            // Seeds all four colors from the selected theme.
            ThemeChanged(true);
        }

        /// <summary>
        /// Sets the main text, main background, alternative text and alternative background colors
        /// from the theme's primary text, secondary back, accent hover and middle back colors. This
        /// discards any colors that were chosen through Settings.
        /// </summary>
        public void ThemeChanged(bool applyToTable)
        {
            MainTextColor.Color = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            BackgroundColor.Color = Application.Instance.Themes.SelectedTheme.SecondaryBackColor;
            AlternativeMainTextColor.Color = Application.Instance.Themes.SelectedTheme.AccentHoverColor;
            AlternativeBackgroundColor.Color = Application.Instance.Themes.SelectedTheme.MiddleBackColor;
        }

        public IList<SettingItem> Settings
        {
            get
            {
                // Builds one select item for every ScalperPopType value and stores the enum's
                // integer as the item value, so the setter can cast it back.
                List<SelectItem> scalperCancelList = new List<SelectItem>();
                foreach (ScalperPopType item in Enum.GetValues(typeof(ScalperPopType)))
                {
                    scalperCancelList.Add(new SelectItem(item.GetDescription(), (int)item) { Text = loc._(item.GetDescription(), null, qf.낒냧()) });

                }

                // Same pattern for group cancellation modes. Despite its name, this list backs the
                // group cancellation selector.
                List<SelectItem> scalperModificationList = new List<SelectItem>();
                foreach (ScalperGroupCancellationMode item in Enum.GetValues(typeof(ScalperGroupCancellationMode)))
                {
                    scalperModificationList.Add(new SelectItem(item.GetDescription(), (int)item) { Text = loc._(item.GetDescription(), null, qf.낒냧()) });

                }

                // Created before the list so it can be attached to the alternative color pair
                // below. It refers to the same name as the alternative coloring boolean.
                SettingItemRelationVisibility alternativeSelectableColorRelation = new SettingItemRelationVisibility(qf.낒냪(), true);
                // The list is rebuilt on every read, so each item shows the current field value.
                // Each selector finds its current entry by passing the enum's integer to
                // GetItemByValue.
                List<SettingItem> settings = new List<SettingItem>()
                {
                    new SettingItemFont(qf.낒냟(), MainTextFont)
                    {
                        Text = loc._(qf.낒냵(), null, qf.낒냧()),
                        SortIndex = 10,
                        VisibilityMode = VisibilityMode.Visible
                    },
                    new SettingItemPairColor(qf.낒넑(), new PairColor(MainTextColor.Color, BackgroundColor.Color, loc._(qf.냔(), null, qf.낒냧()), loc._(qf.냦(), null, qf.낒냧())))
                    {
                        // The pair's first color is the text color and its second is the
                        // background; the setter reads them back in that order.
                        Text = loc._(qf.낒낵(), null, qf.낒냧()),
                        SortIndex = 20
                    },
                    new SettingItemSelectorLocalized(qf.낒났(), scalperModificationList.GetItemByValue((int)OrdersGroupCancellationMode), scalperModificationList, 20)
                    {
                        Text = loc._(qf.낒낡(), null, qf.낒냧())
                    },
                    new SettingItemSelectorLocalized(qf.낒낲(), scalperCancelList.GetItemByValue((int)CancelationPriority), scalperCancelList, 55)
                    {
                        // Hidden by default, unlike the font item, which is set to visible.
                        Text = loc._(qf.낒낕(), null, qf.낒냧()),
                        VisibilityMode = VisibilityMode.HiddenByDefault
                    },
                    new SettingItemBoolean(qf.낒낢(), AllowNewSLTP, 70)
                    {
                        Text = loc._(qf.낒낶(), null, qf.낒냧())
                    },
                    new SettingItemBoolean(qf.낒낾(), UseStopInsteadLimit, 80)
                    {
                        Text = loc._(qf.낒낓(), null, qf.낒냧())
                    },
                    new SettingItemInteger(qf.낒낻(), RedrawDelayMs)
                    {
                        Text = loc._(qf.낒냐(), null, qf.낒냧()), Minimum = 1, Maximum = 1000
                    },
                    new SettingItemInteger(qf.낒냝(), TicksToScroll)
                    {
                        Text = loc._(qf.낒냜(), null, qf.낒냧()), Minimum = 1
                    }

                };

                // values and settings are the same list object, so the additions below extend the
                // list. The integer items limit the redraw delay to between 1 and 1000 ms and the
                // scroll step to at least 1, with no upper bound.
                List<SettingItem> values = settings;

                // Both alternative items are added only when alternative coloring is allowed. Each
                // uses SortIndex 20, the same value as the main color pair.
                if (AllowAlternativeColoring)
                {
                    values.Add(new SettingItemBoolean(qf.낒냪(), UseAlternativeColoring)
                    {
                        Text = loc._(qf.낒냻(), null, qf.낒냧()),
                        SortIndex = 20
                    });
                    // Carries the relation built above, which links this pair to the alternative
                    // coloring boolean by name.
                    values.Add(new SettingItemPairColor(qf.낒냁(), new PairColor(AlternativeMainTextColor.Color, AlternativeBackgroundColor.Color, loc._(qf.냔(), null, qf.낒냧()), loc._(qf.냦(), null, qf.낒냧())))
                    {
                        Text = loc._(qf.낒냱(), null, qf.낒냧()),
                        SortIndex = 20,
                        Relation = alternativeSelectableColorRelation
                    });
                }
                // A new list is returned on each read, so editing its items does not change this
                // object until the list is passed back to the setter.
                return values;
            }

            set
            {
                // Wraps the incoming items so each can be found by name. Any name missing from the
                // input leaves its current value unchanged.
                var settings = new SettingsHolder(value);

                SettingItem si;
                if (settings.TryGetValue(qf.낒냟(), out si))
                {
                    // Font and color items are applied only when the value has the expected type;
                    // otherwise the old value stays.
                    if (si.Value is Font)
                        MainTextFont = (Font)si.Value;
                }

                if (settings.TryGetValue(qf.낒넑(), out si))
                {
                    if (si.Value is PairColor)
                    {
                        // Color1 goes to the text color and Color2 to the background, the same
                        // order in which the getter built the pair.
                        MainTextColor.Color = ((PairColor)si.Value).Color1;
                        BackgroundColor.Color = ((PairColor)si.Value).Color2;
                    }
                }

                // Alternative items are ignored unless alternative coloring is allowed, even if
                // they appear in the input, the same condition the getter uses.
                if (AllowAlternativeColoring)
                {
                    if (settings.TryGetValue(qf.낒냪(), out si))
                        UseAlternativeColoring = (bool)si.Value;

                    if (settings.TryGetValue(qf.낒냁(), out si))
                    {
                        if (si.Value is PairColor)
                        {
                            AlternativeMainTextColor.Color = ((PairColor)si.Value).Color1;
                            AlternativeBackgroundColor.Color = ((PairColor)si.Value).Color2;
                        }
                    }
                }

                // The item's value is a SelectItem whose Value holds the enum's integer, and that
                // integer is cast back to the enum. For example, a stored 2 becomes the member
                // whose value is 2.
                if (settings.TryGetValue(qf.낒낲(), out si))
                    CancelationPriority = (ScalperPopType)(int)((SelectItem)si.Value).Value;

                if (settings.TryGetValue(qf.낒났(), out si))
                    OrdersGroupCancellationMode = (ScalperGroupCancellationMode)(int)((SelectItem)si.Value).Value;

                if (settings.TryGetValue(qf.낒낢(), out si))
                    AllowNewSLTP = (bool)si.Value;

                if (settings.TryGetValue(qf.낒낾(), out si))
                    UseStopInsteadLimit = (bool)si.Value;

                // No clamping is done here; the 1 to 1000 and at-least-1 limits exist only on the
                // items the getter builds.
                if (settings.TryGetValue(qf.낒낻(), out si))
                    RedrawDelayMs = (int)si.Value;

                if (settings.TryGetValue(qf.낒냝(), out si))
                    TicksToScroll = (int)si.Value;
            }
        }
    }
}
