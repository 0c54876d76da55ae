/*
 * Holds a table of string constants as encoded bytes and returns each one through a named
 * accessor. The static constructor decodes the whole byte table in place once. Each accessor then
 * returns its cached string or, on its first call, converts a fixed slice of the bytes from UTF-8
 * and caches it in its own slot. Each accessor pairs one cache index with one offset and length.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace Localization
{
    [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
    internal class StringTable
    {
        /// <summary>
        /// Decoded in place by the static constructor, so afterwards it holds the UTF-8 bytes that
        /// the accessors' offsets point into.
        /// </summary>
        internal static byte[] encodedBytes;
        /// <summary>
        /// One slot per index, null until that accessor's first call.
        /// </summary>
        internal static string[] cachedStrings;

        /// <summary>
        /// Converts length bytes starting at offset and stores the result at index. There is no
        /// locking, so two threads may decode the same slice at once; both then write equal strings
        /// to the same slot.
        /// </summary>
        private static string Decode(int index, int offset, int length)
        {
            string result = Encoding.UTF8.GetString(encodedBytes, offset, length);
            cachedStrings[index] = result;
            return result;
        }

        public static string BrandingConfigFileName()
        {
            // Bytes 0 to 11 fill slot 0 on the first call; later calls return the slot directly,
            // since it is no longer null.
            return cachedStrings[0] ?? Decode(0, 0, 12);
        }

        public static string BrandingInformation()
        {
            return cachedStrings[1] ?? Decode(1, 12, 8);
        }

        public static string ApplicationName()
        {
            return cachedStrings[4] ?? Decode(4, 37, 15);
        }

        public static string X86Suffix()
        {
            return cachedStrings[5] ?? Decode(5, 52, 9);
        }

        public static string ApplicationID()
        {
            return cachedStrings[6] ?? Decode(6, 61, 13);
        }

        public static string CopyrightDetails()
        {
            return cachedStrings[7] ?? Decode(7, 74, 16);
        }

        public static string PrivacyPolicyUrl()
        {
            return cachedStrings[8] ?? Decode(8, 90, 16);
        }

        public static string TermsOfUseUrl()
        {
            return cachedStrings[9] ?? Decode(9, 106, 13);
        }

        public static string OfficialWebSite()
        {
            return cachedStrings[10] ?? Decode(10, 119, 15);
        }

        public static string LiveChatUrl()
        {
            return cachedStrings[11] ?? Decode(11, 134, 11);
        }

        public static string UpdateUrl()
        {
            return cachedStrings[12] ?? Decode(12, 145, 9);
        }

        public static string PricingPageUrl()
        {
            return cachedStrings[13] ?? Decode(13, 154, 14);
        }

        public static string AccountDashboardUrl()
        {
            return cachedStrings[14] ?? Decode(14, 168, 19);
        }

        public static string WelcomeScreenText()
        {
            return cachedStrings[15] ?? Decode(15, 187, 17);
        }

        public static string HelpCustomUrl()
        {
            return cachedStrings[16] ?? Decode(16, 204, 13);
        }

        public static string GitCustomUrl()
        {
            return cachedStrings[17] ?? Decode(17, 217, 12);
        }

        public static string ReleaseNotesUrl()
        {
            return cachedStrings[18] ?? Decode(18, 229, 15);
        }

        public static string GrayLabel()
        {
            return cachedStrings[19] ?? Decode(19, 244, 11);
        }

        public static string HelpLinks()
        {
            return cachedStrings[20] ?? Decode(20, 255, 9);
        }

        public static string HideItems()
        {
            return cachedStrings[21] ?? Decode(21, 264, 8);
        }

        public static string Hide()
        {
            return cachedStrings[22] ?? Decode(22, 272, 4);
        }

        public static string HiddenValue()
        {
            return cachedStrings[23] ?? Decode(23, 276, 6);
        }

        public static string AllFilesPattern()
        {
            return cachedStrings[24] ?? Decode(24, 282, 3);
        }

        /// <summary>
        /// Slices follow one another: each offset is the previous offset plus its length, for
        /// example 282 + 3 = 285 here.
        /// </summary>
        public static string ItemKeySeparator()
        {
            return cachedStrings[25] ?? Decode(25, 285, 1);
        }

        public static string Text()
        {
            return cachedStrings[26] ?? Decode(26, 286, 4);
        }

        public static string URL()
        {
            return cachedStrings[27] ?? Decode(27, 290, 3);
        }

        public static string SeparatorBefore()
        {
            return cachedStrings[28] ?? Decode(28, 293, 9);
        }

        public static string True()
        {
            // This last slice ends at byte 306, the end of the table.
            return cachedStrings[29] ?? Decode(29, 302, 4);
        }

        /// <summary>
        /// Runs once, before any accessor reads the arrays, so no accessor can decode bytes that
        /// are still encoded.
        /// </summary>
        static StringTable()
        {
            cachedStrings = new string[30];
            encodedBytes = new byte[]
            {
                200, 217, 201, 199, 202, 198, 194, 202, 140, 219, 205, 205, 196, 213, 197, 203, 222, 210, 214, 222,
                236, 218, 207, 210, 199, 193, 211, 212, 197, 199, 216, 192, 237, 166, 225, 231, 253, 206, 252, 253,
                238, 234, 227, 224, 242, 238, 235, 235, 212, 250, 245, 252, 190, 183, 175, 175, 178, 241, 249, 229,
                191, 214, 228, 229, 134, 130, 139, 136, 154, 134, 131, 131, 171, 167, 163, 142, 150, 158, 150, 140,
                157, 147, 140, 189, 155, 139, 157, 148, 158, 128, 160, 131, 159, 129, 149, 150, 175, 155, 167, 165,
                167, 172, 181, 152, 176, 175, 148, 164, 180, 170, 183, 138, 188, 142, 171, 188, 139, 173, 176, 146,
                180, 181, 185, 178, 191, 182, 184, 130, 79, 73, 123, 64, 90, 74, 96, 68, 84, 70, 99, 73,
                71, 83, 113, 87, 86, 110, 72, 93, 95, 75, 89, 104, 64, 95, 96, 67, 95, 84, 93, 91,
                109, 91, 105, 110, 107, 90, 126, 97, 67, 96, 99, 110, 115, 105, 112, 65, 123, 104, 112, 123,
                113, 126, 110, 121, 71, 97, 124, 70, 115, 123, 119, 122, 7, 14, 59, 10, 28, 10, 9, 3,
                54, 6, 24, 21, 46, 2, 8, 21, 57, 14, 11, 13, 17, 18, 41, 47, 62, 52, 25, 5,
                53, 2, 7, 1, 37, 38, 29, 27, 2, 29, 41, 33, 39, 34, 51, 36, 8, 40, 48, 32,
                41, 14, 10, 21, 23, 44, 27, 47, 51, 42, 28, 48, 52, 50, 56, 29, 207, 199, 216, 229,
                199, 193, 199, 222, 228, 198, 193, 213, 211, 213, 193, 214, 247, 212, 220, 220, 246, 214, 216, 217,
                215, 221, 154, 159, 156, 203, 224, 208, 242, 255, 221, 219, 194, 220, 233, 253, 227, 241, 225, 245,
                233, 245, 240, 247, 239, 254
            };
            for (int i = 0; i < encodedBytes.Length; i++)
            {
                // Each byte is XORed with its position and with 170. For example, the byte at
                // index 1 is XORed with 1 ^ 170 = 171. For positions above 255, the cast keeps
                // only the low 8 bits. Because XOR is its own inverse, running this loop a second
                // time would restore the stored form.
                encodedBytes[i] = (byte)(encodedBytes[i] ^ i ^ 170);
            }
        }
    }
}
