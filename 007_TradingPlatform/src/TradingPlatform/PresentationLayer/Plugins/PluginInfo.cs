/*
 * Describes one kind of plugin: its display names, folders, ordering and plugin Type, and creates
 * instances of that Type on demand. Names and folders fall back to Name when their own value is
 * empty, and CompareTo orders plugins by group, sort index and title. Setting Type looks up the
 * type's settings, hotkey, custom-hotkey and per-symbol settings properties by reflection. Hotkeys
 * and Settings then read and write those values with a null target, so the state is shared by
 * every plugin of that type. Type must be assigned before Hotkeys, Settings or CreatePlugin are
 * used.
 */
namespace TradingPlatform.PresentationLayer.Plugins
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Reflection;
    using BusinessLayer;
    using BusinessLayer.Utils;
    using Hotkeys;
    using Hotkeys.Custom;

    public class PluginInfo : ICustomizable, IPluginInfoBase, IComparable<IPluginInfoBase>
    {
        private string _name;
        private string _title;
        private string _shortName;
        private string _iconName;
        private string _templateName;
        private string _folderName;
        private string _defaultsFolderName;
        private int _sortIndex;
        /// <summary>
        /// Plugins whose group is never set are sorted as Misc.
        /// </summary>
        private PluginGroup _group = PluginGroup.Misc;
        private bool _isFavorite;
        private bool _allowSettings;
        private bool _allowSaveSymbolAndAccountToTemplate;

        /// <summary>
        /// Starts empty, and the setter accepts any dictionary, including null.
        /// </summary>
        private Dictionary<string, object> _customProperties = new();
        /// <summary>
        /// Holds the Panel window parameters until something else is assigned.
        /// </summary>
        private NativeWindowParameters _windowParameters = NativeWindowParameters.Panel;
        private string _helpURL;

        #region Static

        public class Const
        {
            public const string ALLOW_MANUAL_CREATION = "ALLOW_MANUAL_CREATION";

            public const string SYMBOL_PROVIDER = "SYMBOL_PROVIDER";

            public const string ACCOUNT_PROVIDER = "ACCOUNT_PROVIDER";

            public const string ALWAYS_FULL_REPOPULATE = "ALWAYS_FULL_REPOPULATE";
        }

        #endregion

        /// <summary>
        /// Settings are allowed and saving the symbol and account to the template is off, unless
        /// they are changed after construction.
        /// </summary>
        public PluginInfo()
        {
            this.AllowSettings = true;
            this.AllowSaveSymbolAndAccountToTemplate = false;
        }

        #region Properties

        /// <summary>
        /// Gets or sets Plugin's name.
        /// </summary>
        /// <value>Plugin's name.</value>
        public string Name
        {
            get => this._name;
            set => this._name = value;
        }

        /// <summary>
        /// Gets or sets Plugin's title.
        /// </summary>
        /// <value>Plugin's title.</value>
        public string Title
        {
            get
            {
                // An empty title falls back just like a null one, so Title is null or empty only
                // when Name is too.
                if (string.IsNullOrEmpty(this._title))
                {
                    return this.Name;
                }

                return this._title;
            }
            set => this._title = value;
        }

        /// <summary>
        /// Gets or sets Plugin's group.
        /// </summary>
        /// <value>Plugin's group.</value>
        public PluginGroup Group
        {
            get => this._group;
            set => this._group = value;
        }

        /// <summary>
        /// Gets or sets Plugin's short name.
        /// </summary>
        /// <value>Plugin's short name.</value>
        public string ShortName
        {
            get => this._shortName;
            set => this._shortName = value;
        }

        /// <summary>
        /// Gets or sets Plugin's icon.
        /// </summary>
        /// <value>Plugin's icon.</value>
        public string IconName
        {
            get
            {
                // An unset or empty icon name resolves to the shared 16x16 default icon constant.
                if (string.IsNullOrEmpty(this._iconName))
                {
                    return BusinessLayer.Utils.Const.DEFAULT_ICON_16x16;
                }

                return this._iconName;
            }
            set => this._iconName = value;
        }

        /// <summary>
        /// Gets or sets Plugin's template file name.
        /// </summary>
        /// <value>Plugin's template file name.</value>
        public string TemplateName
        {
            get
            {
                // Falls back to the shared default template name, which also becomes the last
                // segment of TemplatePath.
                if (string.IsNullOrEmpty(this._templateName))
                {
                    return BusinessLayer.Utils.Const.DEFAULT_TEMPLATE_NAME;
                }

                return this._templateName;
            }
            set => this._templateName = value;
        }

        /// <summary>
        /// Gets or sets Plugin's folder name.
        /// </summary>
        /// <value>Plugin's folder name.</value>
        public string FolderName
        {
            get
            {
                // PluginPath, TemplatePath and LocalizedTitle all read this, so a plugin named
                // Chart with no folder set resolves to Path.Combine(PLUGINS_FOLDER, "Chart").
                if (string.IsNullOrEmpty(this._folderName))
                {
                    return this.Name;
                }

                return this._folderName;
            }
            set => this._folderName = value;
        }

        /// <summary>
        /// Gets or sets Plugin's default folder name.
        /// </summary>
        /// <value>Default folder name.</value>
        public string DefaultsFolderName
        {
            get
            {
                // Uses the same fallback to Name as FolderName but is stored separately, so the
                // two folders can differ.
                if (!string.IsNullOrEmpty(this._defaultsFolderName))
                {
                    return this._defaultsFolderName;
                }

                return this.Name;
            }
            set => this._defaultsFolderName = value;
        }

        /// <summary>
        /// Gets or sets the sort index.
        /// </summary>
        /// <value>The sort index.</value>
        public int SortIndex
        {
            get => this._sortIndex;
            set => this._sortIndex = value;
        }


        /// <summary>
        /// Gets or sets the custom properties.
        /// </summary>
        /// <value>The custom properties.</value>
        public Dictionary<string, object> CustomProperties
        {
            get => this._customProperties;
            set => this._customProperties = value;
        }

        /// <summary>
        /// Gets Plugin's localized title.
        /// </summary>
        /// <value>Plugin's localized title.</value>
        public string LocalizedTitle => loc._(this.Title, this.FolderName, BusinessLayer.Utils.Const.HUB);

        /// <summary>
        /// Gets Plugin's path.
        /// </summary>
        /// <value>Plugin's path.</value>
        public string PluginPath => Path.Combine(BusinessLayer.Utils.Const.PLUGINS_FOLDER, this.FolderName);

        /// <summary>
        /// Gets Plugin's template path.
        /// </summary>
        /// <value>Plugin's template path.</value>
        internal string TemplatePath => Path.Combine(this.PluginPath, BusinessLayer.Utils.Const.TEMPLATE_FOLDER, this.TemplateName);

        #endregion

        #region Public methods

        /// <summary>
        /// Returns Name rather than Title, so this text has no fallback and can be null.
        /// </summary>
        public override string ToString() => this.Name;

        /// <inheritdoc cref="IComparable{T}.CompareTo(T)" />
        public int CompareTo(IPluginInfoBase other)
        {
            // Orders first by the Group enum value, then by SortIndex, then by Title. For example,
            // two plugins in the same group with SortIndex 1 and 2 compare as -1 whatever their
            // titles.
            int comparison = this.Group.CompareTo(other.Group);
            if (comparison != 0)
            {
                return comparison;
            }

            comparison = this.SortIndex.CompareTo(other.SortIndex);
            if (comparison != 0)
            {
                return comparison;
            }

            // Title includes its Name fallback, so an untitled plugin is compared by its Name, and
            // string.CompareTo makes this comparison culture-sensitive.
            return this.Title.CompareTo(other.Title);
        }

        #endregion

        #region Components

        public NativeWindowParameters WindowParameters
        {
            get => this._windowParameters;
            set => this._windowParameters = value;
        }

        public string[] SupportedEvents { get; set; }

        public Type Type
        {
            get => this._type;
            // Each assignment re-resolves all four reflected properties by the shared name
            // constants. A property the type doesn't declare leaves the matching member null,
            // which the Hotkeys and Settings getters check before use.
            set
            {
                this._type = value;
                // GetProperty with only a name finds public properties, and their values are later
                // read with a null target, so they are expected to be static.
                this.GeneralSettingsProperty = this._type.GetProperty(BusinessLayer.Utils.Const.GENERAL_SETTINGS);
                this.HotkeysProperty = this._type.GetProperty(BusinessLayer.Utils.Const.HOTKEYS);
                this.CustomHotkeyContainerProperty = this._type.GetProperty(BusinessLayer.Utils.Const.CUSTOM_HOTKEYS);
                this.SettingsForSymbolCacheProperty = this._type.GetProperty(BusinessLayer.Utils.Const.SETTINGS_FOR_SYMBOL);
            }
        }

        private Type _type;

        public PropertyInfo GeneralSettingsProperty { get; private set; }

        public PropertyInfo HotkeysProperty { get; private set; }

        public PropertyInfo CustomHotkeyContainerProperty { get; private set; }

        public PropertyInfo SettingsForSymbolCacheProperty { get; private set; }

        /// <summary>
        /// Created by the first CreatePlugin call and reused for every later instance built from
        /// this info.
        /// </summary>
        internal SharedMembersContainer SharedMembers { get; private set; }

        public IList<Hotkey> Hotkeys
        {
            get
            {
                // A new list is built on each call, so adding or removing entries in the result
                // leaves the static sources unchanged.
                List<Hotkey> hotkeys = new List<Hotkey>();

                // A missing property, or a value of another type, adds nothing here instead of
                // failing.
                if (this.HotkeysProperty?.GetValue(null) is IList<Hotkey> hotkeysFromProperty)
                {
                    hotkeys.AddRange(hotkeysFromProperty);
                }

                // Custom hotkeys come after the regular ones and are added only when the container
                // holds at least one.
                if (this.CustomHotkeyContainerProperty?.GetValue(null) is CustomHotkeysContainer customHotkeysContainer &&
                    customHotkeysContainer.CustomHotkeys.Count > 0)
                {
                    hotkeys.AddRange(customHotkeysContainer.CustomHotkeys);
                }

                return hotkeys;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether is favorite.
        /// </summary>
        /// <value>
        /// A value indicating whether is favorite.
        /// </value>
        public bool IsFavorite
        {
            get => this._isFavorite;
            set => this._isFavorite = value;
        }

        public bool AllowSettings
        {
            get => this._allowSettings;
            set => this._allowSettings = value;
        }

        public bool AllowSaveSymbolAndAccountToTemplate
        {
            get => this._allowSaveSymbolAndAccountToTemplate;
            set => this._allowSaveSymbolAndAccountToTemplate = value;
        }

        public string HelpURL
        {
            get => this._helpURL;
            set => this._helpURL = value;
        }

        /// <summary>
        /// Gets or sets the settings.
        /// </summary>
        /// <value>The settings.</value>
        public IList<SettingItem> Settings
        {
            // Builds a fresh list on each call in a fixed order: favorite flag, general settings
            // group, per-symbol settings group, then the hotkey list. Each section has its own try
            // block, so a failing section is logged and skipped while the others are still
            // returned.
            get
            {
                IList<SettingItem> settings = new List<SettingItem>();

                try
                {
                    // Does not depend on the reflected properties, so even a plugin type without
                    // settings properties yields this item.
                    settings.Add(new SettingItemBoolean(BusinessLayer.Utils.Const.IS_FAVORITE, this.IsFavorite));
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                try
                {
                    if (this.GeneralSettingsProperty != null)
                    {
                        // Only a List<SettingItem> value is exposed; a value of any other type
                        // adds no group.
                        if (this.GeneralSettingsProperty.GetValue(null) is List<SettingItem> settingValues)
                        {
                            settings.Add(new SettingItemGroup(BusinessLayer.Utils.Const.GENERAL_SETTINGS, settingValues));
                        }
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }


                try
                {
                    if (this.SettingsForSymbolCacheProperty != null)
                    {
                        if (this.SettingsForSymbolCacheProperty.GetValue(null) is Dictionary<Symbol, IList<SettingItem>> settingValuesBySymbol)
                        {
                            // Each symbol becomes an Entry group holding a Symbol item and a
                            // Settings group, the shape the setter expects when reading the cache
                            // back. For example, a cache with two symbols gives two Entry groups
                            // inside one SETTINGS_FOR_SYMBOL group.
                            List<SettingItem> settingValues = new List<SettingItem>();
                            
                            foreach (KeyValuePair<Symbol,IList<SettingItem>> valuesPerSymbol in settingValuesBySymbol)
                            {
                                settingValues.Add(new SettingItemGroup(Loc.Entry, new List<SettingItem>
                                {
                                    new SettingItemSymbol(Loc.Symbol, valuesPerSymbol.Key),
                                    new SettingItemGroup(Loc.Settings, valuesPerSymbol.Value),
                                }));
                            }
                            
                            // An empty cache produces no group at all, not an empty one.
                            if (settingValues.Count > 0)
                            {
                                settings.Add(new SettingItemGroup(BusinessLayer.Utils.Const.SETTINGS_FOR_SYMBOL, settingValues));
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                try
                {
                    if (this.HotkeysProperty != null)
                    {
                        // Add Hotkeys tab.
                        if (this.HotkeysProperty.GetValue(null) is List<Hotkey> hotkeys)
                        {
                            // Get custom hotkeys and pass to SettingItemHotkeyList.
                            CustomHotkeysContainer customHotkeyContainer =
                                this.CustomHotkeyContainerProperty?.GetValue(null) as CustomHotkeysContainer;

                            // Only each hotkey's Information is passed on; the setter in turn
                            // expects a List<HotkeyInformation> as the item value.
                            settings.Add(new SettingItemHotkeyList(BusinessLayer.Utils.Const.HOTKEYS,
                                hotkeys.Select(h => h.Information).ToList(), customHotkeyContainer));
                        }
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                return settings;
            }

            // Applies each incoming item by its Name and ignores names not matched here. Each item
            // has its own try block, so one bad item is logged without stopping the rest.
            set
            {
                foreach (SettingItem item in value)
                {
                    try
                    {
                        switch (item.Name)
                        {
                            case BusinessLayer.Utils.Const.IS_FAVORITE:
                            {
                                // A value that isn't a bool throws InvalidCastException, which the
                                // catch below logs, leaving IsFavorite unchanged.
                                this.IsFavorite = (bool) item.Value;
                                break;
                            }

                            case BusinessLayer.Utils.Const.GENERAL_SETTINGS:
                            {
                                // Writes the item value straight into the static property; a value
                                // of the wrong type makes SetValue throw, and the exception is
                                // logged.
                                this.GeneralSettingsProperty?.SetValue(null, item.Value);
                                break;
                            }

                            case BusinessLayer.Utils.Const.SETTINGS_FOR_SYMBOL:
                            {
                                // A value that isn't a list of setting items leaves the current
                                // cache as it was.
                                if (item.Value is not IList<SettingItem> settingsForSymbolsCache)
                                {
                                    break;
                                }

                                Dictionary<Symbol, IList<SettingItem>> dict = new Dictionary<Symbol, IList<SettingItem>>();
                                
                                foreach (SettingItem settingsForSymbol in settingsForSymbolsCache)
                                {
                                    // Entries that aren't groups, or that lack either the Settings
                                    // group or a Symbol item with a Symbol value, are skipped one
                                    // at a time.
                                    if (settingsForSymbol.Type != SettingItemType.Group || settingsForSymbol.Value is not IList<SettingItem> settingsPerSymbol)
                                    {
                                        continue;
                                    }
                                    
                                    if (settingsPerSymbol.GetItemByName(Loc.Settings) is not SettingItemGroup { Value: IList<SettingItem> settingsBucket } || settingsPerSymbol.GetItemByName(Loc.Symbol) is not SettingItemSymbol { Value: Symbol symbol })
                                    {
                                        continue;
                                    }

                                    // Because this is an indexer assignment, a symbol listed twice
                                    // keeps its last bucket.
                                    dict[symbol] = settingsBucket;
                                }

                                // If no valid entry was found, the existing cache is kept rather
                                // than cleared, so an empty incoming list cannot wipe it.
                                if (dict.Count > 0)
                                {
                                    this.SettingsForSymbolCacheProperty?.SetValue(null, dict);
                                }
                                break;
                            }
                            
                            case BusinessLayer.Utils.Const.HOTKEYS:
                            {
                                if (item.Value is not List<HotkeyInformation> hotkeyInformation)
                                {
                                    break;
                                }

                                // The existing Hotkey objects are updated in place from the
                                // incoming information instead of the list being replaced.
                                if (this.HotkeysProperty.GetValue(null) is List<Hotkeys.Hotkey> hotkeys)
                                {
                                    hotkeys.UpdateHotkeys(hotkeyInformation);
                                }

                                if (this.CustomHotkeyContainerProperty != null)
                                {
                                    // Custom hotkeys are copied only when the item is a
                                    // SettingItemHotkeyList carrying a non-null container and the
                                    // plugin type exposes its own container to populate.
                                    if (item is SettingItemHotkeyList
                                        {
                                            CustomHotkeysContainer: { }
                                        } settingItemHotkeyList &&
                                        this.CustomHotkeyContainerProperty.GetValue(null) is
                                        CustomHotkeysContainer container)
                                    {
                                        container.Populate(settingItemHotkeyList.CustomHotkeysContainer.CustomHotkeys);
                                    }


                                }

                                break;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Core.Instance.Loggers.Log(ex);
                    }
                }
            }
        }

        public IPlugin CreatePlugin()
        {
            // The shared-members container is built once per PluginInfo, from Type, when the first
            // plugin is created.
            if (this.SharedMembers == null)
            {
                this.SharedMembers = new SharedMembersContainer(this.Type);
            }

            // Uses the type's public parameterless constructor, and the type must implement
            // IPlugin for the back-reference below to be set.
            IPlugin p = Activator.CreateInstance(this.Type) as IPlugin;
            // Every instance gets this same PluginInfo, so all instances share its settings and
            // hotkey state.
            p!.PluginInfo = this;
            return p;
        }

        #endregion
    }
}
