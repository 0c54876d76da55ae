/*
 * Checks assemblies and files and ends the process with exit code 0 when a check fails. The
 * extension methods read product and version attributes for the assembly comparison. The signature
 * check validates a file offline, then accepts or rejects it according to its file name and the
 * thumbprints of its signing certificates.
 */
using AuthenticodeExaminer;
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;

namespace LmaxVendor
{
    internal static class LmaxVendorExtension
    {
        public static string GetProduct(this Assembly assembly)
        {
            return assembly.GetAssemblyAttribute<AssemblyProductAttribute>()?.Product;
        }
        public static string GetVersion(this Assembly assembly)
        {
            // Falls back to the file version attribute when no assembly version attribute is
            // present; null when neither exists.
            return assembly.GetAssemblyAttribute<AssemblyVersionAttribute>()?.Version ??
                   assembly.GetAssemblyAttribute<AssemblyFileVersionAttribute>()?.Version;
        }
        public static T GetAssemblyAttribute<T>(this Assembly assembly) where T : Attribute
        {
            return assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
        }
    }
    internal static class MainFormVerificationHelper
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Verify(Assembly first, Assembly second)
        {
            // Product is compared before version; values that are null on both sides count as
            // equal, since string comparison is by value.
            if (first.GetProduct() != second.GetProduct()) Environment.Exit(0);
            if (first.GetVersion() != second.GetVersion()) Environment.Exit(0);
        }
    }
    internal static class DigitalSignatureVerify
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void Verify(string filePath)
        {
            if (!IsValid(filePath)) Environment.Exit(0);
        }
        internal static bool IsValid(string filePath)
        {
            try
            {
                FileInspector fileInspector = new FileInspector(filePath);
                SignatureCheckResult check = fileInspector.Validate(RevocationChecking.Offline);
                var signatures = fileInspector.GetSignatures();
                var fileName = Path.GetFileName(filePath);
                // A file with this one specific name must pass validation fully and carry a
                // certificate with the second expected thumbprint.
                if (fileName == a.w.낿())
                {
                    if (check != SignatureCheckResult.Valid) return false;
                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.w.낣낞())) return false;
                }
                else
                {
                    // Other files may also have an untrusted root, but then need the first
                    // thumbprint, or the same thumbprint as the specially named file when their
                    // name contains any of four fixed fragments. Thumbprints are upper-cased
                    // before comparison.
                    if (check != SignatureCheckResult.Valid && check != SignatureCheckResult.UntrustedRoot) return false;
                    if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.w.낣낮()))
                    {
                        if (fileName.Contains(a.w.낒())
                            || fileName.Contains(a.w.낭())
                            || fileName.Contains(a.w.넌())
                            || fileName.Contains(a.w.냶()))
                        {
                            if (!signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == a.w.낣낞())) return false;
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
                // Any exception, such as an unreadable file, counts as invalid.
                return false;
            }
        }
    }
}
