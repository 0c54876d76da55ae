/*
 * Checks a file's Authenticode signatures and ends the process with exit code 0 when the check
 * fails. IsTrusted validates the file with offline revocation checking, reads its signatures and
 * then branches on the file name. The name from ProtectedStrings.MainFileName needs a zero
 * validation result plus a signature with the publisher thumbprint. Other files may also pass with
 * the untrusted-root result, and need either a platform-thumbprint signature or, if the name
 * contains one of four name parts, a publisher-thumbprint signature. Any exception yields false.
 */
using System;
using System.Runtime.CompilerServices;
using System.IO;
using System.Linq;
using HistoryProcessorContainer.Text;

namespace HistoryProcessorContainer.Core
{
    internal static class SignatureIntegrityCheck
    {
        /// <summary>
        /// Compared against the integer-cast validation result; only non-main files accept this
        /// result besides zero.
        /// </summary>
        private const int UntrustedRootResult = -2146762487;

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Verify(string path)
        {
            if (!IsTrusted(path))
            {
                Environment.Exit(0);
            }
        }

        internal static bool IsTrusted(string path)
        {
            try
            {
                var fileInspector = new AuthenticodeExaminer.FileInspector(path);
                AuthenticodeExaminer.SignatureCheckResult signatureCheckResult = fileInspector.Validate(AuthenticodeExaminer.RevocationChecking.Offline);
                var signatures = fileInspector.GetSignatures();
                string text = Path.GetFileName(path);
                if (text == ProtectedStrings.MainFileName()) {
                    if (signatureCheckResult != 0) {
                        return false;
                    }
                    // Thumbprints are upper-cased before comparing, so the stored thumbprint
                    // strings must be upper case to ever match.
                    if (!signatures.Any((AuthenticodeExaminer.AuthenticodeSignature x) => x.SigningCertificate.Thumbprint.ToUpper() == ProtectedStrings.PublisherThumbprint())) {
                        return false;
                    }
                }
                else if (signatureCheckResult != 0 && ((int)signatureCheckResult != UntrustedRootResult)) {
                    return false;
                }
                else if (!signatures.Any((AuthenticodeExaminer.AuthenticodeSignature x) => x.SigningCertificate.Thumbprint.ToUpper() == ProtectedStrings.PlatformThumbprint())) {
                    // Without a platform signature, a name containing any of the four parts can
                    // still pass with a publisher signature; every other name fails here.
                    if (text.Contains(ProtectedStrings.TrustedNamePart1()) || text.Contains(ProtectedStrings.TrustedNamePart2()) || text.Contains(ProtectedStrings.TrustedNamePart3()) || text.Contains(ProtectedStrings.TrustedNamePart4())) {
                        if (!signatures.Any((AuthenticodeExaminer.AuthenticodeSignature x) => x.SigningCertificate.Thumbprint.ToUpper() == ProtectedStrings.PublisherThumbprint())) {
                            return false;
                        }
                    }
                    else {
                        return false;
                    }
                }
                return true;
            }
            catch (Exception) {
                // Any failure, such as an unreadable file or a null signing certificate inside the
                // lambdas, counts as a failed check.
                return false;
            }
        }
    }
}
