/*
 * Checks a file's Authenticode signature with AuthenticodeExaminer, and Validate ends the process
 * with exit code 0 when the check fails. IsValid picks its rules by file name: one name must be
 * fully valid and carry a set thumbprint. Other files may also pass with an untrusted root, but
 * must carry a second thumbprint, or the first if their name contains one of four fragments. Any
 * exception counts as invalid.
 */
using a;
using AuthenticodeExaminer;
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;

namespace 냭
{
    internal static partial class SignatureValidator
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Validate(string path)
        {
            if (!IsValid(path)) Environment.Exit(0);
        }

        internal static bool IsValid(string path)
        {
            try
            {
                var inspector = new FileInspector(path);
                // Offline revocation checking means no network lookup is made during validation.
                var checkResult = inspector.Validate(RevocationChecking.Offline);
                var signatures = inspector.GetSignatures();

                // Only the file name is compared, not its directory.
                string fileName = Path.GetFileName(path);

                if (fileName == ah.낿())
                {
                    if (checkResult != SignatureCheckResult.Valid) return false;
                    // Thumbprints are compared after upper-casing, so the case they come in does
                    // not matter.
                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == ah.넃())) return false;
                }
                else
                {
                    // UntrustedRoot is accepted only on this branch.
                    if (checkResult != SignatureCheckResult.Valid && checkResult != SignatureCheckResult.UntrustedRoot) return false;
                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == ah.냔()))
                    {
                        if (fileName.Contains(ah.낒()) || fileName.Contains(ah.낭()) || fileName.Contains(ah.넌()) || fileName.Contains(ah.냶()))
                        {
                            if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == ah.넃())) return false;
                        }
                        else return false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                // Any exception from reading or inspecting the file counts as a failed check, so
                // Validate then ends the process.
                return false;
            }
        }

    }
}
