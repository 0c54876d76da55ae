/*
 * Ends the process when two assemblies differ in product or version, or when a file's Authenticode
 * signature fails validation. Small readers fetch the first custom attribute of a given type, and
 * the identity check compares product first and then version, calling Environment.Exit(0) on
 * either mismatch. The signature check validates the file with offline revocation checking, then
 * compares the uppercased signer thumbprints against strings from a.aa, with rules that depend on
 * the file name. Any exception raised during inspection counts as unsigned.
 */
using System;
using System.Linq;
using System.IO;
using System.Reflection;
using AuthenticodeExaminer;
using System.Runtime.CompilerServices;

namespace TradingEmulator.Integrity
{
    internal static class AssemblyInfoExtensions
    {
        public static string GetProduct(this Assembly assembly)
        {
            return GetAttribute<AssemblyProductAttribute>(assembly)?.Product;
        }

        /// <summary>
        /// Prefers AssemblyVersionAttribute and falls back to AssemblyFileVersionAttribute,
        /// returning null when the assembly carries neither.
        /// </summary>
        public static string GetVersion(this Assembly assembly)
        {
            string version;
            if (null != (version = GetAttribute<AssemblyVersionAttribute>(assembly)?.Version))
                return version;

            var fileVersion = GetAttribute<AssemblyFileVersionAttribute>(assembly);
            return fileVersion == null ? null : fileVersion.Version;
        }

        /// <summary>
        /// Reads only attributes declared on the assembly itself (inherit is false), returning null
        /// when there are none and the first one when several exist.
        /// </summary>
        public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute
        {
            var attributes = assembly.GetCustomAttributes(typeof(TAttribute), false);
            return attributes.FirstOrDefault() as TAttribute;
        }
    }

    internal static class AssemblyIdentityCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSameIdentity(Assembly assembly, Assembly other)
        {
            // String inequality compares by value and treats two nulls as equal, so two assemblies
            // that both lack a product attribute pass this step.
            if (AssemblyInfoExtensions.GetProduct(assembly) != AssemblyInfoExtensions.GetProduct(other))
                Environment.Exit(0);

            if (AssemblyInfoExtensions.GetVersion(assembly) != AssemblyInfoExtensions.GetVersion(other))
                Environment.Exit(0);
        }
    }

    internal static class SignatureCheck
    {
        // CERT_E_UNTRUSTEDROOT (0x800B0109)
        private const int UntrustedRootResult = -2146762487;

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSigned(string path)
        {
            // Exit code 0 ends the process as a normal exit, with no message or exception.
            if (false == IsSigned(path))
                Environment.Exit(0);
        }

        internal static bool IsSigned(string path)
        {
            try
            {
                var inspector = new FileInspector(path);
                var result = inspector.Validate(RevocationChecking.Offline);

                var signatures = inspector.GetSignatures();

                var fileName = Path.GetFileName(path);

                // A file named exactly a.aa.낿() takes the strict branch, which passes only with a
                // fully valid chain and a signer whose thumbprint equals a.aa.남().
                if (fileName == a.aa.낿())
                {
                    if (result != SignatureCheckResult.Valid)
                        return false;

                    // Thumbprints are uppercased before an ordinal comparison, so the expected
                    // strings must themselves be uppercase to match.
                    if (!signatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == a.aa.남()))
                        return false;
                }
                else
                {
                    // Other files also accept a chain that ends in an untrusted root, provided a
                    // signer matches a.aa.낺(). Failing that, names containing any of four
                    // substrings may instead match a.aa.남().
                    if (result != SignatureCheckResult.Valid && (int)result != UntrustedRootResult)
                        return false;

                    if (!signatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == a.aa.낺()))
                    {
                        if (fileName.Contains(a.aa.낒()) || fileName.Contains(a.aa.낭()) || fileName.Contains(a.aa.넌()) || fileName.Contains(a.aa.냶()))
                        {
                            if (!signatures.Any(x => x.SigningCertificate.Thumbprint.ToUpper() == a.aa.남()))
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
                // A file that cannot be opened or parsed is reported as unsigned rather than
                // letting the exception escape.
                return false;
            }
        }
    }
}
