/*
 * Checks the Authenticode signature of an assembly file and ends the process with exit code 0 when
 * the check fails. IsSigned validates with offline revocation checking, then compares signing
 * certificate thumbprints, in upper case, against strings from a.ah. The rules depend on the file
 * name.
 */
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;

namespace Verification
{
    internal static class ProcessorSignatureGuard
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

                // One specific file name needs a fully valid signature and a certificate with the
                // a.ah.넃() thumbprint.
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
                    // Other files may also be NotTrusted, but they must carry the a.ah.냔()
                    // thumbprint. Failing that, a name containing any of four given substrings may
                    // carry the a.ah.넃() thumbprint instead.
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
