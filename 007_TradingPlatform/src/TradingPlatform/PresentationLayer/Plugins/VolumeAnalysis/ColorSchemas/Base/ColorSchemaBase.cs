/*
 * Builds a color scheme for volume analysis from a pair of default text and back colors and an
 * ordered list of coloring levels. OnThemeChanged takes the defaults from the selected theme and
 * passes them on to the levels. The Settings getter turns the defaults and each level into setting
 * items whose names carry the scheme Id and the level's list index. UpdateProfileSettings parses
 * those names to write the values back into the same levels. GetLeftColor and GetRightColor ask
 * GetCustomLevel for the matching level and fall back to the default colors when none matches.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Plugins.VolumeAnalysis.ColorSchemas.Base
{
    /// <summary>
    /// Represents basic implementation which creates visual style for fonts and rectangles on chart with options, but don't use it(creates only default) 
    /// </summary>
    internal class ColorSchemaBase : SettingHandlerBase
    {
        /// <summary>
        /// Used as the Id when no id is given, so every setting name of such a scheme starts with
        /// this text.
        /// </summary>
        private const string _defaultTextHasItemId = "Default";

        private Color _defaultTextColor;
        private Color _defaultBackColor;

        /// <summary>
        /// Prefix of every setting name this scheme writes and parses, so two schemes with
        /// different ids do not read each other's items.
        /// </summary>
        private readonly string _id;
        /// <summary>
        /// A level's position in this list is the index written into its setting names, so
        /// reordering the list would apply saved values to other levels.
        /// </summary>
        private readonly List<RendereringPairColorsItem> _secondColoringLevels;

        public Color DefaultTextColor
        {
            get => this._defaultTextColor;
            private set => this._defaultTextColor = value;
        }

        public Color DefaultBackColor
        {
            get => this._defaultBackColor;
            private set => this._defaultBackColor = value;
        } 

        public string Id => this._id;

        /// <summary>
        /// Create instanse and set <see cref="CustomColoringLevel"/>s options
        /// </summary>
        public ColorSchemaBase(string id = _defaultTextHasItemId)
        {
            // The id is stored before the default levels are built, so the overloaded constructor
            // that chains here can rely on it.
            this._id = id;

            // Six default levels, made with the values 15, 25, 50, 70, 90 and 100, each with false
            // as the first argument.
            this._secondColoringLevels = new List<RendereringPairColorsItem>
            {
                this.CreateColoringLevelItem(false, 15),
                this.CreateColoringLevelItem(false, 25),
                this.CreateColoringLevelItem(false, 50),
                this.CreateColoringLevelItem(false, 70),
                this.CreateColoringLevelItem(false, 90),
                this.CreateColoringLevelItem(false, 100),
            };
        }

        /// <summary>
        /// Create instanse and set <see cref="CustomColoringLevel"/>s options
        /// </summary>
        public ColorSchemaBase(List<RendereringPairColorsItem> secondColoringLevels, string id = _defaultTextHasItemId) : this(id)
        {
            // Runs after the chained constructor, so the default list is built and then replaced
            // by the given one.
            this._secondColoringLevels = secondColoringLevels;
        }

        /// <summary>
        /// Update ui theme and refresh <see cref="DefaultBackColor"/> and <see cref="DefaultTextColor"/>
        /// </summary>
        public override void OnThemeChanged()
        {
            // Any default colors loaded from settings are overwritten here each time the theme
            // changes.
            this.DefaultTextColor = Application
                .Instance.Themes.SelectedTheme.PrimaryTextColor;
            // Alpha 127 of 255 gives the default back color about half opacity.
            this.DefaultBackColor = Color
                .FromArgb(127, Application.Instance.Themes.SelectedTheme.AccentColor);

            // Levels get a stronger back color than the default, alpha 204 of 255, which is 80
            // percent.
            Color levelDefaultBackColor = Color
                .FromArgb(204, Application.Instance.Themes.SelectedTheme.AccentColor);

            this.UpdateCustomColoringLevels(this._secondColoringLevels, this.DefaultTextColor, levelDefaultBackColor);
        }

        /// <summary>
        /// Current customization to show in settings panel; assigned settings are applied
        /// </summary>
        public override IList<SettingItem> Settings
        {
            get
            {
                // The list holds one pair-color item followed by three items per level, so the six
                // default levels give 19 items.
                List<SettingItem> settings = new List<SettingItem>();

                // The name is the Id plus the pair-color key, which is the first name
                // UpdateProfileSettings looks for.
                settings.Add(new SettingItemPairColor(
                        $"{this.Id}{DefaultsNamesHelper.DefaultColorsPairColorKey}",
                        new PairColor(this.DefaultTextColor,
                            this.DefaultBackColor,
                            loc._(DefaultLocalization.TextColor),
                            loc._(DefaultLocalization.BackgroundColor)),
                        groupId: 0)
                    {
                        Relation = this.Relation,
                        Text = loc._(DefaultLocalization.DefaultColors),
                        SeparatorGroup = this.SeparatorGroup
                    });

                // The loop index i is written into each item name and is parsed back as the level
                // index when settings are applied.
                for (int i = 0; i < this._secondColoringLevels.Count; i++)
                {
                    // All three items of a level share this group, and they are sorted at 20 when
                    // the scheme has no separator group of its own.
                    SettingItemSeparatorGroup separatorGroup = new SettingItemSeparatorGroup(
                        $"{DefaultLocalization.Level} {i + 1}",
                        this.SeparatorGroup?.SortIndex ?? 20
                    );

                    var renderedLevel = this._secondColoringLevels[i];

                    // The item name is the Id, the color modifier, the value modifier, the color
                    // modifier again and the index, and UpdateProfileSettings finds it by the
                    // value modifier.
                    settings.Add(new SettingItemClusterColoringLevel(
                        $"{this.Id}{DefaultsNamesHelper.ColorModifier}{DefaultsNamesHelper.ValueModifier}{DefaultsNamesHelper.ColorModifier}{i}",
                        renderedLevel.Level,
                        groupId: 0)
                    {
                        Relation = this.Relation, 
                        SeparatorGroup = separatorGroup, 
                        Increment = (decimal)Math.Pow(10, -this.NumericPrecision), 
                        NumericPrecision = this.NumericPrecision
                    });

                    // The checkbox state carries the level's UseAlert flag and the file value
                    // carries its sound path, and both are read back together.
                    settings.Add(new SettingItemFile(
                        $"{this.Id}{DefaultsNamesHelper.ColorModifier}{DefaultsNamesHelper.Sound}{DefaultsNamesHelper.ColorModifier}{i}",
                        renderedLevel.CustomAlertSoundPath,
                        DefaultsNamesHelper.AcceptableAlertFilesFiltres,
                        0)
                    {
                        Text = loc._(DefaultLocalization.AlertWithSound),
                        WithCheckBox = true,
                        Checked = renderedLevel.UseAlert,
                        DefaultFolder = FilesHelper.SoundsFolder,
                        Relation = this.Relation, 
                        SeparatorGroup = separatorGroup
                    });

                    // The first choice has a null value, so a level without a session container
                    // matches it.
                    SelectItem selectedItem = new SelectItem(DefaultLocalization.Disable, null);

                    var customizeableValues = new List<SelectItem>()
                        { selectedItem };

                    customizeableValues
                        .AddRange(
                            Core.Instance
                            .CustomSessions
                            .Select(x => new SelectItem(x.Name, x.Id)));

                    // Picks the choice whose value equals the level's session Id and falls back to
                    // the first choice when no session matches.
                    var customizeableValue =
                        customizeableValues
                        .FirstOrDefault(x => x.Value == renderedLevel.SessionsContainer?.Id) 
                        ?? customizeableValues.First();

                    settings.Add(new SettingItemSelectorLocalized(
                        $"{this.Id}{DefaultsNamesHelper.ColorModifier}{DefaultsNamesHelper.CustomSession}{DefaultsNamesHelper.ColorModifier}{i}",
                        customizeableValue,
                        customizeableValues,
                        0)
                    { 
                        Text = loc._(DefaultLocalization.UseSession), 
                        Relation = this.Relation, 
                        SeparatorGroup = separatorGroup
                    });
                }

                // A new list is built on every read, so changing the returned items does nothing
                // until they are assigned back.
                return settings;
            }
            set
            {
                // The setter discards the change flag.
                this.UpdateProfileSettings(value, out bool _);
            }
        }

        /// <summary>
        /// Di for save and load setting <br />
        /// Get, check and apply for custom color schema settings from <paramref name="settings"/> <br />
        /// if something were saved
        /// </summary>
        public override void UpdateProfileSettings(IList<SettingItem> settings, out bool wasChanged)
        {
            // Tries the id-prefixed key first and then two other fixed keys, so a name saved under
            // any of the three is still accepted.
            SettingItem defaultTextColorItem = settings.GetItemByName(this.Id + DefaultsNamesHelper.DefaultColorsPairColorKey)
                ?? settings.GetItemByName(DefaultsNamesHelper.DefaultColorsPairColorKeyRender)
                ?? settings.GetItemByName(DefaultsNamesHelper.DefaultColorsPairColorKeyOld);

            // The defaults are only replaced when the found value is a PairColor, and this does
            // not set wasChanged.
            if (defaultTextColorItem?.Value is PairColor defalutPairColor)
            {
                this.DefaultTextColor = defalutPairColor.Color1;
                this.DefaultBackColor = defalutPairColor.Color2;
            }

            // Becomes true only when at least one level, sound or session item is applied.
            wasChanged = false;
            foreach (var item in settings)
            {
                // SetCurrent gets the index by removing one of two name prefixes and parsing the
                // rest as an integer.
                if (item.Name.Contains(DefaultsNamesHelper.ValueModifier) && this.SetCurrent(item.Name, out int colorIndex))
                {
                    if (item is SettingItemClusterColoringLevel itemColoringLevel)
                    {
                        // Indexes beyond the current level list are skipped.
                        if (colorIndex >= this._secondColoringLevels.Count)
                        {
                            continue;
                        }

                        // The level takes its values from the setting value as a
                        // VolumeProfileCustomColoringLevel.
                        this._secondColoringLevels[colorIndex].Level.UpdateLevel(itemColoringLevel.Value as VolumeProfileCustomColoringLevel);
                        wasChanged |= true;

                        // The loop continues only when the item matched both the name and the
                        // type; otherwise the sound and session checks below still run on the same
                        // item.
                        continue;
                    }
                }

                // The sound index is what remains of the name after removing the Id and the sound
                // prefix.
                if (item.Name.Contains(DefaultsNamesHelper.Sound) &&
                    int.TryParse(item.Name.Replace($"{this.Id}{DefaultsNamesHelper.CustomColoringLevelSoundRender}", string.Empty), out colorIndex))
                {
                    if (item is SettingItemFile itemFile)
                    {
                        if (colorIndex >= this._secondColoringLevels.Count)
                        {
                            continue;
                        }

                        // The checkbox and the file value are copied together, so the alert flag
                        // and the path stay in step.
                        this._secondColoringLevels[colorIndex].UseAlert = itemFile.Checked;
                        this._secondColoringLevels[colorIndex].CustomAlertSoundPath = (string)itemFile.Value;

                        wasChanged |= true;
                        continue;
                    }
                }

                // Session items are matched in the same way, with the session prefix removed
                // before parsing.
                if (item.Name.Contains(DefaultsNamesHelper.CustomSession) &&
                    int.TryParse(item.Name.Replace($"{this.Id}{DefaultsNamesHelper.CustomColoringLevelCustomSessionRender}", string.Empty), out colorIndex))
                {
                    // Applies only when the value is a SelectItem and the index is within the
                    // list.
                    if (item?.Value is SelectItem selectItem && this._secondColoringLevels.Count > colorIndex)
                    {
                        // The container is looked up by the chosen value as a string, and the
                        // Disable choice passes null.
                        this._secondColoringLevels[colorIndex].SessionsContainer = Core.Instance.CustomSessions[selectItem.Value?.ToString()];

                        wasChanged |= true;
                    }
                }
            }
        }

        /// <summary>
        /// Get accesible custom levels
        /// </summary>
        internal override IEnumerable<CustomColoringLevel> GetCustomizeableColors()
        {
            return this._secondColoringLevels;
        }

        /// <summary>
        /// Get current left color on mouse passed prise and value
        /// </summary>
        internal override Color GetLeftColor(long dateTimeOffsetTicks, double value, double totalMaxVolume, int numericPrecision = 0)
        {
            // Every call to this method or to GetRightColor runs the full level search again.
            var checkedCustomLevel = this.GetCustomLevel(dateTimeOffsetTicks, value, totalMaxVolume, numericPrecision);
            if (checkedCustomLevel != null)
            {
                return checkedCustomLevel.LeftColor;
            }

            // With no matching level the default text color is used.
            return this.DefaultTextColor;
        }

        /// <summary>
        /// Get current right color on mouse passed prise and value
        /// </summary>
        internal override Color GetRightColor(long dateTimeOffsetTicks, double value, double totalMaxVolume, int numericPrecision = 0)
        {
            var checkedCustomLevel = this.GetCustomLevel(dateTimeOffsetTicks, value, totalMaxVolume, numericPrecision);
            if (checkedCustomLevel != null)
            {
                return checkedCustomLevel.RightColor;
            }

            return this.DefaultBackColor;
        }

        /// <summary>
        /// Get current <see cref="VolumeProfileCustomColoringLevel"/> on mouse passed prise and value <br/>
        /// Has to be used in <see cref="GetLeftColor(long, double, double, int)"/> and <see cref="GetRightColor(long, double, double, int)"/>
        /// </summary>
        internal override VolumeProfileCustomColoringLevel GetCustomLevel(long dateTimeOffsetTicks, double value, double totalMaxVolume, int numericPrecision)
        {
            VolumeProfileCustomColoringLevel valueCustomColoringLevel = null;

            // Returns the qualifying level with the highest Value, and returns null when no level
            // qualifies.
            foreach (var item in this._secondColoringLevels)
            {
                // Only levels that are checked take part.
                if (item.Level.IsChecked)
                {
                    // A level without a session container applies at any time, and otherwise only
                    // when its sessions contain the given ticks.
                    if (item.SessionsContainer == null || item.SessionsContainer.ContainsDate(dateTimeOffsetTicks))
                    {
                        // The threshold comes from the level and the total maximum volume and not
                        // from the level's Value alone.
                        double checkedValue = GetNecessaryValue(item.Level, totalMaxVolume);

                        // Uses a strict greater-than on Value, so when two qualifying levels have
                        // the same Value the earlier one in the list is kept. For example, if the
                        // levels with Value 15 and 25 both pass, the 25 level is returned.
                        if (value >= checkedValue && (valueCustomColoringLevel == null || valueCustomColoringLevel.Value < item.Level.Value))
                        {
                            valueCustomColoringLevel = item.Level;
                        }
                    } 
                    
                }
            }

            return valueCustomColoringLevel;
        }

        private bool SetCurrent(string name, out int value)
        {
            // The Id and the current level prefix are tried first, then the Id and the older
            // prefix, and an index is returned if either leaves a number.
            return int.TryParse(name.Replace($"{this.Id}{DefaultsNamesHelper.CustomColoringLevelRedner}", string.Empty), out value)
                || int.TryParse(name.Replace($"{this.Id}{DefaultsNamesHelper.CustomColoringLevelOld}", string.Empty), out value);
        }
    }
}
