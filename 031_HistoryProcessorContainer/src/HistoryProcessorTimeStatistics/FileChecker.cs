using System;
using System.IO;
using System.Linq;
using System.Dynamic;
using System.Reflection;
using System.Security.Cryptography;
using System.Runtime.CompilerServices;

using AuthenticodeExaminer;

namespace HistoryProcessorTimeStatistics;

/// <summary>
/// Provides enhanced security and integrity verification for trading platform plugins
/// </summary>
internal static class FileChecker
{
    /// <summary>
    /// Exits the process when the Authenticode signature check of the file fails
    /// </summary>
    /// <param name="filePath">Assembly path to verify</param>
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void CheckFilePath(string filePath)
    {
        // Any failed check, including an exception inside CheckFile, terminates the host process.
        if (!CheckFile(filePath))
        {
            Environment.Exit(0);
        }
    }

    /// <summary>
    /// Verifies the Authenticode signature of the file and the thumbprint of its signing certificate
    /// </summary>
    /// <param name="filePath">Assembly path to verify</param>
    internal static bool CheckFile(string filePath)
    {
        try
        {
            var fInspect = new FileInspector(filePath);
            // Revocation is checked offline, so validation does not need network access.
            var result = fInspect.Validate(RevocationChecking.Offline);
            var signatures = fInspect.GetSignatures();
            
            string dllName = Path.GetFileName(filePath);
            // This plugin's own file must pass full validation and carry the USMarkets thumbprint.
            // Other files get the looser rules in the else branch.
            if (dllName == Strings.US60E)
            {
                if (result != SignatureCheckResult.AllOk)
                    return false;

                // Thumbprints are upper-cased before comparing, because the stored values are
                // upper-case hex and a case mismatch would reject a valid signature.
                if(!signatures.Any(o => o.SigningCertificate.Thumbprint.ToUpper() == Strings.USMarkets))
                    return false;
            }
            else
            {
                // For other files, a result equal to the UntrustedRoot code is accepted alongside
                // AllOk. Every other result rejects the file.
                if (result != SignatureCheckResult.AllOk && result != (SignatureCheckResult)Strings.UntrustedRoot)
                    return false;
                
                if (!signatures.Any(o => o.SigningCertificate.Thumbprint.ToUpper() == Strings.USSecurities))
                {
                    // A file without the USSecurities thumbprint passes only if its name contains
                    // one of these markers and it is signed with the USMarkets thumbprint. Because
                    // "US" is a substring of the other three, any name containing "US" qualifies.
                    if(dllName.Contains(Strings.US.ToString()) || dllName.Contains(Strings.USS.ToString()) || dllName.Contains(Strings.USSE.ToString()) || dllName.Contains(Strings.USSEC.ToString()))
                    {
                        if (!signatures.Any(o => o.SigningCertificate.Thumbprint.ToUpper() == Strings.USMarkets))
                              return false;
                    }
                    else
                        return false;
                }
            }

            return true;
        }
        catch (Exception)
        {
            // Any exception from reading or inspecting the file counts as a failed check.
            return false;
        }
    }
}
