/*
 * Checks the Authenticode signature of a file on disk with AuthenticodeExaminer, using offline
 * revocation checking. EnsureValid exits the process with code 0 when the check fails. The file
 * whose name equals a.ah.낿() must be fully valid and signed with thumbprint a.ah.넃(). Other files
 * may also have an untrusted root and must carry thumbprint a.ah.냔(). If a name contains any of
 * four listed substrings, a.ah.넃() is accepted instead.
 */
namespace Common
{
    #region Using Directives

    using System;
    using System.IO;
    using System.Linq;
    using System.Runtime.CompilerServices;
    using AuthenticodeExaminer;
    using TradingPlatform.BusinessLayer.Utils;

    #endregion

    internal static class SignatureVerifier
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureValid(string path)
        {
            if (!IsValid(path))
            {
                Environment.Exit(0);
            }
        }

        internal static bool IsValid(string path)
        {
            try
            {
                var file = new FileInspector(path);

                var result = file.Validate(RevocationChecking.Offline);
                var signatures = file.GetSignatures();

                var filename = Path.GetFileName(path);

                if (filename == a.ah.낿())
                {
                    if (result != SignatureCheckResult.Valid)
                        return false;

                    // Thumbprints are upper-cased before the ordinal comparison, so the expected
                    // values are matched in upper case.
                    if (!signatures.Any(p => p.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
                        return false;
                }
                else
                {
                    if (result != SignatureCheckResult.Valid && result != SignatureCheckResult.UntrustedRoot)
                        return false;

                    if (!signatures.Any(p => p.SigningCertificate.Thumbprint.ToUpper() == a.ah.냔()))
                    {
                        if (filename.Contains(a.ah.낒()) || filename.Contains(a.ah.낭()) || filename.Contains(a.ah.넌()) || filename.Contains(a.ah.냶()))
                        {
                            if (!signatures.Any(p => p.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
                            {
                                return false;
                            }
                        }
                        else
                        {
                            return false;
                        }
                    }
                }

                return true;
            }
            catch (Exception)
            {
                // Any exception during inspection or validation yields false instead of
                // propagating.
                return false;
            }
        }
    }

}
