// Stand-in for AuthenticodeExaminer.SignatureCheckResult (the package is not served here).
// Values are the WinVerifyTrust results the library reports.
namespace AuthenticodeExaminer;

public enum SignatureCheckResult
{
    Valid = 0,
    AllSignaturesVerified = 0,
    Success = 0,
    AllOk = 0,
    NoSignature = unchecked((int)0x800B0100),
    BadDigest = unchecked((int)0x80096010),
    UnknownProvider = unchecked((int)0x800B0001),
    UnknownSubject = unchecked((int)0x800B0003),
    NotTrusted = unchecked((int)0x800B0004),
    UntrustedRoot = unchecked((int)0x800B0109),
    ExplicitDistrust = unchecked((int)0x800B0111),
    RevokedCertificate = unchecked((int)0x800B010C),
    ExpiredCertificate = unchecked((int)0x800B0101),
    BadSignature = unchecked((int)0x80096001),
    InvalidChain = unchecked((int)0x800B010A),
}
