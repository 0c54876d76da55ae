/*
 * Holds two keyed lists of coloring level items and turns them into a flat list of setting items
 * and back. Each list starts with five entries built by calls to 낿 with the values 15, 25, 50, 70
 * and 90. Settings builds one level, one sound-file and one session selector item per entry, named
 * from Id, the list key, a kind key and the zero-based index. 낿(settings, out notify) reads those
 * names back to find the list and entry to update. The default colors stay at default(Color) until
 * OnThemeChanged or 낿(settings, out notify) sets them, and the Settings getter and the color
 * lookups read whatever is current.
 */
namespace 넎
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;

    // Base container for chart colorizing settings
    internal abstract class 넎냱 : 냣.냣낚
    {
        protected const string 낒냪냄 = "First_group";
        protected const string 낒냪냋 = "Second_group";
        private Color defaultTextColor;
        private Color defaultFirstBackColor;
        private Color defaultSecondBackColor;
        private string id;

        /// <summary>
        /// Maps each list key to its level items; the list index of an item is the index embedded
        /// in its setting names, so order in these lists must match what Settings emits.
        /// </summary>
        protected readonly Dictionary<string, List<냣.ColoringLevelItem>> 낒냪남;

        /// <summary>
        /// Virtual so derived containers can supply their own separator caption keys for each
        /// group.
        /// </summary>
        protected virtual string FirstGroupSeparatorText => loc.key(g.qf.냼냽());

        protected virtual string SecondGroupSeparatorText => loc.key(g.qf.냼낝());

        public Color DefaultTextColor
        {
            get => defaultTextColor;
            protected set => defaultTextColor = value;
        }

        public Color DefaultFirstBackColor
        {
            get => defaultFirstBackColor;
            protected set => defaultFirstBackColor = value;
        }

        public Color DefaultSecondBackColor
        {
            get => defaultSecondBackColor;
            protected set => defaultSecondBackColor = value;
        }

        public string Id
        {
            get => id;
            private set => id = value;
        }

        /// <summary>
        /// The lists hold five entries each, one per value from 15 to 90, so Settings emits five
        /// setting groups per list until the lists are replaced.
        /// </summary>
        public 넎냱(string id)
        {
            Id = id;
            낒냪남 = new Dictionary<string, List<냣.ColoringLevelItem>>
            {
                [g.qf.냼낹()] = new List<냣.ColoringLevelItem>
                {
                    낿(false, 15d, null, null),
                    낿(false, 25d, null, null),
                    낿(false, 50d, null, null),
                    낿(false, 70d, null, null),
                    낿(false, 90d, null, null)
                },
                [g.qf.냼내()] = new List<냣.ColoringLevelItem>
                {
                    낿(false, 15d, null, null),
                    낿(false, 25d, null, null),
                    낿(false, 50d, null, null),
                    낿(false, 70d, null, null),
                    낿(false, 90d, null, null)
                }
            };
        }

        /// <summary>
        /// The chained constructor runs first and builds the five-entry defaults, which are then
        /// overwritten. ToList gives this container its own lists, so adding to or removing from
        /// the caller's lists later does not change it, though the item objects are shared.
        /// </summary>
        public 넎냱(List<냣.ColoringLevelItem> firstList, List<냣.ColoringLevelItem> secondList, string id) : this(id)
        {
            낒냪남[g.qf.냼낹()] = firstList.ToList();
            낒냪남[g.qf.냼내()] = secondList.ToList();
        }

        /// <summary>
        /// Default back colors use alpha 127 of 255, about half opacity, while the colors passed to
        /// 낿 for the two lists use 204, which is 80 percent opacity.
        /// </summary>
        public override void OnThemeChanged()
        {
            DefaultTextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
            DefaultFirstBackColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.SuccessColor);
            DefaultSecondBackColor = Color.FromArgb(127, Application.Instance.Themes.SelectedTheme.DangerColor);

            // Theme is changed
            var firstLineBarColor = Color.FromArgb(204, Application.Instance.Themes.SelectedTheme.SuccessColor);
            var secondLineBarColor = Color.FromArgb(204, Application.Instance.Themes.SelectedTheme.DangerColor);

            // Both lists get the same text color; only the second color differs between the
            // green-style success and red-style danger theme colors.
            낿(낒냪남[g.qf.냼낹()], DefaultTextColor, firstLineBarColor);
            낿(낒냪남[g.qf.냼내()], DefaultTextColor, secondLineBarColor);
        }

        /// <summary>
        /// The getter builds a new list on every call from the current defaults and list contents,
        /// so edits to returned items only take effect once passed back through the setter.
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                // Default settings

                var settings = new List<SettingItem>();

                // Named Id plus a key; 낿(settings, out notify) looks for this exact name first
                // before its two fallback names.
                settings.Add(
                    new SettingItemColor(Id + g.qf.냼낯(), DefaultTextColor)
                    {
                        ColorText = loc._(g.qf.넌낡(), null, g.qf.냼낪()),
                        Relation = Relation,
                        Text = loc._(g.qf.냼낱(), null, g.qf.냼낪()),
                        SeparatorGroup = SeparatorGroup
                    });
                // One pair item carries both default back colors; 낿(settings, out notify) reads it
                // back only when its value is a PairColor.
                settings.Add(
                    new SettingItemPairColor(Id + g.qf.냼냓(), new PairColor(DefaultFirstBackColor, DefaultSecondBackColor, loc._(g.qf.냼냷(), null, g.qf.냼낪()), loc._(g.qf.냼냌(), null, g.qf.냼낪())))
                    {
                        Relation = Relation,
                        Text = loc._(g.qf.낭냘(), null, g.qf.냼낪()),
                        SeparatorGroup = SeparatorGroup
                    });

                // First line

                for (var i = 0; i < 낒냪남[g.qf.냼낹()].Count; i++)
                {
                    // Caption is the localized group text, a separator and the one-based number,
                    // so index 0 shows as 1; the sort index comes from SeparatorGroup, or 20 when
                    // there is none.
                    var groupSeparator = new SettingItemSeparatorGroup($"{loc._(FirstGroupSeparatorText, null, g.qf.냼낪())}{g.qf.넌낮()}{i + 1}", SeparatorGroup?.SortIndex ?? 20);
                    var item = 낒냪남[g.qf.냼낹()][i];
                    // The name is Id, separator, list key, separator, kind key, separator, index;
                    // TryParseLevelIndex strips exactly this prefix to recover the index.
                    settings.Add(new SettingItemClusterColoringLevel(Id + g.qf.난낤() + g.qf.냼낹() + g.qf.난낤() + g.qf.냼냺() + g.qf.난낤() + $"{i}", item.Level)
                    {
                        Relation = Relation,
                        SeparatorGroup = groupSeparator,
                        NumericPrecision = NumericPrecision,
                        Increment = (decimal)Math.Pow(10, -NumericPrecision)
                    });
                    // The checkbox state carries UseAlert and the file value carries the sound
                    // path, both read back from this one item.
                    settings.Add(new SettingItemFile(Id + g.qf.난낤() + g.qf.냼낹() + g.qf.난낤() + g.qf.냼낳() + g.qf.난낤() + $"{i}", item.CustomAlertSoundPath, g.qf.냼냈())
                    {
                        Text = loc._(g.qf.냼낛(), null, g.qf.냼낪()),
                        WithCheckBox = true,
                        Checked = item.UseAlert,
                        DefaultFolder = FilesHelper.SoundsFolder,
                        Relation = Relation,
                        SeparatorGroup = groupSeparator
                    });
                    // The selector always starts with an entry whose value is null, followed by
                    // one entry per custom session keyed by its Id.
                    var defaultSessionSelectItem = new SelectItem(g.qf.냣(), null);
                    var sessionSelectList = new List<SelectItem>()
                    {
                        defaultSessionSelectItem
                    };
                    sessionSelectList.AddRange(Core.Instance.CustomSessions.Select(x => new SelectItem(x.Name, x.Id)));
                    // When no entry matches the item's session Id, the first entry, the
                    // null-valued one, is shown as selected.
                    var customSessionSelectedItem = sessionSelectList.FirstOrDefault(x => x.Value == item.SessionsContainer?.Id);
                    if (customSessionSelectedItem == null)
                        customSessionSelectedItem = sessionSelectList.First();
                    settings.Add(new SettingItemSelectorLocalized(Id + g.qf.난낤() + g.qf.냼낹() + g.qf.난낤() + g.qf.냼냫() + g.qf.난낤() + $"{i}", customSessionSelectedItem, sessionSelectList)
                    {
                        Text = loc._(g.qf.날(), null, g.qf.냼낪()),
                        Relation = Relation,
                        SeparatorGroup = groupSeparator
                    });
                }

                // Second line

                for (var i = 0; i < 낒냪남[g.qf.냼내()].Count; i++)
                {
                    var item = 낒냪남[g.qf.냼내()][i];
                    // The second group sorts one after the first, or 21 when SeparatorGroup is
                    // null.
                    var groupSeparator = new SettingItemSeparatorGroup($"{loc._(SecondGroupSeparatorText, null, g.qf.냼낪())}{g.qf.넌낮()}{i + 1}", SeparatorGroup?.SortIndex + 1 ?? 21);

                    // Same naming scheme as the first loop with the second list key, so the two
                    // lists never share setting names.
                    settings.Add(new SettingItemClusterColoringLevel(Id + g.qf.난낤() + g.qf.냼내() + g.qf.난낤() + g.qf.냼냺() + g.qf.난낤() + $"{i}", item.Level)
                    {
                        Relation = Relation,
                        SeparatorGroup = groupSeparator,
                        NumericPrecision = NumericPrecision,
                        Increment = (decimal)Math.Pow(10, -NumericPrecision)
                    });
                    settings.Add(new SettingItemFile(Id + g.qf.난낤() + g.qf.냼내() + g.qf.난낤() + g.qf.냼낳() + g.qf.난낤() + $"{i}", item.CustomAlertSoundPath, g.qf.냼냈())
                    {
                        Text = loc._(g.qf.냼낛(), null, g.qf.냼낪()),
                        WithCheckBox = true,
                        Checked = item.UseAlert,
                        DefaultFolder = FilesHelper.SoundsFolder,
                        Relation = Relation,
                        SeparatorGroup = groupSeparator
                    });
                    var defaultSessionSelectItem = new SelectItem(g.qf.냣(), null);
                    var sessionSelectList = new List<SelectItem>()
                    {
                        defaultSessionSelectItem
                    };
                    sessionSelectList.AddRange(Core.Instance.CustomSessions.Select(x => new SelectItem(x.Name, x.Id)));
                    var customSessionSelectedItem = sessionSelectList.FirstOrDefault(x => x.Value == item.SessionsContainer?.Id);
                    if (customSessionSelectedItem == null)
                        customSessionSelectedItem = sessionSelectList.First();
                    settings.Add(new SettingItemSelectorLocalized(Id + g.qf.난낤() + g.qf.냼내() + g.qf.난낤() + g.qf.냼냫() + g.qf.난낤() + $"{i}", customSessionSelectedItem, sessionSelectList)
                    {
                        Text = loc._(g.qf.날(), null, g.qf.냼낪()),
                        Relation = Relation,
                        SeparatorGroup = groupSeparator
                    });
                }
                return settings;
            }
            set
            {
                // The notify flag is discarded here, so callers that need to know whether anything
                // changed must call 낿 directly.
                낿(value, out _);
            }
        }

        /// <summary>
        /// Applies incoming settings by name; an item that matches none of the expected forms is
        /// ignored. The same indexed kinds as in Settings set notify to true when applied, while
        /// the default color items never do.
        /// </summary>
        public override void 낿(IList<SettingItem> settings, out bool notify)
        {
            // Default settings

            var textColorItem = (
                settings.GetItemByName(Id + g.qf.냼낯())
                ?? settings.GetItemByName(g.qf.냼냊())
                ?? settings.GetItemByName(g.qf.냼냛())) as SettingItemColor;
            if (textColorItem != null)
                DefaultTextColor = (Color)textColorItem.Value;

            var idItem = settings.GetItemByName(Id + g.qf.냼냓())
                ?? settings.GetItemByName(g.qf.냼낧())
                ?? settings.GetItemByName(g.qf.냼냲());
            if (idItem?.Value is PairColor pairColorValue)
            {
                DefaultFirstBackColor = pairColorValue.Color1;
                DefaultSecondBackColor = pairColorValue.Color2;
            }

            // Set only after the default colors are read, so changes to those alone leave notify
            // false.
            notify = false;

            foreach (var item in settings)
            {
                // The first list key is tested before the second, so a name containing both is
                // treated as belonging to the first list.
                var listId = item.Name.Contains(g.qf.냼낹()) ? g.qf.냼낹() : (item.Name.Contains(g.qf.냼내()) ? g.qf.냼내() : null);
                if (listId == null)
                    continue;
                var levelData = 낒냪남[listId];

                // If the kind matches but the index does not parse, or the item is not a level
                // setting, control falls through to the sound and session checks.
                if (item.Name.Contains(g.qf.냼냺()) && TryParseLevelIndex(item.Name, listId, out var coloringLevelIndex))
                {
                    if (item is SettingItemClusterColoringLevel levelSetting)
                    {
                        // Indices beyond the current list length are dropped, so incoming settings
                        // cannot grow a list.
                        if (levelData.Count <= coloringLevelIndex)
                            continue;
                        // Updates the existing Level object through UpdateLevel instead of
                        // replacing it, so references held elsewhere to that level see the change.
                        levelData[coloringLevelIndex].Level.UpdateLevel(levelSetting.Value as VolumeProfileCustomColoringLevel);
                        notify = true;
                        continue;
                    }
                }
                if (item.Name.Contains(g.qf.냼낳()))
                {
                    // Removes the full Id, list and kind prefix; int.TryParse succeeds only if
                    // what remains is the index, for example a name ending in the separator and 3
                    // gives 3.
                    var replacedName = item.Name.Replace(Id + g.qf.난낤() + listId + g.qf.난낤() + g.qf.냼낳() + g.qf.난낤(), g.qf.냐());
                    if (int.TryParse(replacedName, out coloringLevelIndex))
                    {
                        if (item is SettingItemFile soundSetting)
                        {

                            if (levelData.Count <= coloringLevelIndex)
                                continue;
                            levelData[coloringLevelIndex].UseAlert = soundSetting.Checked;
                            levelData[coloringLevelIndex].CustomAlertSoundPath = (string)soundSetting.Value;
                            notify = true;
                            continue;
                        }
                    }
                }
                // Sessions use only the current Id-prefixed name form, unlike levels, which also
                // accept the alternative forms in TryParseLevelIndex.
                if (item.Name.Contains(g.qf.냼냫()))
                {
                    var replacedName = item.Name.Replace(Id + g.qf.난낤() + listId + g.qf.난낤() + g.qf.냼냫() + g.qf.난낤(), g.qf.냐());
                    if (int.TryParse(replacedName, out coloringLevelIndex))
                    {
                        if (item.Value is SelectItem selectItem && levelData.Count > coloringLevelIndex)
                        {
                            notify = true;
                            // The session is looked up by the selected value's string form; the
                            // default entry's value is null, so the key passed here is null for
                            // it.
                            levelData[coloringLevelIndex].SessionsContainer = Core.Instance.CustomSessions[selectItem.Value?.ToString()];
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns a new list holding the items of both lists, so callers can change the returned
        /// list without touching the stored ones, though the items are the same objects.
        /// </summary>
        internal override IEnumerable<난.ColoringLevelItemBase> 낣()
        {
            var result = new List<난.ColoringLevelItemBase>();

            foreach (var data in 낒냪남.Values)
            {
                result.AddRange(data);
            }

            return result;
        }

        /// <summary>
        /// Falls back to DefaultTextColor whenever 낭 finds no level for the given values.
        /// </summary>
        internal override Color 낿(long unsignedFragment, double currentPrice, double volumeAtPrice, int listIndex = 0)
        {
            var coloringLevel = 낭(unsignedFragment, currentPrice, volumeAtPrice, listIndex);
            return coloringLevel?.LeftColor ?? DefaultTextColor;
        }

        /// <summary>
        /// The fallback back color depends on listIndex: 0 picks the first default, and any other
        /// value picks the second.
        /// </summary>
        internal override Color 낒(long unsignedFragment, double currentPrice, double volumeAtPrice, int listIndex = 0)
        {
            var coloringLevel = 낭(unsignedFragment, currentPrice, volumeAtPrice, listIndex);
            return coloringLevel?.RightColor ?? (listIndex == 0 ? DefaultFirstBackColor : DefaultSecondBackColor);
        }

        /// <summary>
        /// Tries three name forms in turn and stops at the first that parses: the current Id-based
        /// prefix, then one of two alternative prefixes chosen by list, then another list-specific
        /// prefix. When every attempt fails it returns false, and number holds the 0 that
        /// int.TryParse leaves on failure.
        /// </summary>
        private bool TryParseLevelIndex(string source, string listKeyName, out int number)
        {
            return int.TryParse(source.Replace($"{Id}{g.qf.난낤()}{listKeyName}{g.qf.난낤()}{g.qf.냼냺()}{g.qf.난낤()}", g.qf.냐()), out number)
                || (listKeyName == g.qf.냼낹() ? int.TryParse(source.Replace(g.qf.냼냏(), g.qf.냐()), out number) : int.TryParse(source.Replace(g.qf.냼넂(), g.qf.냐()), out number))
                || (listKeyName == g.qf.냼낹() ? int.TryParse(source.Replace(g.qf.냼냢(), g.qf.냐()), out number) : int.TryParse(source.Replace(g.qf.냼널(), g.qf.냐()), out number));
        }
    }
}
