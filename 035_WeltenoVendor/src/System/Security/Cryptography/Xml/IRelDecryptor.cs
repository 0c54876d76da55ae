using System.IO;

namespace System.Security.Cryptography.Xml
{
    public interface IRelDecryptor
    {
        /// <summary>
        /// Declares a pluggable decryptor turning an encrypted stream into a decrypted stream.
        /// </summary>
        public Stream Decrypt(EncryptionMethod encryptionMethod, KeyInfo keyInfo, Stream toDecrypt);
    }
}
