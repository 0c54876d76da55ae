/*
 * Checks a file's Authenticode signature with AuthenticodeExaminer and ends the process with exit
 * code 0 if the check fails. One exact file name needs a Valid result and a signature whose
 * thumbprint equals one constant; any other name also accepts UntrustedRoot and needs a second
 * thumbprint, or the first one when the name contains a listed substring.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;

namespace Licensing;

internal static class FileSignatureChecker
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void Check(string fileLocation)
    {
        if (!IsSignatureValid(fileLocation))
        {
            Environment.Exit(0);
        }
    }

    internal static bool IsSignatureValid(string fileLocation)
    {
        try
        {
            FileInspector inspector = new FileInspector(fileLocation);

            SignatureCheckResult signatureCheck = inspector.Validate(RevocationChecking.Offline);
            IEnumerable<AuthenticodeSignature> signatures = inspector.GetSignatures();

            var currentName = Path.GetFileName(fileLocation);

            var comparisonFileName = "<TRUSTED_FILE_NAME>";
            if (string.Equals(currentName, comparisonFileName))
            {
                if (signatureCheck != SignatureCheckResult.Valid)
                {
                    return false;
                }
                // The certificate thumbprint is upper-cased before an ordinal comparison, so
                // lowercase hex from the certificate still matches.
                if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == "<PLATFORM_CERTIFICATE_THUMBPRINT>"))
                {
                    return false;
                }
                return true;
            }
            else
            {
                // An UntrustedRoot result passes here, so a chain ending in an unrecognized root
                // gets through if a thumbprint rule below holds.
                if ((signatureCheck != SignatureCheckResult.Valid) && (signatureCheck != SignatureCheckResult.UntrustedRoot))
                {
                    return false;
                }

                if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == "<VENDOR_CERTIFICATE_THUMBPRINT>"))
                {
                    // These Contains calls are case-sensitive; for example, a file named
                    // HistoryProcessor.dll lacks "historyprocessor" and falls to the else branch,
                    // returning false.
                    if (
                        currentName.Contains("<FILE_NAME_PART_1>") ||
                        currentName.Contains("<FILE_NAME_PART_2>") ||
                        currentName.Contains("historyprocessor") ||
                        currentName.Contains("strategy")
                        )
                    {
                        if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == "<PLATFORM_CERTIFICATE_THUMBPRINT>"))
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
            // Any failure while opening or inspecting the file, such as a missing path, counts as
            // an invalid signature.
            return false;
        }
    }
}
