/*
 * Checks a file's Authenticode signature with online revocation checking, and ends the process
 * with exit code 0 when the check fails. Starter.exe must validate fully and have a signer with
 * one fixed thumbprint. Any other file may also pass with an invalid chain, but needs a signer
 * with a second fixed thumbprint, or with the first one if its name matches one of a few listed
 * patterns. An exception thrown anywhere during inspection counts as a failed check.
 */
using AuthenticodeExaminer;
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;

namespace SertificateValidatorShared;

#warning Внимание! Любое внесение изменений в этот код повлечет поломку SertificateValidator! Перед внесением любых изменений необходимо обратиться к разработчику SertificateValidator. Поломанный SertificateValidator будет отвечать за простой пользователей и ваш простой в том числе!
internal static class SertificateValidator
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void CheckAssemblyCertificate(string assemblyPath)
    {
        //Сверка сертификатов сборок
        if (!IsAssemblyHasCorrectCertificate(assemblyPath))
            Environment.Exit(0);
    }

    /// <summary>
    /// Never throws: every rejection path returns false, and so does any exception from
    /// FileInspector or from reading the signatures.
    /// </summary>
    internal static bool IsAssemblyHasCorrectCertificate(string assemblyPath)
    {
        try
        {
            var fileInformator = new FileInspector(assemblyPath);

            var validateResult = fileInformator.Validate(RevocationChecking.Online);

            var authenticodeSignatures = fileInformator.GetSignatures();

            var fileName = Path.GetFileName(assemblyPath);

            // The comparison is exact and case-sensitive on the bare file name. A differently
            // cased Starter.exe therefore goes through the general branch below.
            if (fileName == "Starter.exe")
            {
                if (validateResult != SignatureCheckResult.Success)
                    return false;

                // Thumbprints are upper-cased before the ordinal comparison, so the fixed value
                // must be written in upper case to match.
                if (!authenticodeSignatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == "531533B7997A8A1DA75D6498598F2AEC69D06BB5"))
                    return false;
            }
            else if
            (
                validateResult != SignatureCheckResult.Success 
                && validateResult != SignatureCheckResult.InvalidChain
                )
                return false;
            else if (!authenticodeSignatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == "50044B501A781ACEA2A5304AF70F837260B775A8"))
            {
                // Reached only when no signer has the second thumbprint. Names containing one of
                // these case-sensitive substrings, for example TradingPlatform.Core.dll, are
                // accepted with the first thumbprint instead, and any other name fails.
                if (fileName.Contains("Container") || fileName.Contains("TradingPlatform.") || fileName.Contains("Starter.dll") || fileName.Contains("SerilogLogger.dll"))
                {
                    if (!authenticodeSignatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == "531533B7997A8A1DA75D6498598F2AEC69D06BB5"))
                        return false;
                }
                else
                    return false;
            }

            return true;
        }
        catch (Exception)
        {
            return false;
        }
    }
}
