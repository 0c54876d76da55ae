/*
 * Checks that files carry the expected Authenticode signatures and that two assemblies share
 * product and version, ending the process with exit code 0 when a check fails. SignatureGuard
 * validates a file offline through FileInspector and compares signing certificate thumbprints with
 * strings from ResourceStrings. ResourceStrings transforms its byte table once in its static
 * constructor and then slices it into strings, caching each one on first request. AssemblyGuard
 * compares attributes read through the AssemblyInfoExtensions helpers. The guards exit rather than
 * throw, so a caller never sees a failure return.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Channels;
using System.Security.Authentication;
using System.Runtime.InteropServices;

namespace App.Integrity
{
    internal static class AssemblyInfoExtensions
    {
        public static string GetProduct(this Assembly assembly) => assembly.GetAttribute<AssemblyProductAttribute>()?.Product;
        /// <summary>
        /// Falls back to the file version when no AssemblyVersionAttribute is found, and yields
        /// null when neither attribute is present.
        /// </summary>
        public static string GetVersion(this Assembly assembly) => assembly.GetAttribute<AssemblyVersionAttribute>()?.Version ?? assembly.GetAttribute<AssemblyFileVersionAttribute>()?.Version;
        /// <summary>
        /// Inherited attributes are ignored, and the first match or null is returned.
        /// </summary>
        public static T GetAttribute<T>(this Assembly assembly) where T : Attribute => assembly.GetCustomAttributes(typeof(T), false).FirstOrDefault() as T;
    }
}

namespace App.Integrity
{
    internal static class AssemblyGuard
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSameIdentity(Assembly first, Assembly second)
        {
            // Plain string equality treats two null products as equal, so two assemblies that both
            // lack the attribute pass.
            if (first.GetProduct() != second.GetProduct()) Environment.Exit(0);
            if (first.GetVersion() != second.GetVersion()) Environment.Exit(0);
        }
    }
}

namespace App.Integrity
{
    using AuthenticodeExaminer;
    using System.IO;
    using System.Collections.Generic;
    using App.Strings;

    internal static class SignatureGuard
    {
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        internal static void EnsureSigned(string path)
        {
            if (!IsSigned(path)) Environment.Exit(0);
        }
        internal static bool IsSigned(string path)
        {
            // Any exception raised while inspecting the file counts as unsigned instead of
            // propagating.
            try
            {
                var inspector = new FileInspector(path);
                SignatureCheckResult result = inspector.Validate(RevocationChecking.Offline);
                IEnumerable<AuthenticodeSignature> signatures = inspector.GetSignatures();
                string fileName = Path.GetFileName(path);
                // The name match is exact and case-sensitive. The main file needs a fully Valid
                // result and a signature carrying the primary thumbprint.
                if (fileName == ResourceStrings.MainFileName())
                {
                    if (result != SignatureCheckResult.Valid) return false;
                    if (!signatures.Any((signature) => signature.SigningCertificate.Thumbprint.ToUpper() == ResourceStrings.PrimaryThumbprint())) return false;
                }
                else
                {
                    // Other files also accept UntrustedRoot. Thumbprints are upper-cased because
                    // the comparison is case-sensitive.
                    if ((result != SignatureCheckResult.Valid) && (result != SignatureCheckResult.UntrustedRoot)) return false;
                    if (!signatures.Any((signature) => signature.SigningCertificate.Thumbprint.ToUpper() == ResourceStrings.SecondaryThumbprint()))
                    {
                        // A file without the secondary thumbprint still passes when its name
                        // contains one of the four parts and it is signed with the primary
                        // thumbprint. Any other file fails.
                        if (fileName.Contains(ResourceStrings.NamePart1()) || fileName.Contains(ResourceStrings.NamePart2()) || fileName.Contains(ResourceStrings.NamePart3()) || fileName.Contains(ResourceStrings.NamePart4()))
                        {
                            if (!signatures.Any((signature) => signature.SigningCertificate.Thumbprint.ToUpper() == ResourceStrings.PrimaryThumbprint())) return false;
                        }
                        else return false;
                    }
                }
                return true;
            }
            catch (Exception) { return false; }
        }
    }
}

namespace App.Strings
{
    using static App.Integrity.SignatureGuard;
    using static App.Integrity.AssemblyGuard;
    using static App.Integrity.AssemblyInfoExtensions;

    [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
    internal class ResourceStrings
    {
        /// <summary>
        /// Holds usable bytes only after the static constructor has run, since that constructor
        /// rewrites the table in place.
        /// </summary>
        internal static byte[] EncodedData = new byte[] { 0xF9, 0xDF, 0xC9, 0xDB, 0xDA, 0xCA, 0xDE, 0x83, 0xC7, 0xDB, 0xC5, 0xE2, 0xC9, 0xC9, 0xD0, 0xC4, 0xD3, 0xD5, 0xDD, 0xCB, 0xEA, 0xCD, 0xDD, 0xD9, 0xDB, 0xDD, 0xD7, 0xE1, 0xDA, 0xD6, 0xC0, 0xD3, 0xE5, 0xF9, 0xE5, 0xA7, 0xDD, 0xFB, 0xED, 0xFF, 0xF6, 0xE6, 0xF2, 0xAF, 0xE2, 0xEB, 0xE8, 0xD6, 0xFF, 0xE9, 0xF1, 0xF5, 0xF1, 0xF8, 0xD0, 0xF2, 0xF5, 0xF4, 0xF5, 0xE3, 0xB8, 0xF3, 0xF8, 0xF9, 0xDF, 0xD8, 0xD9, 0xDC, 0xDD, 0xDC, 0xAE, 0xDA, 0xDB, 0xDA, 0xD7, 0xA0, 0xDE, 0xA6, 0xD5, 0xA1, 0xBB, 0xCC, 0xCD, 0xBD, 0xC8, 0xCB, 0xC5, 0xC5, 0xC7, 0xCA, 0xC8, 0xB7, 0xC4, 0xB6, 0xB1, 0xB6, 0xFC, 0xF2, 0x8C, 0xF9, 0xF8, 0x8D, 0x8E, 0xF8, 0xF7, 0xF3, 0xF0, 0xF5, 0xF2, 0x85, 0xF1, 0xF5, 0xEB, 0x9A, 0xEF, 0xE1, 0xEF, 0x9E, 0x9F, 0x98, 0x93, 0xE1, 0x91, 0xE4, 0xE5, 0xE7, 0xE0, 0x94, 0x6C, 0x1C, 0x18, 0x6F, 0x16, 0x1C, 0x1B, 0x1F, 0x14, 0x13, 0x62, 0x16, 0x11, 0x12, 0x65, 0x1D };
        /// <summary>
        /// One slot per accessor below. Each slot stays null until its first Load.
        /// </summary>
        internal static string[] CachedStrings = new string[7];

        static ResourceStrings()
        {
            for (int index = 0; index < EncodedData.Length; index++)
            {
                // Each byte is XORed with its own index and 170. The table has 144 entries, so
                // every index fits in a byte.
                EncodedData[index] = (byte)(EncodedData[index] ^ index ^ 170);
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        private static string Load(int slot, int offset, int length)
        {
            // The accessors split the table into back-to-back slices: 0+11=11, 11+9=20, 20+16=36,
            // 36+11=47, 47+17=64, 64+40=104 and 104+40=144, which is the full length. Concurrent
            // first calls may each load the same slot, but they store identical text.
            string text = Encoding.UTF8.GetString(EncodedData, offset, length);
            CachedStrings[slot] = text;
            return text;
        }

        public static string MainFileName() => CachedStrings[0] ?? Load(0, 0, 11);
        public static string NamePart1() => CachedStrings[1] ?? Load(1, 11, 9);
        public static string NamePart2() => CachedStrings[2] ?? Load(2, 20, 16);
        public static string NamePart3() => CachedStrings[3] ?? Load(3, 36, 11);
        public static string NamePart4() => CachedStrings[4] ?? Load(4, 47, 17);
        public static string PrimaryThumbprint() => CachedStrings[5] ?? Load(5, 64, 40);
        public static string SecondaryThumbprint() => CachedStrings[6] ?? Load(6, 104, 40);
    }
}
