/*
 * Extends hotkey information with an active flag, a hotkey kind and an optional list of setting
 * items, and writes all of them to XML next to the base fields. ToXElement writes Name, IsActive,
 * the kind as an integer and, only when HasSettings is true, a Settings element. FromXElement
 * reads each value back only when its element exists, so a missing node keeps the current value.
 * Setting items are rebuilt through a separate DeserializationInfo built on SettingItem's factory.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Strategy;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Trading;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Views;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom
{
    public class CustomHotkeyInformation : HotkeyInformation, ICustomizable
    {
        public bool IsActive { get; set; }

        public CustomHotkeysType HotkeyType { get; private set; }

        /// <summary>
        /// A null Settings gives a null count, and null &gt; 0 is false, so a null list and an
        /// empty list both count as having no settings.
        /// </summary>
        public virtual bool HasSettings => this.Settings?.Count > 0;

        public virtual bool HasErrors => false;

        /// <summary>
        /// A hotkey runs only while it is active and reports no errors. Subclasses can override
        /// HasErrors to block invocation.
        /// </summary>
        public virtual bool AllowToInvoke => IsActive && !HasErrors;

        public CustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, CustomHotkeysType type, string name, string id)
            : base(key, modifiers, name, id)
        {
            HotkeyType = type;
            // New instances start active. A saved IsActive value can turn this off later.
            IsActive = true;
        }


        /// <summary>
        /// The base getter returns a new empty list on every read and the setter discards its
        /// value. A subclass must override both for settings to be saved and loaded.
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get => new List<SettingItem>();
            set { }
        }

        public override XElement ToXElement()
        {
            var res = base.ToXElement();
            res.Add(new XElement("Name", this.Name));
            res.Add(new XElement("IsActive", IsActive));

            // The kind is stored as its integer value and cast back on load, so renumbering
            // CustomHotkeysType changes how saved files are read.
            res.Add(new XElement("HotkeyType", (int)HotkeyType));

            if (HasSettings)
            {
                var settings = new XElement("Settings");
                foreach (var item in this.Settings)
                {
                    settings.Add(item.ToXElement());
                }

                res.Add(settings);
            }


            return res;
        }

        public override void FromXElement(XElement element, DeserializationInfo deserializationInfo)
        {
            base.FromXElement(element, deserializationInfo);

            var name = element.Element("Name");

            if (name != null)
                this.Name = name.Value;

            var isActiveNode = element.Element("IsActive");

            if (isActiveNode != null)
                this.IsActive = isActiveNode.ToBool();

            var type = element.Element("HotkeyType");

            if (type != null)
                HotkeyType = (CustomHotkeysType)type.ToInt();

            var settings = element.Element("Settings");

            if (settings != null)
                this.Settings = FromXElementToSettingItems(settings.Elements(), deserializationInfo);
        }


        protected IList<SettingItem> FromXElementToSettingItems(IEnumerable<XElement> xElement, DeserializationInfo deserializationInfo)
        {
            var settings = new List<SettingItem>();

            // The caller's Version is carried over so that setting items are read with the same
            // format version as the hotkey that holds them.
            var newDeserializationInfo = new DeserializationInfo(SettingItem.DesserrializationFabric)
            {
                Version = deserializationInfo.Version
            };

            foreach (var element in xElement)
            {
                var obj = Serializer.DeserializeNode(element, newDeserializationInfo) as SettingItem;

                // A node that does not deserialize to a SettingItem is dropped without any error.
                if (obj != null)
                {
                    settings.Add(obj);
                }
            }

            return settings;
        }
    }
}
