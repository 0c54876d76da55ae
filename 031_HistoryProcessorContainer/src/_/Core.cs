/*
 * Assembly checks that end the process with exit code 0 when they fail. EnsureRelated compares the
 * product and version attributes of two assemblies. EnsureSafe validates a file's Authenticode
 * signature with offline revocation checking, then looks for an expected signing-certificate
 * thumbprint, with the required thumbprint depending on the file name. The expected names and
 * thumbprints come from calls on a.ah.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using AuthenticodeExaminer;
namespace 냭
{
    internal static class AssemblyAttributeExtensions
    {
        public static string GetProduct(this Assembly ap)
        {
            // Null when the assembly has no product attribute.
            return ap.GetAttribute<AssemblyProductAttribute>()?.Product;
        }

        public static string GetVersion(this Assembly ap)
        {
            // Uses the file version when there is no AssemblyVersionAttribute; null when neither
            // is present.
            return (
                ap.GetAttribute<AssemblyVersionAttribute>()?.Version ?? ap.GetAttribute<AssemblyFileVersionAttribute>()?.Version
            );
        }

        public static TAttribute GetAttribute<TAttribute>(this Assembly ap) 
            where TAttribute : Attribute
        {
            // First non-inherited attribute of that type, or null.
            return ap.GetCustomAttributes(typeof(TAttribute), inherit: false)
                .FirstOrDefault() as TAttribute;
        }
    }

    internal static class AssemblyRelationChecker
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureRelated(Assembly ap, Assembly aq)
        {
            // Two null values compare equal, so assemblies that both lack an attribute pass that
            // comparison.
            if (ap.GetProduct() != aq.GetProduct())
            {
                Environment.Exit(0);
            }
            if (ap.GetVersion() != aq.GetVersion())
            {
                Environment.Exit(0);
            }
        }
    }

    internal static class AssemblyTrustChecker
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSafe(string ap)
        {
            if (
                !IsSafe(ap)
            )
            {
                Environment.Exit(0);
            }
        }

        /// <summary>
        /// Any exception during inspection, such as a missing or unreadable file, counts as
        /// failure.
        /// </summary>
        internal static bool IsSafe(string ap)
        {
            try
            {
                var fileInspector = new FileInspector(ap);
                var validationError = fileInspector.Validate(RevocationChecking.Offline);
                IEnumerable<AuthenticodeSignature> signatures = fileInspector.GetSignatures();

                var fileName = Path.GetFileName(ap);
                // A file whose name equals one value from a.ah needs a fully valid signature and a
                // certificate with one specific thumbprint.
                if (fileName == a.ah.낿())
                {
                    if (validationError != SignatureCheckResult.Valid)
                    {
                        return false;
                    }
                    if (
                        !signatures.Any(
                            x => x.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()
                        )
                    )
                    {
                        return false;
                    }
                }
                else
                {
                    // Other files also accept one further validation result code besides Valid.
                    if (
                        validationError != SignatureCheckResult.Valid && (int) validationError != -2146762487
                    )
                    {
                        return false;
                    }
                    // Thumbprints are compared upper-cased, so case differences in the
                    // certificate's thumbprint do not matter.
                    var signatureFound = signatures.Any(
                        x => x.SigningCertificate.Thumbprint.ToUpper() == a.ah.냔()
                    );
                    if (!signatureFound)
                    {
                        // Without the usual thumbprint, a file whose name contains any of four
                        // fragments may still pass if it carries the thumbprint required for the
                        // named file above; every other file fails.
                        var constainingCase = fileName.Contains(a.ah.낒())
                            || fileName.Contains(a.ah.낭()) || fileName.Contains(
                                a.ah.넌()
                            ) || fileName.Contains(a.ah.냶());
                        if (constainingCase)
                        {
                            var signatureFoundInContained = signatures.Any(
                                x => x.SigningCertificate.Thumbprint.ToUpper() == a.ah.넃()
                            );
                            if (
                                !signatureFoundInContained
                            )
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
