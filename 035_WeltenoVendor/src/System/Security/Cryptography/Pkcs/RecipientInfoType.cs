/*
 * Distinguishes CMS recipient info kinds: key transport or key agreement.
 */
namespace System.Security.Cryptography.Pkcs
{
    public enum RecipientInfoType
    {
        Unknown = 0,
        KeyTransport = 1,
        KeyAgreement = 2
    }
}
