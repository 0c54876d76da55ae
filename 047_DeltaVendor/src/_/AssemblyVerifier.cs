/*
 * Checks an assembly file's Authenticode signature with the AuthenticodeExaminer library and ends
 * the process with exit code 0 when the check fails. IsTrusted validates with offline revocation
 * checking, then requires a signing certificate whose upper-cased thumbprint matches a stored
 * value. Which thumbprint is required, and whether an untrusted-root result is accepted, depend on
 * the file name. Any exception during inspection counts as untrusted.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;

// ReSharper disable once CheckNamespace, IdentifierTypo, InconsistentNaming
namespace 냶
{
    internal static class AssemblyVerifier
    {
        /// <summary>
        /// HRESULT CERT_E_UNTRUSTEDROOT: the chain builds but ends at a root the machine does not
        /// trust.
        /// </summary>
        private const int UntrustedRootError = unchecked((int)0x800B0109);

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Verify(string path)
        {
            if (!IsTrusted(path))
            {
                Environment.Exit(0);
            }
        }

        internal static bool IsTrusted(
            string path
        )
        {
            try
            {
                var inspector = new FileInspector(filePath: path);
                SignatureCheckResult result = inspector
                    .Validate(RevocationChecking.Offline);
                var signatures = inspector.GetSignatures();
                string fileName = Path.GetFileName(path: path);

                // One specific file name needs a fully valid signature plus the first thumbprint.
                if (fileName == a.x.낿())
                {
                    if (result != SignatureCheckResult.Valid)
                    {
                        return false;
                    }

                    if (!signatures.Any(predicate: signature =>
                            signature.SigningCertificate.Thumbprint.ToUpper() ==
                            a.x.낞()))
                    {
                        return false;
                    }
                }
                else
                {
                    // Every other file may also pass with an untrusted root, but any other failure
                    // rejects it.
                    if (result != SignatureCheckResult.Valid && (int)result !=
                        UntrustedRootError)
                    {
                        return false;
                    }

                    if (!signatures.Any(predicate: signature =>
                            signature.SigningCertificate.Thumbprint.ToUpper() ==
                            a.x.낮()))
                    {
                        // Without the second thumbprint, a file still passes only if its name
                        // contains one of four fragments and it carries the first thumbprint.
                        if (fileName.Contains(value: a.x.낒()) ||
                            fileName.Contains(value: a.x.낭()) ||
                            fileName.Contains(value: a.x.넌()) ||
                            fileName.Contains(value: a.x.냶()))
                        {
                            if (!signatures.Any(
                                    predicate: signature =>
                                        signature.SigningCertificate
                                            .Thumbprint
                                            .ToUpper() ==
                                        a.x.낞()))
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
}
