/*
 * Holds the panel-wide clock container choices as the strings shown in the settings UI, turns them
 * into a grouped list of setting items, and reads an edited list back into fields and derived enum
 * values. Assigning Settings always ends by raising OnClockContainerSettingsChanged, so listeners
 * can then read properties such as ClockStyleType, TimeFormat and NativeAlignment. The label
 * placement item is tied to the clock style: choosing Analog removes Inline from its choices. The
 * time format item is shown only for the first clock style entry.
 */
namespace GlobalTimesPanel
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    using Color = System.Drawing.Color;

    class ClocksContainerSettingsManager : ICustomizable
    {
        private const string SETTINGS_GROUP_CONTAINER_CLOCKS = "Container clocks settings";
        private string clockStyle;
        private string timeFormat;
        private string itemsContainment;
        private string itemsOverflow;
        private string itemsAlignment;
        private string itemLabelPlacment;
        /// <summary>
        /// These choice lists are filled once in the constructor. Their order matters, because the
        /// defaults and the label placement relation pick entries by index.
        /// </summary>
        private readonly List<string> itemsContainmentList;
        private readonly List<string> itemsOverflowList;
        private readonly List<string> itemsAlignmentList;
        private readonly List<SelectItem> clockStyleList;
        private readonly List<string> itemLabelPlacmentList;
        private readonly List<string> timeFormatList;

        /// <summary>
        /// This is static, so every instance shares one close confirmation flag.
        /// </summary>
        public static bool ShowConfirmationOnClosePanel { get; set; }
        public string Title { get; } = "Global clocks settings";

        /// <summary>
        /// Gives the instance a view of the static flag, which is used when building and reading
        /// the settings.
        /// </summary>
        private bool UseCloseConfirmation { get => ShowConfirmationOnClosePanel; set => ShowConfirmationOnClosePanel = value; }

        /// <summary>
        /// These compare against the exact choice text, so renaming an entry in the lists below
        /// changes their results.
        /// </summary>
        public bool IsItemsContainmentSeparated { get => this.itemsContainment == "Separated"; }

        public bool IsItemsOverflowAutoNewLine { get => this.itemsOverflow == "Auto new line"; }

        // Container settings

        public Color ContainerColor { get; private set; }

        public NativeAlignment NativeAlignment { get; private set; }

        public ItemLabelPlacment ItemLabelPlacment { get; private set; }

        /// <summary>
        /// Any value other than "24-hour" maps to AMPM; in the same way, any clock style other than
        /// "Digital" maps to Analog.
        /// </summary>
        public TimeFormat TimeFormat { get => this.timeFormat == "24-hour" ? TimeFormat.Hour24 : TimeFormat.AMPM; }

        public ClockStyleType ClockStyleType { get => this.clockStyle == "Digital" ? ClockStyleType.Digital : ClockStyleType.Analog; }

        public event Action<ClocksContainerSettingsManager> OnClockContainerSettingsChanged;

        public IList<SettingItem> Settings
        {
            get
            {
                var settingItems = new List<SettingItem>();

                var containerSettings = new List<SettingItem>();

                // The two separator groups, numbered 0 and 1, keep the container layout items
                // apart from the per-clock appearance items.
                var containerSeparator = new SettingItemSeparatorGroup("", 0);

                containerSettings.Add(new SettingItemSelector("ItemsContainment", this.itemsContainment, this.itemsContainmentList)
                {
                    Text = loc._("Items containment"),
                    SeparatorGroup = containerSeparator
                });

                containerSettings.Add(new SettingItemSelector("ItemsOverflow", this.itemsOverflow, this.itemsOverflowList)
                {
                    Text = loc._("Items overflow"),
                    SeparatorGroup = containerSeparator
                });

                containerSettings.Add(new SettingItemSelector("ItemsAlignment", this.itemsAlignment, this.itemsAlignmentList)
                {
                    Text = loc._("Items alignment"),
                    SeparatorGroup = containerSeparator
                });

                containerSettings.Add(new SettingItemColor(nameof(ContainerColor), this.ContainerColor)
                {
                    Text = loc._("Container color"),
                    ColorText = loc._("Back"),
                    SeparatorGroup = containerSeparator
                });

                var itemsGraphicSettingsSeparator = new SettingItemSeparatorGroup("", 1);

                // This item uses SelectItem entries, so its value is read back through
                // SelectItem.Value in both the relation callback and the setter.
                containerSettings.Add(new SettingItemSelectorLocalized("ClockStyle", this.clockStyle, clockStyleList)
                {
                    Text = loc._("Clock style"),
                    SeparatorGroup = itemsGraphicSettingsSeparator
                });

                containerSettings.Add(new SettingItemSelector("ItemsLabelPlacment", this.itemLabelPlacment, this.itemLabelPlacmentList)
                {
                    Text = loc._("Items label placment"),
                    SeparatorGroup = itemsGraphicSettingsSeparator,
                    Relation = new SettingItemRelationAction(new Dictionary<string, SettingItemRelationCallback>()
                    {
                        {
                            "ClockStyle",
                            (changedItem, dependedItem) =>
                            {
                                // Runs when ClockStyle changes. For Analog, only the first two
                                // placements (Above and Below) remain, and a selected Inline falls
                                // back to Above. For any other style, the full list is restored if
                                // Inline was missing.
                                var style = (changedItem.Value as SelectItem).Value as string;
                                var depended = dependedItem as SettingItemSelector;

                                if (style == "Analog")
                                {
                                    depended.Items = depended.Items.Take(2).ToList();

                                    if ((string)depended.Value == "Inline")
                                    {
                                        depended.Value = "Above";
                                    }
                                }
                                else if (!depended.Items.Contains("Inline"))
                                {
                                    depended.Items = this.itemLabelPlacmentList;
                                }

                                return true;
                            }
                        }
                    })
                });

                // Shown only while ClockStyle holds the first style entry, Digital.
                containerSettings.Add(new SettingItemSelector("TimeFormat", this.timeFormat, this.timeFormatList)
                {
                    Text = loc._("Time format"),
                    SeparatorGroup = itemsGraphicSettingsSeparator,
                    Relation = new SettingItemRelationVisibility("ClockStyle", new object[] { clockStyleList[0] })
                });

                // Unlike the items above, this one has no separator group.
                containerSettings.Add(new SettingItemBoolean(nameof(ShowConfirmationOnClosePanel), this.UseCloseConfirmation, 100)
                {
                    Text = loc._("Confirm on panel's close")
                });

                // All items are nested in one named group, and the setter looks up that same name
                // before it reads any item.
                settingItems.Add(new SettingItemGroup(SETTINGS_GROUP_CONTAINER_CLOCKS, containerSettings));

                return settingItems;
            }
            set
            {
                // Each key is optional, and a missing key leaves its field as it was, so a partial
                // list changes only what it contains.
                var settings = new SettingsHolder(value);

                if (settings.TryGetValue(SETTINGS_GROUP_CONTAINER_CLOCKS, out var groupValue))
                {
                    var group = new SettingsHolder(groupValue.Value as IList<SettingItem>);

                    if (group.TryGetValue("ItemsContainment", out SettingItem item))
                    {
                        this.itemsContainment = item.Value as string;
                    }

                    if (group.TryGetValue("ItemsOverflow", out item))
                    {
                        this.itemsOverflow = item.Value as string;
                    }

                    if (group.TryGetValue("ItemsAlignment", out item))
                    {
                        this.itemsAlignment = item.Value as string;

                        // Text other than Left, Center or Right is still stored in itemsAlignment
                        // but leaves NativeAlignment unchanged; label placement below follows the
                        // same pattern.
                        this.NativeAlignment = (item.Value as string) switch
                        {
                            "Left" => NativeAlignment.Left,
                            "Center" => NativeAlignment.Center,
                            "Right" => NativeAlignment.Right,
                            _ => this.NativeAlignment,
                        };
                    }

                    if (group.TryGetValue(nameof(ContainerColor), out item))
                    {
                        // This is a direct cast, so a value that is not a Color throws
                        // InvalidCastException, and a null value throws NullReferenceException.
                        this.ContainerColor = (Color)item.Value;
                    }

                    if (group.TryGetValue("ClockStyle", out item))
                    {
                        // Reads the inner Value of the SelectItem; if the value is not a
                        // SelectItem, the as cast gives null and this throws
                        // NullReferenceException.
                        this.clockStyle = (item.Value as SelectItem).Value as string;
                    }

                    if (group.TryGetValue("ItemsLabelPlacment", out item))
                    {
                        this.itemLabelPlacment = item.Value as string;

                        this.ItemLabelPlacment = (item.Value as string) switch
                        {
                            "Above" => ItemLabelPlacment.Above,
                            "Below" => ItemLabelPlacment.Below,
                            "Inline" => ItemLabelPlacment.Inline,
                            _ => this.ItemLabelPlacment,
                        };
                    }

                    if (group.TryGetValue("TimeFormat", out item))
                    {
                        this.timeFormat = item.Value as string;
                    }

                    // The confirmation flag is taken only when the item's change reason is
                    // Program; any other reason leaves the shared static flag untouched.
                    if (group.TryGetValue(nameof(ShowConfirmationOnClosePanel), out item) && item.ValueChangingReason == SettingItemValueChangingReason.Program)
                    {
                        this.UseCloseConfirmation = (bool)item.Value;
                    }
                }

                // Raised after every assignment of Settings, even when the group was absent and
                // nothing changed.
                this.OnClockContainerSettingsChanged?.Invoke(this);
            }
        }

        public ClocksContainerSettingsManager()
        {
            this.itemsContainmentList = new()
            {
                "Joined",
                "Separated"
            };

            this.itemsOverflowList = new()
            {
                "One line hidden",
                "Auto new line"
            };

            this.itemsAlignmentList = new()
            {
                "Left",
                "Right",
                "Center"
            };

            this.clockStyleList = new List<SelectItem>
            {
                new SelectItem(nameof(ClockStyleType.Digital), null),
                new SelectItem(nameof(ClockStyleType.Analog), null)
            };

            this.itemLabelPlacmentList = new()
            {
                nameof(ItemLabelPlacment.Above),
                nameof(ItemLabelPlacment.Below),
                nameof(ItemLabelPlacment.Inline)
            };

            this.timeFormatList = new()
            {
                "24-hour",
                "AM/PM"
            };

            // The defaults are picked by index: Separated, Auto new line, Left, Above and 24-hour.
            // The container color comes from the window back color of the selected theme.
            this.itemsContainment = this.itemsContainmentList[1];
            this.itemsOverflow = this.itemsOverflowList[1];
            this.itemsAlignment = this.itemsAlignmentList[0];
            this.ContainerColor = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.SelectedTheme.WindowBackColor;
            // The clock style default is the ToString text of the first SelectItem, and
            // ClockStyleType compares that text with "Digital".
            this.clockStyle = this.clockStyleList[0].ToString();
            this.itemLabelPlacment = this.itemLabelPlacmentList[0];
            this.timeFormat = this.timeFormatList[0];
        }
    }
}
