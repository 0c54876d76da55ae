/*
 * Checks Authenticode signatures of assembly files with AuthenticodeExaminer and ends the process
 * with exit code 0 when a check fails. IsValid validates with offline revocation checking, then
 * applies rules by file name. One particular file name needs a fully valid signature from one
 * fixed certificate thumbprint. Other files also accept an untrusted root and need a second fixed
 * thumbprint, or the first one when the name contains one of several fixed fragments.
 */
namespace PowerTradesProcessing
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using AuthenticodeExaminer;

    internal static class SignatureChecker
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Verify(string path)
        {
            if (SignatureChecker.IsValid(path) == false)
            {
                Environment.Exit(0);
            }
        }

        internal static bool IsValid(string path)
        {
            try
            {
                var workFileInspector = new FileInspector(path);
                var executableStatus = workFileInspector.Validate(RevocationChecking.Offline);
                var signatures = workFileInspector.GetSignatures();
                // Only the file name matters here; the directory plays no part in choosing the
                // rule.
                var fileName = Path.GetFileName(path);
                if (fileName == a.ah.낿())
                {
                    if (executableStatus != SignatureCheckResult.Valid) { return false; }
                    // Thumbprints are upper-cased before comparison, so casing in the certificate
                    // does not matter.
                    if (!signatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == "E7F56CE68DE53AD7FF7F0E88E287E7FC188A9AA6")) { return false; }
                }
                else
                {
                    if (executableStatus != SignatureCheckResult.Valid && executableStatus != SignatureCheckResult.UntrustedRoot) { return false; }
                    if (!signatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == "29E8CF08EEC4A8F6144CFD4AF418A0D437FC22F1"))
                    {
                        if (fileName.Contains(a.ah.낒()) || fileName.Contains(a.ah.낭()) || fileName.Contains(a.ah.넌()) || fileName.Contains(a.ah.냶()))
                        {
                            if (!signatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == "E7F56CE68DE53AD7FF7F0E88E287E7FC188A9AA6"))
                            {
                                return false;
                            }
                        }
                        else { return false; }
                    }
                }

                return true;
            }
            catch (Exception)
            {
                // Any failure while reading or validating the file counts as an invalid signature.
                return false;
            }
        }
    }
}
