/*
 * Checks the Authenticode signature of the file at a given path and ends the process with exit
 * code 0 when the check fails. IsFileSignatureValid validates with offline revocation checking,
 * then applies rules chosen by file name to the result and to the signing certificate thumbprints.
 * Any exception counts as invalid.
 */
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;
using System.IO;

namespace RightAssembly
{
    internal static class FileSignatureChecker
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void CheckFile(string ap)
        {
            if(IsFileSignatureValid(ap) == false) Environment.Exit(0);
        }

        internal static bool IsFileSignatureValid(string ap)
        {
            try {
                var fileInspector = new FileInspector(ap);

                var checkResult = fileInspector.Validate(RevocationChecking.Offline);

                var signatures = fileInspector.GetSignatures();

                var filename = Path.GetFileName(ap);

                // For this one file name, the validation result must be Valid and one signature
                // must carry the first listed thumbprint; the other rules below are not applied.
                if (filename == "Kagi.Processor.dll") 
                {
                    if (checkResult != SignatureCheckResult.Valid)
                    {
                        return false;
                    }

                    if(!signatures.Any(s => s.SigningCertificate.Thumbprint.ToUpper() == "F50382D10CE1FDE69D6E095330291F2C19F42368"))
                    {
                        return false;
                    }

                    return true;
                }

                // For all other files, one specific non-Valid result code is accepted as well as
                // Valid; any other result fails.
                if (checkResult != SignatureCheckResult.Valid)
                {
                    if ((int)checkResult != -2146762487)
                    {
                        return false;
                    }
                }

                // Other files need the second listed thumbprint. Names containing any of the four
                // listed substrings may instead carry the first thumbprint, and thumbprints are
                // compared after upper-casing.
                if (!signatures.Any(s => s.SigningCertificate.Thumbprint.ToUpper() == "59E1B6B622689E6A1AF75FCEE9DB9E1DDD98FE14"))
                {
                    if (filename.Contains("ExternalCorrelation") ||
                        filename.Contains("MACDVolumeHistogramStrategy") ||
                        filename.Contains("CorrelationStrategy") ||
                        filename.Contains("VWAPIndicator"))
                    {
                        if (!signatures.Any(s => s.SigningCertificate.Thumbprint.ToUpper() == "F50382D10CE1FDE69D6E095330291F2C19F42368"))
                        {
                            return false;
                        }
                    }
                    else
                    {
                        return false;
                    }
                }

                return true;

            } catch (Exception) {
                 return false;
            }
        }
    }
}
