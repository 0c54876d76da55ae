/*
 * Enumerates ways a CMS party is identified: by certificate or key.
 */
namespace System.Security.Cryptography.Pkcs
{
    public enum SubjectIdentifierOrKeyType
    {
        Unknown = 0,
        IssuerAndSerialNumber = 1,
        SubjectKeyIdentifier = 2,
        PublicKeyInfo = 3
    }
}
