namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys
{
    using System;
    using System.Runtime.Serialization;
    using System.Xml.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Serialization;

    /// <summary>
    /// Contains information about hotkey.
    /// </summary>
    [Serializable]
    [DataContract]
    public class HotkeyInformation : IEquatable<HotkeyInformation>, IXElementSerialization
    {
        public const string GENERAL_GROUP = "General";

        /// <summary>
        /// Gets unique id of hotkey.
        /// </summary>
        private string _id;

        private NativeKey _key;

        private NativeModifierKeys _modifiers;

        private string _name;

        /// <summary>
        /// New instances start in a default group. FromXElement never sets Name or GroupName, so
        /// they keep whatever the instance already held.
        /// </summary>
        private string _groupName = g.qf.낰냯();

        /// <summary>
        /// Gets unique id of hotkey.
        /// </summary>
        /// <value>Unique id of hotkey.</value>
        [DataMember(Name = "Id")]
        public string Id
        {
            get => _id;
            set => _id = value;
        }

        /// <summary>
        /// Gets the key.
        /// </summary>
        /// <value>Key.</value>
        [DataMember(Name = "Key")]
        public NativeKey Key
        {
            get => _key;
            set => _key = value;
        }

        /// <summary>
        /// Gets the modifier keys.
        /// </summary>
        /// <value>Modifier keys.</value>
        [DataMember(Name = "Modifiers")]
        public NativeModifierKeys Modifiers
        {
            get => _modifiers;
            set => _modifiers = value;
        }

        /// <summary>
        /// Gets the name of the hotkey.
        /// </summary>
        /// <value>The name of the hotkey.</value>
        public string Name
        {
            get => _name;
            set => _name = value;
        }

        /// <summary>
        /// Gets the group name of the hotkey.
        /// </summary>
        /// <value>Group name of the hotkey.</value>
        public string GroupName
        {
            get => _groupName;
            set => _groupName = value;
        }

        /// <summary>
        ///   Creates new hotkey information object.
        /// </summary>
        /// <param name="key">Hotkey key.</param>
        /// <param name="modifiers">Hotkey modifier kets.</param>
        /// <param name="name">Hotkey name.</param>
        /// <param name="id">Where hotkey is used.</param>
        public HotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id)
        {
            Key = key;
            Modifiers = modifiers;
            Name = name;
            Id = id;
        }

        /// <summary>
        /// Parameterless constructor for deserializers. Key and Modifiers stay at their default
        /// values until set.
        /// </summary>
        public HotkeyInformation()
        {
        }

        /// <summary>
        /// Equality uses only key and modifiers. Id, Name and GroupName are ignored, so two
        /// different actions bound to the same combination compare equal.
        /// </summary>
        public bool Equals(HotkeyInformation other)
        {
            if (other == null)
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }
            return Key == other.Key && Modifiers == other.Modifiers;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }
            if (ReferenceEquals(this, obj))
            {
                return true;
            }
            // The exact type check means a subclass instance never equals a base instance through
            // this overload, although the typed Equals does not check type.
            if (obj.GetType() != this.GetType())
            {
                return false;
            }
            return Equals((HotkeyInformation)obj);
        }

        public override int GetHashCode()
        {
            // Hashes the same two fields that Equals compares, so equal objects hash alike. For
            // example, Key 10 and Modifiers 1 give 3970 ^ 1 = 3971.
            return ((int)Key * 397) ^ (int)Modifiers;
        }

        /// <summary>
        /// Key and Modifiers are written as integers. Name and GroupName are not written.
        /// </summary>
        public virtual XElement ToXElement()
        {
            var element = new XElement(g.qf.낰냬());
            element.Add(new XElement(g.qf.낰납(), Id));
            element.Add(new XElement(g.qf.낰낷(), (int)Key));
            element.Add(new XElement(g.qf.낰냂(), (int)Modifiers));

            return element;
        }

        /// <summary>
        /// All three child elements must be present: a missing one throws NullReferenceException,
        /// and a non-integer value throws FormatException.
        /// </summary>
        public virtual void FromXElement(XElement element, DeserializationInfo deserializationInfo)
        {
            Id = element.Element(g.qf.낰납()).Value;
            Key = (NativeKey)int.Parse(element.Element(g.qf.낰낷()).Value);
            Modifiers = (NativeModifierKeys)int.Parse(element.Element(g.qf.낰냂()).Value);
        }
    }
}
