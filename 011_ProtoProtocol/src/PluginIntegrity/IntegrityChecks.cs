/*
 * Ends the process with exit code 0 when an assembly check fails. EnsureSameIdentity compares two
 * assemblies' product and version strings, which AssemblyInfoExtensions reads from their custom
 * attributes. EnsureSigned calls IsSigned, which validates a file's Authenticode signature through
 * AuthenticodeExaminer and then requires a signing certificate thumbprint chosen by the file's
 * bare name. IsSigned catches every exception and reports it as unsigned.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;

namespace PluginIntegrity
{
    internal static class AssemblyIdentityCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSameIdentity(Assembly s, Assembly t)
        {
            // Plain string equality: if neither assembly carries the attribute, both sides are
            // null and the check passes.
            if (s.GetProduct() != t.GetProduct())
                Environment.Exit(0);
            if (s.GetVersion() != t.GetVersion())
                Environment.Exit(0);
        }
    }

    internal static class AssemblyInfoExtensions
    {
        public static string GetProduct(this Assembly s) =>
                s.GetAttribute<AssemblyProductAttribute>()?.Product;

        /// <summary>
        /// Falls back to the file-version attribute when no version attribute is found on the
        /// assembly.
        /// </summary>
        public static string GetVersion(this Assembly s) =>
                s.GetAttribute<AssemblyVersionAttribute>()?.Version ??
                s.GetAttribute<AssemblyFileVersionAttribute>()?.Version;

        /// <summary>
        /// Reads only attributes declared on the assembly itself (inherit false), takes the first
        /// of type T, and yields null when there is none.
        /// </summary>
        public static T GetAttribute<T>(this Assembly s) where T : Attribute =>
            s.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
    }

    internal static class SignatureCheck
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSigned(string s)
        {
            if (!IsSigned(s))
                Environment.Exit(0);
        }

        internal static bool IsSigned(string s)
        {
            try
            {
                var inspector = new FileInspector(s);

                var result = inspector.Validate(RevocationChecking.Offline);

                var signature = inspector.GetSignatures();

                var nm = Path.GetFileName(s);

                if (nm == a.k.낿())
                {
                    if (result != SignatureCheckResult.Success)
                        return false;

                    // Thumbprints are upper-cased before comparison, so an expected value matches
                    // only if it is written in upper case.
                    if (!signature.Any(s => s.SigningCertificate.Thumbprint.ToUpper() == a.k.냳()))
                        return false;
                }
                else
                {
                    if (result != SignatureCheckResult.Success
                        && result != SignatureCheckResult.UntrustedRoot)
                        return false;

                    if (!signature.Any(s => s.SigningCertificate.Thumbprint.ToUpper() == a.k.넋()))
                    {
                        // A file without an a.k.넋() certificate can still pass if its name
                        // contains any of these four values and it carries the a.k.냳()
                        // certificate. Every other file fails.
                        if (nm.Contains(a.k.낒()) || nm.Contains(a.k.낭()) || nm.Contains(a.k.넌()) || nm.Contains(a.k.냶()))
                        {
                            if (!signature.Any(s => s.SigningCertificate.Thumbprint.ToUpper() == a.k.냳()))
                                return false;
                        }
                        else
                        {
                            return false;
                        }
                    }
                }

                return true;
            }
            catch (System.Exception)
            {
                // A missing or unreadable file, or any library error, makes the file count as
                // unsigned instead of propagating.
                return false;
            }
        }
    }
}
