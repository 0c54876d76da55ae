/*
 * Collects helpers for reading assembly metadata, checks that end the process when two assemblies
 * differ in product or version or when a file's Authenticode signature fails publisher checks, and
 * request signing. HuobiGlobalParametersCollection stores escaped query parameters and renders
 * them in ordinal key order. HuobiGlobalSigner joins the method, host, path and that parameter
 * string with a separator and returns the Base64 HMAC-SHA256 under the secret key. The integrity
 * checks call Environment.Exit(0) instead of throwing, so a failed check does not return to the
 * caller.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using AuthenticodeExaminer;
using Newtonsoft.Json;
using System.Net.Http;
using System.Text;
using System.Collections.Concurrent;

namespace HuobiGlobalVendor
{
    internal static class AssemblyExtensions
    {
        public static string GetProduct(this Assembly assembly)
        {
            return assembly.GetAttribute<System.Reflection.AssemblyProductAttribute>()?.Product;
        }

        public static string GetVersion(this Assembly assembly)
        {
            // Falls back to the file version when no AssemblyVersionAttribute is found, and gives
            // null if neither attribute exists.
            return assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
        }

        public static TAttribute GetAttribute<TAttribute>(this Assembly assembly) where TAttribute : Attribute
        {
            // Inherited attributes are ignored, and FirstOrDefault combined with as yields null
            // when the attribute is absent.
            return assembly.GetCustomAttributes(typeof(TAttribute), false).FirstOrDefault() as TAttribute;
        }
    }
}
namespace HuobiGlobalVendor
{
    internal static class AssemblyIntegrity
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSameProductAndVersion(Assembly first, Assembly second)
        {
            // When both products are null, the comparison treats them as equal, so two assemblies
            // that both lack the attribute pass the check.
            if (AssemblyExtensions.GetProduct(first) != AssemblyExtensions.GetProduct(second))
            {
                Environment.Exit(0);
            }

            if (AssemblyExtensions.GetVersion(first) != AssemblyExtensions.GetVersion(second))
            {
                Environment.Exit(0);
            }
        }
    }
}

namespace HuobiGlobalVendor
{
    internal static class SignatureIntegrity
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSigned(string path)
        {
            // Ends the process with exit code 0 whenever the check below returns false, including
            // when it caught an exception.
            if (!IsSignedByTrustedPublisher(path))
            {
                Environment.Exit(0);
            }
        }

        internal static bool IsSignedByTrustedPublisher(string path)
        {
            // Wrap all in try/catch
            try
            {
                var inspector = new FileInspector(path);
                // Revocation is checked offline only, so no network lookup happens during
                // validation.
                var checkResult = inspector.Validate(RevocationChecking.Offline);
                var signatures = inspector.GetSignatures();

                var exeName = Path.GetFileName(path);
                // The trusted executable name takes the strict path: the signature must be fully
                // valid and carry the primary thumbprint.
                if (exeName == ProtectedStrings.TrustedExecutableName())
                {
                    if (checkResult != SignatureCheckResult.Valid)
                    {
                        return false;
                    }

                    // The certificate thumbprint is upper-cased before the ordinal comparison, so
                    // the expected value must be stored in upper case.
                    if (signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == ProtectedStrings.PrimaryThumbprint()))
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    // For any other file, validation may be Valid or the one additional result
                    // code -2146762487. Every other result rejects the file.
                    if (checkResult != SignatureCheckResult.Valid && (int)checkResult != -2146762487)
                    {
                        return false;
                    }

                    if (signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == ProtectedStrings.SecondaryThumbprint()))
                    {
                        return true;
                    }
                    else
                    {
                        // Contains is case-sensitive, and a name matching any of the four parts
                        // falls back to requiring the primary thumbprint.
                        if (exeName.Contains(ProtectedStrings.TrustedNamePart1()) ||
                            exeName.Contains(ProtectedStrings.TrustedNamePart2()) ||
                            exeName.Contains(ProtectedStrings.TrustedNamePart3()) ||
                            exeName.Contains(ProtectedStrings.TrustedNamePart4()))
                        {
                            if (signatures.Any(signature => signature.SigningCertificate.Thumbprint.ToUpper() == ProtectedStrings.PrimaryThumbprint()))
                            {
                                return true;
                            }
                            else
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
            }
            catch (Exception)
            {
                return false;

            }

        }
    }
}

namespace HuobiGlobalVendor
{
    internal class HuobiGlobalSigner
    {
        /// <summary>
        /// Returns an empty string if the method, host, path or parameters is null or empty. The
        /// secret key is not checked here, so a null key reaches Encoding.UTF8.GetBytes, which
        /// throws.
        /// </summary>
        public static string CreateSignature(string secretKey, string method, string host, string path, string parameters)
        {
            if (string.IsNullOrEmpty(method) || string.IsNullOrEmpty(host) || string.IsNullOrEmpty(path) || string.IsNullOrEmpty(parameters))
                return string.Empty;

            var sb = new StringBuilder();
            // Lays out the message as method, separator, host, separator, path, separator,
            // parameters. For GET, host h, path /p and a=1 this gives GET + sep + h + sep + /p +
            // sep + a=1.
            sb.Append($"{method}{ProtectedStrings.SignatureSeparator()}");
            sb.Append($"{host}{ProtectedStrings.SignatureSeparator()}");
            sb.Append($"{path}{ProtectedStrings.SignatureSeparator()}");
            sb.Append(parameters);

            return ComputeHmacSha256(secretKey, sb.ToString());
        }

        /// <summary>
        /// The empty-message guard cannot be hit from CreateSignature, because the parameters there
        /// are already known to be non-empty.
        /// </summary>
        private static string ComputeHmacSha256(string key, string message)
        {
            if (string.IsNullOrEmpty(message))
                return string.Empty;

            using (var hmac = new HMACSHA256(Encoding.UTF8.GetBytes(key)))
            {
                var messageBytes = Encoding.UTF8.GetBytes(message);
                // A SHA-256 hash is 32 bytes, so the Base64 result is always 44 characters, ending
                // in one '='.
                return Convert.ToBase64String(hmac.ComputeHash(messageBytes));
            }
        }
    }
}

namespace HuobiGlobalVendor.SignGeneration
{
    /// <summary>
    /// Collection of query params
    /// </summary>
    public class HuobiGlobalParametersCollection
    {
        private readonly Dictionary<string, string> _queryParams;

        /// <summary>
        /// Copies the source dictionary into a new one, so parameters added later to either
        /// collection do not affect the other.
        /// </summary>
        public HuobiGlobalParametersCollection(HuobiGlobalParametersCollection request = null)
        {
            if (request != null)
                _queryParams = new Dictionary<string, string>(request._queryParams);
            else
                _queryParams = new Dictionary<string, string>();
        }

        public HuobiGlobalParametersCollection AddParam(string property, string value)
        {
            if (property != null && value != null)
            {
                // Escaping happens on insert, so BuildParams does not escape again. A null
                // property or value is skipped without error, and Dictionary.Add throws if the
                // escaped key already exists.
                _queryParams.Add(Uri.EscapeDataString(property), Uri.EscapeDataString(value));
            }
            return this;
        }

        public HuobiGlobalParametersCollection AddParam(HuobiGlobalParametersCollection request)
        {
            // Unlike the single-parameter overload, merging overwrites existing keys. The source
            // keys are already escaped, so they are copied as they are.
            foreach (var p in request._queryParams)
                _queryParams[p.Key] = p.Value;
            return this;
        }

        public string BuildParams()
        {
            // An empty collection yields an empty string, which makes CreateSignature return an
            // empty signature.
            if (_queryParams.Count == 0)
                return string.Empty;

            var sb = new StringBuilder();
            // Ordinal order sorts by character code, so keys A, a and b come out as A, a, b, and
            // upper-case keys come before lower-case ones.
            var queryCollection = _queryParams.OrderBy(s => s.Key, StringComparer.Ordinal);
            foreach (var p in queryCollection)
            {
                sb.Append('&');
                sb.Append(p.Key).Append('=').Append(p.Value);
            }
            var q = sb.ToString();
            // Each pair is written with a leading '&', and the first one is removed here. For
            // {b:2, a:1} the builder holds &a=1&b=2, and the method returns a=1&b=2.
            q = q.Substring(1);

            return q;

        }
    }
}
