// Stand-in for AuthenticodeExaminer.FileInspector (the package, a wrapper of Windows' WinVerifyTrust, is not served
// here). It reads the file's real Authenticode data: the PE security directory and the PKCS#7 signed data in it.
// A file without that data is not signed (NoSignature); a signature whose CMS check fails is BadSignature; a
// signer whose chain does not reach a trusted root is UntrustedRoot.
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;

namespace AuthenticodeExaminer;

public class FileInspector
{
    private const ushort WinCertTypePkcsSignedData = 0x0002;

    private readonly string filePath;

    public FileInspector(string filePath)
    {
        this.filePath = filePath ?? throw new ArgumentNullException(nameof(filePath));
    }

    public SignatureCheckResult Validate(RevocationChecking revocationChecking = RevocationChecking.Offline)
    {
        var cms = this.ReadSignedData();
        if (cms == null || cms.SignerInfos.Count == 0)
            return SignatureCheckResult.NoSignature;

        try
        {
            cms.CheckSignature(verifySignatureOnly: true);
        }
        catch (System.Security.Cryptography.CryptographicException)
        {
            return SignatureCheckResult.BadSignature;
        }

        foreach (var signer in cms.SignerInfos)
        {
            if (signer.Certificate == null)
                return SignatureCheckResult.UnknownSubject;

            using var chain = new X509Chain();
            chain.ChainPolicy.RevocationMode = revocationChecking switch
            {
                RevocationChecking.Online => X509RevocationMode.Online,
                RevocationChecking.Offline => X509RevocationMode.Offline,
                _ => X509RevocationMode.NoCheck,
            };
            chain.ChainPolicy.ExtraStore.AddRange(cms.Certificates);
            if (!chain.Build(signer.Certificate))
            {
                var status = chain.ChainStatus.Select(s => s.Status).Aggregate(X509ChainStatusFlags.NoError, (a, b) => a | b);
                if (status.HasFlag(X509ChainStatusFlags.Revoked))
                    return SignatureCheckResult.RevokedCertificate;
                if (status.HasFlag(X509ChainStatusFlags.NotTimeValid))
                    return SignatureCheckResult.ExpiredCertificate;
                return SignatureCheckResult.UntrustedRoot;
            }
        }

        return SignatureCheckResult.Valid;
    }

    public IEnumerable<AuthenticodeSignature> GetSignatures()
    {
        var cms = this.ReadSignedData();
        if (cms == null)
            return Array.Empty<AuthenticodeSignature>();

        return cms.SignerInfos.Cast<SignerInfo>()
            .Where(s => s.Certificate != null)
            .Select(s => new AuthenticodeSignature(s, cms.Certificates))
            .ToList();
    }

    /// <summary>The PKCS#7 signed data of the PE security directory, or null where the file carries none.</summary>
    private SignedCms ReadSignedData()
    {
        using var stream = File.OpenRead(this.filePath);
        using var reader = new BinaryReader(stream);

        if (stream.Length < 0x40 || reader.ReadUInt16() != 0x5A4D) // "MZ"
            return null;

        stream.Position = 0x3C;
        int peOffset = reader.ReadInt32();
        if (peOffset <= 0 || peOffset + 24 > stream.Length)
            return null;

        stream.Position = peOffset;
        if (reader.ReadUInt32() != 0x00004550) // "PE\0\0"
            return null;

        stream.Position = peOffset + 4 + 20; // after the COFF header
        ushort magic = reader.ReadUInt16();
        int dataDirectories = magic switch
        {
            0x10B => 96,  // PE32
            0x20B => 112, // PE32+
            _ => -1,
        };
        if (dataDirectories < 0)
            return null;

        stream.Position = peOffset + 4 + 20 + dataDirectories + 4 * 8; // entry 4: the security directory
        uint certOffset = reader.ReadUInt32();
        uint certSize = reader.ReadUInt32();
        if (certOffset == 0 || certSize < 8 || certOffset + certSize > stream.Length)
            return null;

        stream.Position = certOffset;
        uint length = reader.ReadUInt32();
        reader.ReadUInt16(); // revision
        ushort type = reader.ReadUInt16();
        if (type != WinCertTypePkcsSignedData || length < 8 || length > certSize)
            return null;

        byte[] data = reader.ReadBytes((int)length - 8);
        try
        {
            var cms = new SignedCms();
            cms.Decode(data);
            return cms;
        }
        catch (System.Security.Cryptography.CryptographicException)
        {
            return null;
        }
    }
}
