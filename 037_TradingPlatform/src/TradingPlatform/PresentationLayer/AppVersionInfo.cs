/*
 * Reads one application version entry from XML: the element text becomes Version, and an optional
 * attribute that parses as a VersionType replaces the Beta default.
 */
using System;
using System.Xml.Linq;
using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.PresentationLayer
{
    internal sealed class AppVersionInfo : IXElementSerialization
    {
        public Version Version { get; private set; }

        public VersionType VersionType { get; set; }

        public AppVersionInfo()
        {
            VersionType = VersionType.Beta;
        }

        public void FromXElement(XElement element, DeserializationInfo deserializationInfo)
        {
            // Malformed version text makes the Version constructor throw, and the exception
            // reaches the caller.
            this.Version = new Version(element.Value);
            var typeAttribute = element.Attribute(a.bt.넍());
            // A missing or unparsable attribute keeps Beta.
            if (typeAttribute != null &&
                Enum.TryParse(typeAttribute.Value, out VersionType parsedResult))
            {
                this.VersionType = parsedResult;
            }
        }

        public XElement ToXElement()
        {
            throw new NotSupportedException();
        }
    }
}
