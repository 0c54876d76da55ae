/*
 * Checks Authenticode signatures on a file with the AuthenticodeExaminer library and ends the
 * process when the check fails. Validation uses offline revocation checking, then the file name
 * picks the rule. One particular name needs a fully valid result and one certificate thumbprint.
 * Every other file may also pass with one extra result code and must carry a second thumbprint, or
 * the first one if its name contains any of four fragments. Any exception during inspection counts
 * as unsigned.
 */
using AuthenticodeExaminer;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.IO;
using 냎;

namespace GateIOVendor.Utils;

internal static class SignatureValidator
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void EnsureSigned(string path)
    {
        // Exits with code 0, so the process ends without reporting an error when the file fails
        // the check.
        if (!IsSigned(path))
            Environment.Exit(0);
    }

    internal static bool IsSigned(string path)
    {
        try
        {
            FileInspector inspector = new FileInspector(path);
            SignatureCheckResult result = inspector.Validate(RevocationChecking.Offline);
            IEnumerable<AuthenticodeSignature> signatures = inspector.GetSignatures();
            string fileName = Path.GetFileName(path);

            if (fileName == a.ac.낿())
            {
                if (result != SignatureCheckResult.Valid) return false;
                // Thumbprints are uppercased before comparison, so the letter case of the
                // certificate's hex string does not matter.
                if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ac.낒냳())) return false;
            }

            else
            {
                if (result != SignatureCheckResult.Valid && (int)result != -2146762487) return false;

                if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ac.낒넋()))
                {
                    if (fileName.Contains(a.ac.낒()) || fileName.Contains(a.ac.낭()) || fileName.Contains(a.ac.넌()) || fileName.Contains(a.ac.냶()))
                    {
                        if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.ac.낒냳())) return false;
                    }
                    else
                        return false;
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
