/*
 * Checks the Authenticode signatures of a file and ends the process when they do not pass. IsValid
 * validates the file with offline revocation checking and then applies rules that depend on the
 * file name. Files with one particular name need a fully valid result and one specific certificate
 * thumbprint. Other files also accept one extra result code and need a second thumbprint, or the
 * first one when the name contains one of four substrings.
 */
using System.IO;
using System.Runtime.CompilerServices;

using AuthenticodeExaminer;

// Implements verification of the executing assemblies.
namespace 낒 {
    /// <summary>
    /// Implements verification of the executing assemblies.
    /// </summary>
    internal static class SignatureVerifier
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Verify(string path) {
            // A failed check calls Environment.Exit with code 0, so the process stops without an
            // exception reaching any caller.
            if (!IsValid(path)) {
                Environment.Exit(0);
            }
        }

        internal static bool IsValid(string path) {
            try {
                FileInspector inspector = new FileInspector(path);

                // Offline revocation checking does not fetch revocation lists over the network
                // while validating.
                SignatureCheckResult result = inspector.Validate(RevocationChecking.Offline);

                IEnumerable<AuthenticodeSignature> signatures = inspector.GetSignatures();

                // Verify digital signatures of the main app and of any of the other files.

                string fileName = Path.GetFileName(path);

                // Only this one file name goes down the strict path, which needs a Valid result
                // and a signature from one specific thumbprint.
                if (fileName == a.v.낿()) {
                    if (result != SignatureCheckResult.Valid) {
                        return false;
                    }

                    // Thumbprints are upper-cased before the comparison, so the stored value must
                    // be in upper case.
                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.v.냑())) {
                        return false;
                    }
                }
                else {
                    // Besides Valid, one numeric result code is also accepted for files other than
                    // the one named above.
                    if (result != SignatureCheckResult.Valid && (int)result != (int)-2146762487) {
                        return false;
                    }

                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.v.나())) {
                        // Without the primary thumbprint, a file passes only if its name contains
                        // one of these four substrings and it carries the other thumbprint.
                        if (fileName.Contains(a.v.낒()) || fileName.Contains(a.v.낭()) || fileName.Contains(a.v.넌()) || fileName.Contains(a.v.냶())) {
                            if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.v.냑())) {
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
            catch(Exception) {
                // Any exception from opening or inspecting the file counts as a failed check
                // instead of reaching the caller.
                return false;
            }
        }
    }
}
