/*
 * Enumerates how PKCS#12 contents are kept confidential; Unknown is the default.
 */
namespace System.Security.Cryptography.Pkcs
{
    public enum Pkcs12ConfidentialityMode
    {
        Unknown = 0,
        None = 1,
        Password = 2,
        PublicKey = 3
    }
}
