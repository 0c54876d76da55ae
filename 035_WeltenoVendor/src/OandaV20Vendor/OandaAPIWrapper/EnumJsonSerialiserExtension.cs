/*
 * Converts enum values to and from the strings in their EnumMember attributes, using reflection on
 * the enum's type in both directions.
 */
using System;
using System.Linq;
using System.Runtime.Serialization;

namespace OandaV20Vendor.OandaAPIWrapper
{
    public static class EnumJsonSerialiserExtension
    {
        /// <summary>
        /// Scans every member of the enum's type for an EnumMember value that equals stringValue
        /// exactly, including case, then parses that member's name. When nothing matches, the
        /// receiver comes back unchanged, so it doubles as the default value.
        /// </summary>
        public static Enum DeserializeFromJson(this Enum enumObj, string stringValue)
        {
            var type = enumObj.GetType();
            var test = type.GetMembers()
                                        .Select(x => new {Member = x, Attribute = x.GetCustomAttributes(typeof(EnumMemberAttribute), false).OfType<EnumMemberAttribute>().FirstOrDefault()})
                                        .FirstOrDefault(x => x.Attribute != null && x.Attribute.Value == stringValue);

            if (test != null)
                enumObj= (Enum)Enum.Parse(type, test.Member.Name);

            return enumObj;

        }
        /// <summary>
        /// Every value passed here needs an EnumMember attribute. Without one, the attribute array
        /// is empty and indexing it throws. A value whose ToString names no single member fails at
        /// GetMember's [0].
        /// </summary>
        public static string SerializeToJson(this Enum enumObj)
        {
            var attributes = (EnumMemberAttribute[])enumObj.GetType().GetMember(enumObj.ToString())[0].GetCustomAttributes(typeof(EnumMemberAttribute), false);
            return attributes[0].Value;
        }
    }
}
