/*
 * Validates a file's Authenticode signature with offline revocation checking, compares
 * signing-certificate thumbprints against resource values, and exits the process with code 0 on
 * failure. IsSignatureValid picks its rules by file name. The one resource-named file needs a
 * fully valid result and a signature with one specific thumbprint. Other files also accept an
 * untrusted root and need a second thumbprint. Failing that, their name must contain one of four
 * resource substrings and carry the first thumbprint. Any exception yields false.
 */
using System.Linq;
using System.Runtime.CompilerServices;

namespace Integrity
{
    internal static class SignatureCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSigned(string path)
        {
            if (!IsSignatureValid(path))
            {
                System.Environment.Exit(0);
            }
        }

        internal static bool IsSignatureValid(string path)
        {
            try
            {
                var inspector = new AuthenticodeExaminer.FileInspector(path);
                var result = inspector.Validate(AuthenticodeExaminer.RevocationChecking.Offline);
                var signatures = inspector.GetSignatures();
                var fileName = System.IO.Path.GetFileName(path);
                if (fileName == Properties.Resources.낿())
                {
                    var valid = AuthenticodeExaminer.SignatureCheckResult.Valid;
                    if (result != valid) { return false; }
                    // Thumbprints are uppercased before comparing, so the resource values must be
                    // uppercase to match.
                    if (signatures.Any(
                        signature => signature.SigningCertificate.Thumbprint.ToUpper() == Properties.Resources.널())) { } else { return false; }
                }
                else
                {
                    var valid = AuthenticodeExaminer.SignatureCheckResult.Valid;
                    // UntrustedRoot is accepted here, so a chain ending at an untrusted root still
                    // passes this branch.
                    if (result != valid && result != AuthenticodeExaminer.SignatureCheckResult.UntrustedRoot)
                    {
                        return false;
                    }

                    if (signatures.Any(
                        signature => signature.SigningCertificate.Thumbprint.ToUpper() == Properties.Resources.냢()))
                    {
                    }
                    else
                    {
                        // Contains is an ordinal, case-sensitive match and tests only the file
                        // name, not the directory.
                        if (fileName.Contains(Properties.Resources.낒()) || fileName.Contains(Properties.Resources.낭())
                                                                     || fileName.Contains(Properties.Resources.넌())
                                                                     || fileName.Contains(Properties.Resources.냶()))
                        {
                            if (signatures.Any(
                                    signature => signature.SigningCertificate.Thumbprint.ToUpper() == Properties.Resources.널()))
                            {
                            }
                            else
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
            catch (System.Exception)
            {
                // Any failure, such as an unreadable file or a signature without a certificate,
                // counts as invalid.
                return false;
            }
        }
    }
}
