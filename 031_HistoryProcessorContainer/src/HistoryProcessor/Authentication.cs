/*
 * Validates a file's Authenticode signature and, based on its file name, requires a specific
 * certificate thumbprint among its signers; Authenticate ends the process with exit code 0 when
 * the check fails. Revocation is checked offline only. The file matching the main-assembly
 * constant must have a fully valid signature from the PUBLIC_CERTIFICATE_2_THUMBPRINT certificate.
 * Every other file may also have an untrusted root. It must carry the
 * PUBLIC_CERTIFICATE_THUMBPRINT certificate, or else the second certificate when its name contains
 * one of four listed parts.
 */
using AuthenticodeExaminer;
using HistoryProcessorChecks.Configs;
using System.Runtime.CompilerServices;
using System;
using System.IO;
using System.Linq;

#nullable enable

namespace HistoryProcessorChecks
{
    internal static class Authentication
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Authenticate(string path)
        {
            if (AuthorizationSignatureCheck(path) == false)
                Environment.Exit(0);
        }

        internal static bool AuthorizationSignatureCheck(string path)
        {
            try
            {
                FileInspector inspector = new FileInspector(path);
                SignatureCheckResult result = inspector.Validate(RevocationChecking.Offline);
                var signatures = inspector.GetSignatures();
                var fileName = Path.GetFileName(path);

                // Exact name equality here, unlike the Contains checks used for the other
                // assemblies below.
                if (fileName == Secret.S01.MAIN_ASSEMBLY_NAME)
                {
                    if (result != SignatureCheckResult.Valid)
                        return false;

                    // Thumbprints are uppercased before comparing, so the constant matches only if
                    // written in uppercase.
                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == Secret.S04.PUBLIC_CERTIFICATE_2_THUMBPRINT))
                        return false;

                } else
                {
                    if (result != SignatureCheckResult.Valid && result != SignatureCheckResult.UntrustedRoot)
                        return false;

                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == Secret.S05.PUBLIC_CERTIFICATE_THUMBPRINT))
                    {
                        // Substring match: any file name that contains one of these parts may use
                        // the fallback certificate; all other names fail outright.
                        if (fileName.Contains(Secret.S01.MIDDLE_ASSEMBLY_NAME01) ||
                            fileName.Contains(Secret.S01.MIDDLE_ASSEMBLY_NAME02) ||
                            fileName.Contains(Secret.S01.MIDDLE_ASSEMBLY_NAME03) ||
                            fileName.Contains(Secret.S01.MIDDLE_ASSEMBLY_NAME04))
                        {
                            if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == Secret.S04.PUBLIC_CERTIFICATE_2_THUMBPRINT))
                                return false;
                        } else
                            return false;
                    }
                }

                return true;
            } catch (Exception)
            {
                return false;
            }
        }
    }
}
