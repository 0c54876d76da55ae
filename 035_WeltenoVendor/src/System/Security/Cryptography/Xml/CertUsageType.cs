/*
 * Marks whether a certificate is wanted for verification or for decryption.
 */
namespace System.Security.Cryptography.Xml
{
    internal enum CertUsageType
    {
        Verification,
        Decryption
    }
}
