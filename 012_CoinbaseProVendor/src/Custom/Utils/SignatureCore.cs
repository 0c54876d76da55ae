/*
 * Checks a file's Authenticode signature with AuthenticodeExaminer, using offline revocation
 * checking, and ends the process with exit code 0 when the check fails. A file passes only if the
 * result code is accepted and a signing certificate thumbprint matches a fixed value. A second
 * thumbprint is allowed only for certain file names, and any exception counts as a failure.
 */
using System;
using System.IO;
using System.Linq;
using AuthenticodeExaminer;
using System.Runtime.CompilerServices;

namespace Custom.Utils
{
    internal static class SignatureCore
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void CheckLocalization(string locationFile)
        {
            if (!IsCorrectSignature(locationFile))
                Environment.Exit(0);
        }

        internal static bool IsCorrectSignature(string locationFile)
        {
            try
            {
                var inspector = new FileInspector(locationFile);
                var result = inspector.Validate(RevocationChecking.Offline);
                var signatures = inspector.GetSignatures();
                var fileName = Path.GetFileName(locationFile);

                if (fileName == "..")
                {
                    if (result != SignatureCheckResult.Success)
                        return false;

                    if (!signatures.Any(k => k.SigningCertificate.Thumbprint.ToUpper() == "81A204BC931E59816560DB0CE8C2C723D7059629"))
                        return false;
                }
                else
                {
                    // Outside that branch, one further result code is accepted alongside Success.
                    if (result != SignatureCheckResult.Success && (int)result != -2146762487)
                        return false;

                    if (!signatures.Any(k => k.SigningCertificate.Thumbprint.ToUpper() == "F252E794FE438E35ACE6E53762C0E49C0ECFB162"))
                    {
                        // Without the first thumbprint, a file passes only when its name contains
                        // one of these substrings and it carries the other thumbprint.
                        if (fileName.Contains("Coinbase.Pro") || fileName.Contains("Custom") || fileName.Contains("Galverex") || fileName.Contains("Vendor"))
                        {
                            if (!signatures.Any(k => k.SigningCertificate.Thumbprint.ToUpper() == "81A204BC931E59816560DB0CE8C2C723D7059629"))
                                return false;
                        }
                        else
                            return false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }
    }
}
