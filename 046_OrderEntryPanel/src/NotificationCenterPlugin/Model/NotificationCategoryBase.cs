/*
 * Holds the delivery options for one notification category (accent colour, whether to show it in
 * the Notification Center, the pop-up toggle and colours, a sound file, and Telegram and email
 * flags) and converts them to and from platform SettingItem lists. The Settings getter builds a
 * new list from the current properties on every call. The setter writes values back by matching
 * each item's Name against the constants declared here, so the getter's item names and the
 * setter's cases must stay in step. The parameterless constructor supplies defaults, and the
 * second constructor copies every delivery option from an existing NotificationCustomCategory.
 */
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;

namespace NotificationCenterPlugin.Model
{
    internal class NotificationCategoryBase : ICustomizable
    {
        /// <summary>
        /// These names are also the lookup keys in the Settings setter, so renaming one stops that
        /// option from round-tripping.
        /// </summary>
        internal const string SETTINGS_NAME_ACCENT_COLOR = "Accent color";
        /// <summary>
        /// Used only as the pop-up item's caption. The setter has no case for it because the pop-up
        /// flag travels as the checkbox state of the pop-up colours item.
        /// </summary>
        private const string SETTINGS_NAME_SHOW_POPUP = "Show pop-up";
        internal const string SETTINGS_NAME_SHOW_IN_NOTIFICATION_CENTER = "Show in Notification Center";
        internal const string SETTINGS_NAME_POPUP_COLORS = "Pop-up colors";
        internal const string SETTINGS_NAME_SEND_TO_TELEGRAM = "Send to telegram";
        internal const string SETTINGS_NAME_SEND_TO_EMAIL = "Send to email";
        internal const string SETTINGS_NAME_SOUND_PATH = "Sound file";

        /// <summary>
        /// The base category always reports Default and discards assignments.
        /// NotificationCustomCategory overrides this with a stored auto-property.
        /// </summary>
        public virtual string Name
        {
            get => "Default";
            set { }
        }

        public Color AccentColor { get; set; }

        public bool ShowInNotificationCenter { get; set; }

        public bool ShowPopup { get; set; }

        public Color PopupTextColor { get; set; }

        public Color PopupBackColor { get; set; }

        public bool SendToTelegram { get; set; }

        public bool SendToEmail { get; set; }

        public bool PlaySound { get; set; }

        public string SoundPath { get; set; }

        public virtual IList<SettingItem> Settings
        {
            get
            {
                // One visibility relation is shared by every item below the switcher, tying their
                // visibility to the Show in Notification Center switcher being true.
                var relation = new SettingItemRelationVisibility(SETTINGS_NAME_SHOW_IN_NOTIFICATION_CENTER, true);
                return new List<SettingItem>
                {
                    new SettingItemBooleanSwitcher(SETTINGS_NAME_SHOW_IN_NOTIFICATION_CENTER, ShowInNotificationCenter, 29)
                    {
                        Text = loc._(SETTINGS_NAME_SHOW_IN_NOTIFICATION_CENTER)
                    },
                    new SettingItemColor(SETTINGS_NAME_ACCENT_COLOR, AccentColor, 30)
                    {
                        Relation = relation
                    },
                    new SettingItemPairColor(SETTINGS_NAME_POPUP_COLORS, new PairColor(PopupTextColor, PopupBackColor, loc._("Text"), loc._("Back")), 40)
                    {
                        // This one item carries two options: both colours as its Value, and
                        // ShowPopup as its checkbox state.
                        WithCheckBox = true,
                        Checked      = ShowPopup,
                        Text         = SETTINGS_NAME_SHOW_POPUP,
                        Relation     = relation,
                    },
                    new SettingItemFile(SETTINGS_NAME_SOUND_PATH, SoundPath, "Wav files (.wav)|*.wav", 45)
                    {
                        Checked       = PlaySound,
                        WithCheckBox  = true,
                        Text          = "Play sound",
                        DefaultFolder = FilesHelper.SoundsFolder,
                        SortIndex     = 50,
                        Relation      = relation,
                    },
                    new SettingItemBoolean(SETTINGS_NAME_SEND_TO_TELEGRAM, SendToTelegram, 60)
                    {
                        Relation = relation
                    },
                    new SettingItemBoolean(SETTINGS_NAME_SEND_TO_EMAIL, SendToEmail, 70)
                    {
                        Relation = relation
                    }
                };
            }
            // Items are matched by Name. Unknown names are skipped, and an option with no matching
            // item keeps its current value. The direct casts for colours and booleans throw if an
            // item with a known name carries a value of another type, or null where a value type
            // is expected.
            set
            {
                foreach (var setting in value)
                {
                    switch (setting.Name)
                    {
                        case SETTINGS_NAME_ACCENT_COLOR:
                            AccentColor = (Color)setting.Value;
                            break;
                        case SETTINGS_NAME_POPUP_COLORS:
                            // The colours and the pop-up flag are checked separately. A PairColor
                            // value updates both colours even when the item is not a
                            // SettingItemPairColor, and in that case ShowPopup stays as it was.
                            if (setting.Value is PairColor settingValue)
                            {
                                PopupTextColor = settingValue.Color1;
                                PopupBackColor = settingValue.Color2;
                            }
                            if (setting is not SettingItemPairColor settingItemPairColor)
                                continue;
                            ShowPopup = settingItemPairColor.Checked;
                            break;
                        case SETTINGS_NAME_SOUND_PATH:
                            // The path and the checkbox are read together from the file item. An
                            // item of another type with this name changes neither SoundPath nor
                            // PlaySound.
                            if (setting is not SettingItemFile settingItemFile)
                                continue;
                            SoundPath = (string)settingItemFile.Value;
                            PlaySound = settingItemFile.Checked;
                            break;
                        case SETTINGS_NAME_SEND_TO_TELEGRAM:
                            SendToTelegram = (bool)setting.Value;
                            break;
                        case SETTINGS_NAME_SEND_TO_EMAIL:
                            SendToEmail = (bool)setting.Value;
                            break;
                        case SETTINGS_NAME_SHOW_IN_NOTIFICATION_CENTER:
                            ShowInNotificationCenter = (bool)setting.Value;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// A new category is shown in the Notification Center and as a pop-up with black text on
        /// grey. Telegram, email and sound stay false, and SoundPath stays null.
        /// </summary>
        public NotificationCategoryBase()
        {
            ShowPopup = true;
            ShowInNotificationCenter = true;
            AccentColor = Color.Gray;
            PopupTextColor = Color.Black;
            PopupBackColor = Color.Gray;
        }

        /// <summary>
        /// Copies the nine base options from a custom category. Name is not copied here because the
        /// base Name ignores assignments.
        /// </summary>
        public NotificationCategoryBase(NotificationCustomCategory category)
        {
            AccentColor = category.AccentColor;
            ShowInNotificationCenter = category.ShowInNotificationCenter;
            ShowPopup = category.ShowPopup;
            PopupTextColor = category.PopupTextColor;
            PopupBackColor = category.PopupBackColor;
            SendToTelegram = category.SendToTelegram;
            SendToEmail = category.SendToEmail;
            PlaySound = category.PlaySound;
            SoundPath = category.SoundPath;
        }
    }
}
