/*
 * Checks a file's Authenticode signature, with online revocation checking, against expected signer
 * thumbprints, and EnsureSigned ends the process with exit code 0 when the check fails.
 */
namespace Infrastructure
{
    using AuthenticodeExaminer;
    using Resources;
    using System;
    using System.IO;
    using System.Linq;
    using System.Runtime.CompilerServices;

    internal static class LibrarySignatureChecker
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSigned(string filePath)
        {
            if (!LibrarySignatureChecker.IsSigned(filePath))
                Environment.Exit(0);
        }

        internal static bool IsSigned(string filePath)
        {
            try
            {
                FileInspector inspector = new FileInspector(filePath);
                SignatureCheckResult result = inspector.Validate(RevocationChecking.Online);
                var signatures = inspector.GetSignatures();
                var fileName = Path.GetFileName(filePath);
                // The library file itself needs a fully valid status and a signature whose
                // certificate has the primary thumbprint.
                if (fileName == StringTable.LibraryFileName())
                {
                    // Thumbprints are upper-cased before comparison, so the expected values only
                    // match if they are upper case.
                    if (result != SignatureCheckResult.Valid || !signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == StringTable.PrimaryThumbprint()))
                        return false;
                }
                else if (result != SignatureCheckResult.Valid && result != SignatureCheckResult.UntrustedRoot || !signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == StringTable.SecondaryThumbprint()) && (!fileName.Contains(StringTable.AlternateSignerFileName1()) && !fileName.Contains(StringTable.AlternateSignerFileName2()) && !fileName.Contains(StringTable.AlternateSignerFileName3()) && !fileName.Contains(StringTable.AlternateSignerFileName4()) || !signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == StringTable.PrimaryThumbprint())))
                    return false;
                // Any other file passes only if its status is Valid or UntrustedRoot and it
                // carries either the secondary thumbprint, or the primary thumbprint together with
                // a name containing one of the four alternate signer names.
                return true;
            }
            catch (Exception)
            {
                // Any exception while reading or validating the file counts as unsigned.
                return false;
            }
        }
    }
}
