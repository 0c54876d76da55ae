/*
 * Verifies an assembly file's Authenticode signature and exits the process with code 0 if
 * verification fails. Validation uses offline revocation checking, and the upper-cased certificate
 * thumbprints must match strings from a.ah. Which thumbprint is required depends on the file name.
 */
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;

namespace Verification
{
    internal static class SignatureGuard
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSigned(string assemblyPath)
        {
            if (!IsSigned(assemblyPath))
            {
                Environment.Exit(0);
            }
        }
        internal static bool IsSigned(string assemblyPath)
        {
            try
            {
                FileInspector fileInspector = new(assemblyPath);
                SignatureCheckResult result = fileInspector.Validate(RevocationChecking.Offline);
                IEnumerable<AuthenticodeSignature> signatures = fileInspector.GetSignatures();
                string assemblyName = Path.GetFileName(assemblyPath);

                // For this one file name, only a fully Valid result with the a.ah.넃() thumbprint
                // passes.
                if (assemblyName == a.ah.낿())
                {
                    if (result != SignatureCheckResult.Valid
                        || !signatures.Any(sign => sign.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
                    {
                        return false;
                    }
                }
                else
                {
                    // All other files accept Valid or NotTrusted. They then need the a.ah.냔()
                    // thumbprint, or, if the name contains one of four given substrings, the
                    // a.ah.넃() thumbprint.
                    if (result != SignatureCheckResult.Valid && result != SignatureCheckResult.NotTrusted)
                    {
                        return false;
                    }

                    if (!signatures.Any(sign => sign.SigningCertificate.Thumbprint.ToUpper() == a.ah.냔()))
                    {
                        if (assemblyName.Contains(a.ah.낒()) || assemblyName.Contains(a.ah.낭()) || assemblyName.Contains(a.ah.넌()) || assemblyName.Contains(a.ah.냶()))
                        {
                            if (!signatures.Any(sign => sign.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()))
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
                return false;
            }
        }
    }
}
