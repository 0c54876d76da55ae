/*
 * Holds the notification centre's general options, a default category and a list of custom
 * categories, and exposes them to the platform settings UI through ICustomizable. The Settings
 * getter builds three named groups from the current state: General, DefaultCategory and
 * CustomCategories. The setter reads the groups back by those same names, so group and item names
 * must stay matched between the two. Applying category groups raises OnCategorySettingsChanged for
 * each affected category. Group action buttons call the private create, duplicate and remove
 * helpers, which edit CustomCategories directly.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;

namespace NotificationCenterPlugin.Model
{
    /// <summary>
    /// The class for notifications manager
    /// </summary>
    internal sealed class NotificationsManager : ICustomizable
    {
        /// <summary>
        /// Group names are the keys the setter switches on; a group whose name matches no case is
        /// ignored.
        /// </summary>
        private const string SETTINGS_GROUP_GENERAL = "General";
        private const string SETTINGS_GROUP_DEFAULTCATEGORY = "DefaultCategory";
        private const string SETTINGS_GROUP_CUSTOM_CATEGORIES = "CustomCategories";

        /// <summary>
        /// Item names serve both as display labels and as setter keys.
        /// </summary>
        private const string SETTINGS_NAME_ENABLE_NOTIFICATIONS = "Enable notifications";
        private const string SETTINGS_NAME_SHOW_POPUP = "Show pop-up";
        private const string SETTINGS_NAME_MAX_POPUPS_COUNT = "Maximum pop-ups at once";
        private const string SETTINGS_NAME_HIDE_POPUP_DELAY = "Auto hide pop-ups delay (sec)";
        private const string SETTINGS_NAME_POPUPS_POSITION = "Pop-ups placement";

        public NotificationCategoryBase DefaultCategory { get; set; }
        public ICollection<NotificationCustomCategory> CustomCategories { get; set; }

        public bool EnableNotifications { get; set; }
        public bool ShowPopup { get; set; }
        public int MaxPopupsCount { get; set; }
        public TimeSpan HidePopupDelay { get; set; }
        public PopupPosition PopupsPosition { get; set; }

        public IList<SettingItem> Settings
        {
            get
            {
                // Visual groups order the three sections by index: General 0, Default category 1,
                // Custom categories 2.
                var generalGroup = new SettingItemVisualGroup(loc._(SETTINGS_GROUP_GENERAL), 0);
                var defaultCategoryGroup = new SettingItemVisualGroup(loc._("Default category"), 1);
                // The section's add button creates an empty custom category through
                // CreateNewCategory.
                var customCategoriesGroup = new SettingItemVisualGroup(loc._("Custom categories"), 2)
                {
                    SecondActionInfo = new GroupActionInfo(arg => CreateNewCategory())
                    {
                        Tooltip = "Add new category",
                        ManualChangesApplyingType = ManualChangesApplyingType.Full
                    },
                    CollapseBehaviour = SettingsGroupCollapseBehaviour.UnderlinedColor
                };

                // Placement choices; each item's value is the PopupPosition the setter casts back.
                var popupPositions = new List<SelectItem>
                {
                    new ("Top left", PopupPosition.TopLeft),
                    new ("Top right", PopupPosition.TopRight),
                    new ("Bottom left", PopupPosition.BottomLeft),
                    new ("Bottom right", PopupPosition.BottomRight)
                };

                // Separators split items inside a visual group; the default category's items reuse
                // separator1 and the labelled separator2.
                var separator0 = new SettingItemSeparatorGroup(string.Empty, 0);
                var separator1 = new SettingItemSeparatorGroup(string.Empty, 10);
                var separator2 = new SettingItemSeparatorGroup(loc._("Default category"), 20);

                // Popup count and delay are limited to 1–10, and the delay is offered as whole
                // seconds, so a 2.7-second HidePopupDelay shows as 2.
                var generalSettings = new List<SettingItem>()
                {
                    new SettingItemBoolean(SETTINGS_NAME_ENABLE_NOTIFICATIONS, EnableNotifications)
                    {
                        VisualGroup = generalGroup,
                        SeparatorGroup = separator0
                    },
                    new SettingItemBoolean(SETTINGS_NAME_SHOW_POPUP, ShowPopup)
                    {
                        VisualGroup = generalGroup,
                        VisibilityMode = VisibilityMode.Disable
                    },
                    new SettingItemInteger(SETTINGS_NAME_MAX_POPUPS_COUNT, MaxPopupsCount)
                    {
                        VisualGroup = generalGroup,
                        Minimum = 1,
                        Maximum = 10,
                        SeparatorGroup = separator1,
                        SortIndex = 22
                    },
                    new SettingItemInteger(SETTINGS_NAME_HIDE_POPUP_DELAY, (int)HidePopupDelay.TotalSeconds)
                    {
                        VisualGroup = generalGroup,
                        Minimum = 1,
                        Maximum = 10,
                        SeparatorGroup = separator1,
                        SortIndex = 24
                    },
                    new SettingItemSelectorLocalized(SETTINGS_NAME_POPUPS_POSITION,
                    popupPositions.FirstOrDefault(x => x.Value.CompareTo(PopupsPosition) == 0), popupPositions)
                    {
                        // The selector starts on the choice whose value equals the current
                        // position; with no match, FirstOrDefault passes null.
                        VisualGroup = generalGroup,
                        SeparatorGroup = separator1,
                        SortIndex = 26
                    }
                };

                var defaultCategorySettings = new List<SettingItem>();
                // Each default category item is moved into the General visual group and given a
                // separator by name. The colour, visibility, messaging and sound items go under
                // the labelled separator, and every other item goes under separator1.
                foreach (var setting in DefaultCategory.Settings)
                {
                    setting.VisualGroup = generalGroup;
                    if (setting.Name == "Accent color" || setting.Name == "Show in Notification Center" || setting.Name == "Pop-up colors")
                    {
                        setting.SeparatorGroup = separator2;
                    }
                    else if (setting.Name == "Send to telegram" || setting.Name == "Send to email" || setting.Name == "Sound file")
                    {
                        setting.SeparatorGroup = separator2;
                    }
                    else
                    {
                        setting.SeparatorGroup = separator1;
                    }
                    defaultCategorySettings.Add(setting);
                }

                var customCategoriesSettings = new List<SettingItem>();
                // Each custom category gets its own visual group nested under the custom
                // categories section, with duplicate and remove buttons.
                foreach (var category in CustomCategories)
                {
                    var settingsGroup = new SettingItemVisualGroup(loc._(category.Name), 0, customCategoriesGroup)
                    {
                        FirstActionInfo = new GroupActionInfo(arg => DuplicateAlertData(((GroupActionInfo)arg).Tag.ToString()))
                        {
                            // The category id travels on the button's Tag, and the handler reads
                            // it back from the action argument rather than capturing the loop
                            // variable.
                            Tag = category.Id,
                            IconType = IconType.Duplicate,
                            NeedActionConfirmation = false,
                            Tooltip = loc._("Duplicate category"),
                        },
                        SecondActionInfo = new GroupActionInfo(arg => RemoveAlertData(((GroupActionInfo)arg).Tag.ToString()))
                        {
                            // Removal asks for confirmation first, unlike duplication.
                            Tag = category.Id,
                            IconType = IconType.Remove,
                            NeedActionConfirmation = true,
                            ConfirmationText = loc._("Are you sure want to delete this item?"),
                            Tooltip = loc._("Remove category"),
                            ManualChangesApplyingType = ManualChangesApplyingType.None
                        }
                    };

                    var categorySettings = category.Settings;
                    foreach (var setting in categorySettings)
                    {
                        setting.VisualGroup = settingsGroup;
                    }
                    // The inner group is named by category id, which is how the setter finds the
                    // category again.
                    customCategoriesSettings.Add(new SettingItemGroup(category.Id, categorySettings, 0) { VisualGroup = settingsGroup });
                }

                // AllowCreateEmptyGroup is set only on the custom categories group, which has no
                // items when no custom category exists.
                return new List<SettingItem>()
                {
                    new SettingItemGroup(SETTINGS_GROUP_GENERAL, generalSettings, 0)
                    {
                        VisualGroup = generalGroup,
                    },
                    new SettingItemGroup(SETTINGS_GROUP_DEFAULTCATEGORY, defaultCategorySettings, 0)
                    {
                        VisualGroup = defaultCategoryGroup,
                    },
                    new SettingItemGroup(SETTINGS_GROUP_CUSTOM_CATEGORIES, customCategoriesSettings, 0)
                    {
                        VisualGroup = customCategoriesGroup,
                        AllowCreateEmptyGroup = true
                    }
                };
            }

            set
            {
                // Unknown group or item names fall through the switches and are ignored. Each
                // value is cast to the type the getter put in, so a value of a different type
                // throws InvalidCastException.
                foreach (var item in value)
                {
                    switch (item.Name)
                    {
                        case SETTINGS_GROUP_GENERAL:
                            foreach (var setting in (List<SettingItem>)item.Value)
                            {
                                switch (setting.Name)
                                {
                                    case SETTINGS_NAME_ENABLE_NOTIFICATIONS:
                                        EnableNotifications = (bool)setting.Value;
                                        break;
                                    case SETTINGS_NAME_SHOW_POPUP:
                                        ShowPopup = (bool)setting.Value;
                                        break;
                                    case SETTINGS_NAME_MAX_POPUPS_COUNT:
                                        MaxPopupsCount = (int)setting.Value;
                                        break;
                                    case SETTINGS_NAME_HIDE_POPUP_DELAY:
                                        // The integer is seconds, so 3 becomes a 3-second delay.
                                        HidePopupDelay = TimeSpan.FromSeconds((int)setting.Value);
                                        break;
                                    case SETTINGS_NAME_POPUPS_POSITION:
                                        PopupsPosition = (PopupPosition)((SelectItem)setting.Value).Value;
                                        break;
                                }
                            }
                            break;
                        case SETTINGS_GROUP_DEFAULTCATEGORY:
                            // The whole list replaces the default category's settings before
                            // listeners are told.
                            DefaultCategory.Settings = (List<SettingItem>)item.Value;
                            OnCategorySettingsChanged?.Invoke(this, DefaultCategory);
                            break;
                        case SETTINGS_GROUP_CUSTOM_CATEGORIES:
                            foreach (var customCategorySettings in (List<SettingItem>)item.Value)
                            {
                                // An id with no existing category creates one with that id, named
                                // after the count before adding: with two categories, the new one
                                // is "Custom category 2".
                                var customCategory = CustomCategories.FirstOrDefault(x => x.Id == customCategorySettings.Name);
                                if (customCategory == null)
                                {
                                    customCategory = new NotificationCustomCategory(customCategorySettings.Name)
                                    {
                                        Name = $"Custom category {CustomCategories.Count}"
                                    };
                                    CustomCategories.Add(customCategory);
                                }
                                customCategory.Settings = (List<SettingItem>)customCategorySettings.Value;
                                // Raised once per custom category group, after its settings are
                                // assigned.
                                OnCategorySettingsChanged?.Invoke(this, customCategory);
                            }

                            // Reorders by SortIndex into a new list that replaces the collection
                            // object; OrderBy is stable, so equal indexes keep their order.
                            CustomCategories = CustomCategories.OrderBy(x => x.SortIndex).ToList();
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Carries the category whose settings were just applied by the Settings setter.
        /// </summary>
        public event EventHandler<NotificationCategoryBase> OnCategorySettingsChanged;

        /// <summary>
        /// Initializes a new instance of the <see cref="NotificationsManager"/> class.
        /// </summary>
        public NotificationsManager()
        {
            // The default category must exist before the factory settings write its colours and
            // sound.
            CustomCategories = new List<NotificationCustomCategory>();
            DefaultCategory = new NotificationCategoryBase();
            InitializeFactorySettings();
        }

        /// <summary>
        /// Initialize factory settings
        /// </summary>
        private void InitializeFactorySettings()
        {
            // Defaults: notifications and popups on, up to 5 popups, hidden after 3 seconds,
            // placed bottom right.
            EnableNotifications = true;

            ShowPopup = true;
            MaxPopupsCount = 5;
            HidePopupDelay = TimeSpan.FromSeconds(3);
            PopupsPosition = PopupPosition.BottomRight;

            DefaultCategory.AccentColor = Color.FromArgb(255, 7, 130, 160);
            DefaultCategory.PopupBackColor = Color.FromArgb(255, 0, 86, 108);
            DefaultCategory.PopupTextColor = Color.FromArgb(255, 255, 255, 255);
            DefaultCategory.SoundPath = "DefaultAlert.wav";
        }

        /// <summary>
        /// Duplicate custom category.
        /// </summary>
        private string DuplicateAlertData(string id)
        {
            // Returns null and adds nothing when the id is not found; otherwise the copy is
            // constructed from the source and named from the count before it is added.
            var source = CustomCategories.FirstOrDefault(c => c.Id == id);
            if (source == null)
            {
                return null;
            }
            var copy = new NotificationCustomCategory(source)
            {
                Name = $"Custom category {CustomCategories.Count}"
            };
            CustomCategories.Add(copy);
            return copy.Name;
        }

        /// <summary>
        /// Create custom category.
        /// </summary>
        private string CreateNewCategory()
        {
            // Creates an empty category named from the current count, for example "Custom category
            // 0" when the list is empty, and returns that name.
            var copy = new NotificationCustomCategory
            {
                Name = $"Custom category {CustomCategories.Count}"
            };
            CustomCategories.Add(copy);
            return copy.Name;
        }

        /// <summary>
        /// Handles the remove.
        /// </summary>
        /// <param name="Id">The Id.</param>
        private string RemoveAlertData(string Id)
        {
            // Returns null for an unknown id; after removal it returns the last remaining
            // category's name, or null when the list is now empty.
            var alertData = CustomCategories.FirstOrDefault(x => x.Id == Id);
            if (alertData == null)
            {
                return null;
            }
            CustomCategories.Remove(alertData);
            return CustomCategories.LastOrDefault()?.Name;
        }


    }
}
