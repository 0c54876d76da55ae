/*
 * Validates the Authenticode signature of a file and ends the process when the check fails. The
 * platform file, matched by exact name, needs a Valid result and a signer thumbprint equal to the
 * platform one. Any other file needs a Valid result or one specific tolerated result code. It must
 * also be signed with the vendor thumbprint, or, when its name contains one of the platform
 * markers, with the platform thumbprint.
 */
using System.Linq;
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;
using System.IO;
using System;

namespace QuaroTro.Shared
{
    internal static class FileSignatureCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSigned(string path) {
            if (!IsSigned(path)) {
                Environment.Exit(0);
            }
        }

        internal static bool IsSigned(string path) {

            try {
                var inspector = new FileInspector(path);
                var result = inspector.Validate(RevocationChecking.Offline);
                var signatures = inspector.GetSignatures();
                var fileName = Path.GetFileName(path);

                if (fileName == SignatureConstants.PlatformFileName) {
                    if (result != SignatureCheckResult.Valid) {
                        return false;
                    }

                    // Thumbprints are upper-cased before comparison, so the constants they are
                    // compared with must be stored in upper case to match.
                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == SignatureConstants.PlatformThumbprint)) {
                        return false;
                    }
                }
                else {

                    if (result != SignatureCheckResult.Valid) {
                        // Any non-Valid result other than this one code rejects the file.
                        if ((int)result != -2146762487) {
                            return false;
                        }
                    }

                    if (
                        !signatures.Any(
                            signature => signature.SigningCertificate.Thumbprint.ToUpper() == SignatureConstants.VendorThumbprint) 
                        )
                    {
                        if (
                            fileName.Contains(SignatureConstants.PlatformFileMarker1) ||
                            fileName.Contains(SignatureConstants.PlatformFileMarker2) ||
                            fileName.Contains(SignatureConstants.PlatformFileMarker3) ||
                            fileName.Contains(SignatureConstants.PlatformFileMarker4))
                        {
                            if (
                                !signatures.Any(
                                    signature => signature.SigningCertificate.Thumbprint.ToUpper() == SignatureConstants.PlatformThumbprint)) {
                                return false;
                            }
                        }
                        else {
                            return false;
                        }
                    }
                }
                
                return true;
            }
            catch (Exception) {
                // Any exception during inspection yields false, which EnsureSigned turns into a
                // process exit.
                return false;
            }
        }
    }
}
