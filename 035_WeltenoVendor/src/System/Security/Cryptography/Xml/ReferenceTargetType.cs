/*
 * Names what a signature reference points at: stream, element or URI.
 */
namespace System.Security.Cryptography.Xml
{
    internal enum ReferenceTargetType
    {
        Stream,
        XmlElement,
        UriReference
    }
}
