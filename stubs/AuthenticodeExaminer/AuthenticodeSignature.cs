// Stand-in for AuthenticodeExaminer.AuthenticodeSignature (the package is not served here): one signer of a file.
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;

namespace AuthenticodeExaminer;

public class AuthenticodeSignature
{
    internal AuthenticodeSignature(SignerInfo signer, X509Certificate2Collection additionalCertificates)
    {
        this.SignerInfo = signer;
        this.SigningCertificate = signer.Certificate;
        this.AdditionalCertificates = additionalCertificates;
    }

    public X509Certificate2 SigningCertificate { get; }
    public X509Certificate2Collection AdditionalCertificates { get; }
    internal SignerInfo SignerInfo { get; }
}
