/*
 * Validates a file's Authenticode signature with offline revocation checking, and ends the process
 * with exit code 0 when the check fails. The file name picks the rule. The file named
 * a.vendorFiles.name needs a fully valid signature from a certificate matching
 * a.vendorFiles.primThumb. Any other file may also have an untrusted root, and passes if it is
 * signed by a.vendorFiles.secThumb, or by primThumb when its name contains one of four
 * a.appsExeFiles values.
 */
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;

namespace TDAmeritradeVendor;

/// <summary>
/// Helper class for <strong>Digital Sign Verification</strong>
/// </summary>
internal static class DigitalSignUtils
{
    /// <summary>
    /// Check the <b>Digital Sign</b> with API from <em>wintrust.dll</em>, exits the process when it is not valid
    /// </summary>
    /// <param name="filePath">Path for file where the digital sign will be validated</param>
    [MethodImpl(methodImplOptions: MethodImplOptions.AggressiveInlining)]
    internal static void CheckDigitalSignCompliance(string filePath)
    {
        if (IsDigitalSignValid(filePath: filePath) is false)
        {
            Environment.Exit(exitCode: 0);
        }
    }

    /// <summary>
    /// Any exception thrown while inspecting the file yields false rather than propagating.
    /// </summary>
    internal static bool IsDigitalSignValid(string filePath)
    {
        try
        {
            FileInspector fileInspector = new(filePath);
            SignatureCheckResult signatureResult =
                fileInspector.Validate(RevocationChecking.Offline);
            IEnumerable<AuthenticodeSignature> signs = fileInspector.GetSignatures();

            string fileName = Path.GetFileName(path: filePath);

            if (fileName == a.vendorFiles.name)
            {
                if (signatureResult != SignatureCheckResult.Valid)
                {
                    return false;
                }

                // Thumbprints are upper-cased before comparison, so the stored values must be
                // upper case to match.
                if (!signs.Any(predicate: sig => sig.SigningCertificate.Thumbprint.ToUpper() == a.vendorFiles.primThumb))
                {
                    return false;
                }
            }

            else
            {
                // UntrustedRoot is accepted here, so a chain ending at an unknown root still
                // passes when a thumbprint check below matches.
                if (signatureResult != SignatureCheckResult.Valid &&
                    signatureResult != SignatureCheckResult.UntrustedRoot)
                {
                    return false;
                }

                if (signs.Any(predicate: sig => sig.SigningCertificate.Thumbprint.ToUpper() == a.vendorFiles.secThumb))
                {
                    return true;
                }

                if (fileName.Contains(value: a.appsExeFiles.bidApp) ||
                    fileName.Contains(value: a.appsExeFiles.askApp) ||
                    fileName.Contains(value: a.appsExeFiles.barTrades) ||
                    fileName.Contains(value: a.appsExeFiles.floats))
                {
                    if (signs.Any(predicate: sig =>
                            sig.SigningCertificate.Thumbprint.ToUpper() == a.vendorFiles.primThumb))
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        catch (Exception)
        {
            return false;
        }

        // Reached only by the a.vendorFiles.name branch once both of its checks pass, because the
        // else branch always returns.
        return true;
    }
}
