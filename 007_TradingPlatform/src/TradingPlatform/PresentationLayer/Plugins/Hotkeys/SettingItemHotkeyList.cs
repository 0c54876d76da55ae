/*
 * Setting item whose value is a list of hotkey information, optionally paired with a container of
 * custom hotkeys. ValueToXElement writes one Hotkey-List element with each plain entry and, when a
 * container is set, a nested Custom-Hotkey-List element. ValueFromXElement reverses this. It first
 * pulls out and removes the nested custom list, rebuilding each custom hotkey from its stored
 * type, and then reads every remaining child as plain hotkey information. The private HotkeyList
 * property is the typed view of Value and is exposed to data-contract serialization under the name
 * Value.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys
{
    [Serializable, DataContract]
    public sealed class SettingItemHotkeyList : SettingItem
    {
        private CustomHotkeysContainer _customHotkeysContainer;
        public CustomHotkeysContainer CustomHotkeysContainer
        {
            get => _customHotkeysContainer;
            private set => _customHotkeysContainer = value;
        }

        public override SettingItemType Type
        {
            get { return SettingItemType.HotkeyList; }
        }

        /// <summary>
        /// With this constructor the container stays null, so no custom list is written until one
        /// is loaded.
        /// </summary>
        public SettingItemHotkeyList(string name, List<HotkeyInformation> value, int sortIndex = 0)
            : base(name, value, sortIndex)
        { }

        public SettingItemHotkeyList(string name, List<HotkeyInformation> value, CustomHotkeysContainer customHotkeysContainer, int sortIndex = 0)
            : base(name, value, sortIndex)
        {
            CustomHotkeysContainer = customHotkeysContainer;
        }


        /// <summary>
        /// Leaves Value and the container unset until HotkeyList is assigned or ValueFromXElement
        /// runs.
        /// </summary>
        public SettingItemHotkeyList()
        { }

        public override SettingItem GetCopy()
        {
            // The copy points to the same container object as this item.
            return new SettingItemHotkeyList(Name, Value as List<HotkeyInformation>, SortIndex)
            {
                Text = Text,
                Description = Description,
                Enabled = Enabled,
                Relation = Relation,
                Group = Group,
                SeparatorGroup = SeparatorGroup,
                VisualGroup = VisualGroup,
                VisibilityMode = VisibilityMode,
                Visible = Visible,
                HotkeyList = HotkeyList,
                ValueChangingBehavior = ValueChangingBehavior,
                CustomHotkeysContainer = CustomHotkeysContainer,
            };
        }

        /// <summary>
        /// Only a List&lt;HotkeyInformation&gt; is accepted, so null and every other type are
        /// rejected.
        /// </summary>
        protected override bool IsValueTypeValid(object value)
        {
            return (value as List<HotkeyInformation>) != null;
        }

        [DataMember(Name = "Value")]
        private List<HotkeyInformation> HotkeyList
        {
            get { return Value as List<HotkeyInformation>; }
            set { Value = value; }
        }

        protected override XElement ValueToXElement()
        {
            var element = new XElement("Hotkey-List");
            foreach (var hotkeyInformation in HotkeyList)
            {
                element.Add(hotkeyInformation.ToXElement());
            }

            if (CustomHotkeysContainer != null)
            {
                // Each custom entry is written through its own information's ToXElement, which
                // includes the HotkeyType element that loading needs to pick the kind.
                var customElement = new XElement("Custom-Hotkey-List");
                foreach (var customHotkey in CustomHotkeysContainer.CustomHotkeys)
                {
                    customElement.Add(customHotkey.CustomHotkeyInfo.ToXElement());
                }

                element.Add(customElement);


            }

            return element;
        }

        protected override void ValueFromXElement(XElement element, DeserializationInfo deserializationInfo)
        {
            var hotkeyList = new List<HotkeyInformation>();

            var root = element.Element("Hotkey-List");

            if (root != null)
            {
                // The custom list is nested inside Hotkey-List rather than placed beside it,
                // matching how ValueToXElement writes it.
                var customElement = root.Element("Custom-Hotkey-List");
                if (customElement != null)
                {
                    var customHotkeys = new List<CustomHotkey>();

                    foreach (var c in customElement.Elements())
                    {
                        try
                        {
                            var customHotkeyTypeElement = c.Element("HotkeyType");

                            // Without a stored type there is no way to choose which custom hotkey
                            // to create, so the entry is skipped.
                            if (customHotkeyTypeElement == null)
                                continue;

                            // Creates a hotkey for the stored kind and then loads that entry's
                            // remaining fields into its information object.
                            var customHotkey = CustomHotkeysContainer.CreateCustomHotkey((CustomHotkeysType)customHotkeyTypeElement.ToInt());
                            customHotkey.CustomHotkeyInfo.FromXElement(c, deserializationInfo);

                            customHotkeys.Add(customHotkey);
                        }
                        catch (Exception ex) 
                        {
                            Core.Instance.Loggers.Log(ex, "Deserialization Custom Hotkey");
                        }
                    }


                    // A new container replaces any earlier one and holds only the entries that
                    // loaded.
                    CustomHotkeysContainer = new CustomHotkeysContainer();
                    CustomHotkeysContainer.CustomHotkeys = customHotkeys;

                    // The custom list is removed so the loop below does not read it as a plain
                    // HotkeyInformation. This changes the element passed in.
                    customElement.Remove();
                }

                foreach (var element2 in root.Elements())
                {
                    var info = new HotkeyInformation();
                    info.FromXElement(element2, deserializationInfo);

                    hotkeyList.Add(info);
                }
            }
            // When Hotkey-List is missing, Value becomes an empty list rather than keeping its old
            // contents.
            HotkeyList = hotkeyList;
    }
    }
}
