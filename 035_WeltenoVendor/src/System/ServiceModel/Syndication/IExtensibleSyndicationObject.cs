/*
 * Exposes a syndication object's extra XML attributes, keyed by qualified name, and extension
 * elements.
 */
using System.Collections.Generic;
using System.Xml;

namespace System.ServiceModel.Syndication
{
    internal interface IExtensibleSyndicationObject
    {
        Dictionary<XmlQualifiedName, string> AttributeExtensions { get; }
        SyndicationElementExtensionCollection ElementExtensions { get; }
    }
}
