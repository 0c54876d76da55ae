/*
 * Checks the Authenticode signature of a file at a given path and ends the process with exit code
 * 0 when the check fails. IsTrusted validates the signature, then picks a rule by file name. The
 * name from a.ah.낿() needs a fully valid result and a certificate with the thumbprint from
 * a.ah.넃(). Other files may also pass with an untrusted root. They need the thumbprint from
 * a.ah.냔(), or the a.ah.넃() one when the name contains one of four fragments.
 */
#nullable enable
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;

namespace HistoryProcessorContainer.Integrity;

internal static class SignatureVerifier
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void Verify(string ext)
    {
        if (!IsTrusted(ext))
        {
            Environment.Exit(0);
        }
    }

    internal static bool IsTrusted(string ext)
    {
        try
        {
            string externalDllPath = ext;
            FileInspector inspector = new(externalDllPath);
            SignatureCheckResult result = inspector.Validate(RevocationChecking.Offline);
            var signatures = inspector.GetSignatures();
            string fileName = Path.GetFileName(externalDllPath);
            if (fileName == a.ah.낿())
            {
                if (result != SignatureCheckResult.Valid)
                {
                    return false;
                }

                // Thumbprints are upper-cased before comparison, so the expected value must be
                // upper case to match.
                bool hasValidSignature = signatures.Any(s => s.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃());
                if (!hasValidSignature)
                {
                    return false;
                }
            }
            else
            {
                if (result != SignatureCheckResult.Valid && result != SignatureCheckResult.UntrustedRoot)
                {
                    return false;
                }

                bool hasValidSignature = signatures.Any(s => s.SigningCertificate.Thumbprint.ToUpper() == a.ah.냔());
                if (!hasValidSignature)
                {
                    // A file without the a.ah.냔() thumbprint fails here unless its name contains
                    // one of these fragments.
                    if (fileName.Contains(a.ah.낒()) ||
                        fileName.Contains(a.ah.낭()) ||
                        fileName.Contains(a.ah.넌()) ||
                        fileName.Contains(a.ah.냶()))
                    {
                        bool hasCompanyValidSignature = signatures.Any(s => s.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃());
                        if (!hasCompanyValidSignature)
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
