/*
 * Decides whether a file on disk carries an acceptable Authenticode signature, and EnsureSigned
 * ends the process with exit code 0 when it does not. IsSigned validates the file's signatures
 * with online revocation checking. It then requires a signing certificate whose upper-cased
 * thumbprint equals an expected value, and the file's name selects which rule applies. Any
 * exception during inspection gives false.
 */
using AuthenticodeExaminer;
using System.Runtime.CompilerServices;

namespace 넌
{
    internal static class SignatureGuard
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSigned(string path)
        {
            if (!IsSigned(path))
            {
                Environment.Exit(0);
            }
        }

        internal static bool IsSigned(string path)
        {
            try
            {
                FileInspector inspector = new FileInspector(path);

                SignatureCheckResult result = inspector.Validate(RevocationChecking.Online);

                IEnumerable<AuthenticodeSignature> signatures = inspector.GetSignatures();

                string fileName = Path.GetFileName(path);

                // For this one file name, every signature must verify and only one thumbprint is
                // accepted.
                if (fileName == a.o.낿())
                {
                    if (result != SignatureCheckResult.AllSignaturesVerified)
                    {
                        return false;
                    }

                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.o.넉()))
                    {
                        return false;
                    }

                }
                else
                {
                    // Other files also pass with an untrusted root. They are accepted with a first
                    // thumbprint, or, when the name contains any of four fragments, with the
                    // thumbprint required for the special file. Any other file is rejected.
                    if (result != SignatureCheckResult.AllSignaturesVerified && result != SignatureCheckResult.UntrustedRoot)
                    {
                        return false;
                    }

                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.o.낥()))
                    {
                        if (
                            fileName.Contains(a.o.낒())
                            || fileName.Contains(a.o.낭())
                            || fileName.Contains(a.o.넌())
                            || fileName.Contains(a.o.냶())
                            )
                        {
                            if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.o.넉()))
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
