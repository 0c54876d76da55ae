/*
 * Enumerates how a PKCS#12 file's integrity is protected; Unknown is the default.
 */
namespace System.Security.Cryptography.Pkcs
{
    public enum Pkcs12IntegrityMode
    {
        Unknown = 0,
        None = 1,
        Password = 2,
        PublicKey = 3
    }
}
