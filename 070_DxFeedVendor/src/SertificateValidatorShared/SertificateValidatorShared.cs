/*
 * Verifies that assemblies carry Authenticode signatures from expected certificates, and that two
 * assemblies share product and version attributes. When either check fails, the process ends with
 * exit code 0. The boolean check validates the file's signature offline, then compares
 * signing-certificate thumbprints against fixed values. The launcher executable gets a stricter
 * rule, and other files get a fallback chosen by file name. Any exception counts as failure.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Reflection;
using AuthenticodeExaminer;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography;
using System.Runtime.CompilerServices;

namespace SertificateValidatorShared;

internal static class AssemlyExtensions
{
    public static string GetProduct(this Assembly assembly)
    {
        return assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
    }

    public static string GetVersion(this Assembly assembly)
    {
        // AssemblyVersionAttribute is read first, then the file version when it is absent, and
        // null comes back if neither exists.
        var result = assembly.GetAttribute<AssemblyVersionAttribute>()?.Version;
        result ??= assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
        return result;
    }

    public static T GetAttribute<T>(this Assembly assembly) where T : Attribute
    {
        // Only attributes declared directly on the assembly are searched; the first match or null
        // is returned.
        return assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
    }
}

internal static class AssembliesSameBuildValidator
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void CheckIsSameBuild(Assembly x, Assembly y)
    {
        // Two assemblies that both lack these attributes compare equal, because null equals null.
        if (x.GetProduct() != y.GetProduct() || x.GetVersion() != y.GetVersion())
        {
            Environment.Exit(0);
        }
    }
}

internal static class SertificateValidator
{
    [MethodImpl(MethodImplOptions.AggressiveInlining)]
    internal static void CheckAssemblyCertificate(string assemblyPath)
    {
        if (!IsAssemblyHasCorrectCertificate(assemblyPath))
        {
            Environment.Exit(0);
        }
    }

    internal static bool IsAssemblyHasCorrectCertificate(string assemblyPath)
    {
        try
        {
            var inspector = new FileInspector(assemblyPath);
            // Offline revocation checking avoids network lookups of revocation lists.
            var result = inspector.Validate(RevocationChecking.Offline);

            var signatures = inspector.GetSignatures();

            var fileName = Path.GetFileName(assemblyPath);

            if (fileName == "Starter.exe")
            {
                // This file needs a fully valid result, while other files also accept an untrusted
                // root.
                if (result != SignatureCheckResult.Valid)
                {
                    return false;
                }

                // Upper-casing lets a lowercase hex thumbprint still match.
                if (!signatures.Any(x =>
                        x.SigningCertificate.Thumbprint.ToUpper() == "531533B7997A8A1DA75D6498598F2AEC69D06BB5"))
                {
                    return false;
                }
            }
            else
            {
                if (result is not SignatureCheckResult.Valid and not SignatureCheckResult.UntrustedRoot)
                {
                    return false;
                }

                if (!signatures.Any(x =>
                        x.SigningCertificate.Thumbprint.ToUpper() == "50044B501A781ACEA2A5304AF70F837260B775A8"))
                {
                    // Files whose names contain one of these substrings may instead carry the
                    // certificate required for Starter.exe, and every other file is rejected.
                    if (fileName.Contains("Container") || fileName.Contains("TradingPlatform.") ||
                        fileName.Contains("Starter.dll") || fileName.Contains("SerilogLogger.dll"))
                    {
                        if (!signatures.Any(x =>
                                x.SigningCertificate.Thumbprint.ToUpper() ==
                                "531533B7997A8A1DA75D6498598F2AEC69D06BB5"))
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
            // Any exception thrown while inspecting the file yields false instead of propagating.
            return false;
        }
    }
}
