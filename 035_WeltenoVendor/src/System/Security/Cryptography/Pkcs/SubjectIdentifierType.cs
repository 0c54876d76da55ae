/*
 * Enumerates CMS signer identifier forms; NoSignature marks a signer without signature.
 */
namespace System.Security.Cryptography.Pkcs
{
    public enum SubjectIdentifierType
    {
        Unknown = 0,
        IssuerAndSerialNumber = 1,
        SubjectKeyIdentifier = 2,
        NoSignature = 3
    }
}
