using System.Runtime.InteropServices;
using System.Text;

namespace PrinoZo.Utilities
{
    /// <summary>
    /// Scrambled UTF-8 texts packed end to end. Each StringN accessor reads its text from a fixed
    /// byte range of Data and keeps the result in Cache.
    /// </summary>
    [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
    internal class VendorStrings
    {
        /// <summary>
        /// Each byte is scrambled with its absolute position in this array, so inserting or
        /// removing a byte changes how every byte after it decodes. To edit one text, re-scramble
        /// everything that follows it and shift the offsets of all later accessors.
        /// </summary>
        internal static byte[] Data =
        {
            249, 223, 201, 219, 218, 202, 222, 131, 199, 219, 197, 226, 201, 201, 208, 196, 211, 213, 221, 203,
            234, 205, 221, 217, 219, 221, 215, 225, 218, 214, 192, 211, 229, 249, 229, 167, 221, 251, 237, 255,
            246, 230, 242, 175, 226, 235, 232, 214, 255, 233, 241, 245, 241, 248, 208, 242, 245, 244, 245, 227,
            184, 243, 248, 249, 169, 132, 129, 135, 163, 138, 152, 159, 141, 173, 133, 149, 145, 136, 150, 142,
            218, 142, 150, 152, 136, 158, 149, 145, 147, 145, 156, 148, 181, 152, 154, 155, 175, 168, 188, 160,
            161, 161, 139, 191, 173, 182, 176, 136, 168, 161, 171, 129, 191, 182, 183, 139, 187, 190, 176, 148,
            188, 186, 164, 184, 183, 187, 189, 175, 75, 95, 65, 70, 64, 15, 74, 76, 75, 79, 69, 69,
            8, 78, 87, 104, 91, 73, 95, 80, 80, 114, 93, 79, 85, 90, 94, 124, 87, 69, 83, 92,
            100, 43, 124, 123, 111, 107, 101, 99, 101, 35, 105, 114, 38, 105, 107, 113, 58, 122, 116, 117,
            113, 104, 121, 121, 50, 117, 127, 99, 54, 122, 117, 103, 1, 14, 28, 4, 15, 29, 11, 4,
            12, 48, 44, 76, 50, 55, 73, 70, 84, 88, 91, 90, 93, 92, 95, 94, 81, 80, 83, 34,
            2, 24, 4, 38, 62, 36, 56, 5, 39, 34, 37, 57, 119, 112, 113, 116, 117, 116, 6, 114,
            99, 98, 111, 24, 102, 30, 109, 25, 19, 100, 101, 21, 96, 99, 109, 109, 159, 146, 144, 239,
            156, 238, 233, 238, 148, 154, 228, 145, 144, 229, 230, 144, 143, 139, 136, 141, 138, 253, 137, 141,
            131, 242, 135, 137, 135, 246, 247, 240, 203, 185, 201, 188, 189, 191, 184, 204, 196, 180, 176, 199,
            190, 180, 179, 183, 172, 171, 218, 174, 169, 170, 221, 165, 209, 242, 254, 182, 226, 183, 242, 240,
            158, 136, 128, 201, 154, 134, 143, 134, 135, 145, 147, 160, 138, 139, 139, 146, 218, 143, 138, 152,
            154, 150, 146, 154, 166, 154, 147, 154, 162, 158, 153, 144, 137, 170, 166, 238, 186, 239, 170, 168,
            182, 160, 168, 225, 167, 180, 183, 160, 174, 168, 248, 175, 173, 255, 191, 178, 187, 189, 189, 180,
            162, 165, 187, 251, 89, 93, 79, 100, 79, 93, 71, 72, 86, 3, 68, 64, 82, 70, 4, 74,
            84, 87, 65, 125, 91, 82, 83, 29, 70, 65, 81, 85, 95, 89, 83, 103, 111, 106, 100, 41,
            122, 125, 109, 105, 107, 109, 103, 77, 105, 96, 109, 107, 74, 122, 107, 106, 105, 112, 110, 121,
            32, 117, 113, 69, 97, 120, 57, 83, 11, 8, 28, 6, 28, 79, 45, 24, 22, 11, 5, 15,
            18, 14, 7, 4, 14, 18, 23, 23, 94, 28, 19, 25, 23, 6, 3, 20, 37, 22, 2, 16,
            46, 31, 39, 34, 43, 33, 25, 62, 39, 99, 51, 32, 48, 34, 32, 101, 46, 52, 51, 60,
            48, 30, 56, 57, 59, 39, 57, 62, 56, 54, 56, 5, 203, 217, 201, 196, 203, 219, 201, 223,
            209, 228, 210, 206, 211, 215, 200, 192, 204, 222, 202, 216, 217, 218, 240, 216, 196, 214, 194, 208,
            209, 210, 247, 143, 214, 204, 225, 253, 226, 238, 238, 160, 208, 246, 238, 239, 227, 245, 216, 231,
            239, 242, 244, 253, 237, 195, 174, 254, 202, 166, 210, 223, 218, 199, 200, 165, 182, 136, 132, 128,
            139, 129, 152, 177, 150, 134, 146, 140, 143, 137, 133, 137, 166, 159, 157, 143, 155, 147, 147, 141,
            159, 150, 158, 133, 170, 179, 149, 129, 171, 135, 169, 176, 171, 189, 144, 142, 173, 170, 174, 140,
            163, 179, 182, 170, 134, 152, 183, 176, 176, 146, 185, 169, 160, 188, 134, 180, 184, 179, 187, 167,
            118, 104, 71, 64, 64, 98, 73, 89, 80, 76, 118, 68, 72, 67, 75, 87, 20, 88, 75, 77,
            81, 84, 89, 83, 112, 103, 115, 116, 99, 101, 113, 96, 88, 71, 103, 110, 103, 97, 44, 100,
            113, 35, 101, 108, 118, 115, 125, 43, 74, 122, 107, 106, 105, 112, 110, 121, 50, 122, 99, 49,
            115, 122, 100, 97, 19, 69, 60, 6, 5, 10, 2, 77, 11, 16, 64, 15, 19, 11, 8, 75,
            57, 26, 22, 94, 10, 95, 26, 20, 28, 23, 80, 5, 1, 24, 84, 19, 43, 40, 60, 38,
            60, 111, 45, 56, 54, 43, 37, 47, 50, 46, 39, 36, 46, 50, 55, 55, 126, 44, 57, 41,
            38, 58, 62, 54, 37, 20, 53, 59, 141, 223, 136, 207, 199, 193, 200, 141, 214, 204, 203, 196,
            200, 135, 215, 192, 206, 207, 209, 215, 217, 204, 239, 220, 196, 214, 212, 145, 194, 216, 223, 208,
            228, 171, 225, 250, 174, 225, 227, 250, 162, 245, 225, 237, 239, 227, 168, 165, 234, 247, 253, 248,
            237, 250, 176, 189, 243, 230, 228, 249, 249, 229, 253, 239, 143, 203, 137, 142, 143, 134, 130, 163,
            135, 148, 192, 165, 131, 145, 141, 134, 159, 175, 151, 217, 157, 144, 146, 137, 155, 157, 133, 148,
            214, 128, 155, 135, 161, 162, 166, 174, 226, 239, 181, 162, 183, 227, 174, 164, 163, 163, 228, 177,
            181, 251, 191, 182, 254, 171, 179, 253, 171, 188, 165, 163, 246, 167, 177, 167, 89, 68, 70, 72,
            66, 15, 77, 78, 65, 76, 85, 79, 82, 7, 84, 68, 93, 94, 24, 17, 86, 75, 72, 77,
            65, 9, 31, 30, 81, 88, 26, 86, 101, 98, 102, 100, 107, 123, 126, 98, 44, 96, 111, 108,
            41, 116, 97, 113, 110, 114, 118, 126, 109, 54, 60, 124, 124, 119, 48, 112, 117, 99, 125, 99,
            11, 31, 13, 73, 13, 26, 30, 31, 7, 13, 20, 65, 2, 2, 18, 12, 25, 30, 57, 21,
            18, 16, 11, 93, 33, 63, 80, 37, 4, 22, 29, 25, 35, 37, 47, 8, 34, 35, 35, 58,
            98, 32, 40, 32, 40, 32, 33, 101, 46, 52, 120, 52, 63, 45, 55, 56, 38, 3, 28, 16,
            21, 18, 11, 26, 248, 239, 237, 251, 241, 251, 254, 236, 230, 234, 238, 230, 249, 232, 244, 224,
            232, 250, 236, 240, 241, 241, 227, 245, 243, 224, 239, 254, 228, 243, 241, 231, 213, 194, 204, 200,
            226, 227, 227, 250, 162, 239, 233, 240, 243, 238, 224, 228, 238, 242, 247, 247, 190, 239, 238, 244,
            241, 246, 249, 245, 213, 246, 250, 178, 158, 203, 143, 140, 154, 207, 153, 158, 135, 145, 169, 133,
            147, 148, 129, 151, 148, 154, 149, 156, 170, 176, 168, 188, 190, 177, 145, 157, 151, 153, 151, 144,
            139, 168, 171, 166, 187, 161, 184, 142, 183, 177, 178, 164, 168, 164, 189, 168, 187, 163, 153, 181,
            178, 176, 191, 188, 166, 186, 191, 191, 245, 228, 228, 251, 103, 74, 80, 9, 79, 67, 64, 66,
            65, 66, 84, 72, 73, 73, 71, 74, 86, 87, 89, 77, 91, 77, 93, 81, 17, 1, 0, 31,
            117, 88, 88, 89, 107, 127, 109, 123, 111, 99, 111, 98, 110, 111, 97, 117, 99, 117, 101, 105,
            74, 105, 113, 116, 127, 109, 101, 77, 96, 122, 125, 112, 100, 110, 87, 47, 54, 44, 1, 29,
            2, 14, 14, 64, 48, 22, 14, 15, 3, 21, 56, 7, 15, 18, 20, 29, 13, 35, 78, 30,
            42, 70, 50, 63, 58, 39, 40, 69, 22, 40, 36, 32, 43, 33, 56, 17, 54, 38, 50, 44,
            47, 41, 37, 41, 6, 63, 61, 47, 59, 51, 51, 45, 63, 54, 62, 37, 10, 19, 53, 33,
            203, 231, 201, 208, 203, 221, 240, 238, 205, 202, 206, 236, 195, 211, 214, 202, 230, 248, 215, 208,
            208, 242, 217, 201, 192, 220, 230, 212, 216, 211, 219, 199, 214, 200, 231, 224, 224, 194, 233, 249,
            240, 236, 214, 228, 232, 227, 235, 247, 180, 218, 251, 250, 241, 234, 242, 233, 225, 189, 243, 226,
            247, 244, 247, 250, 159, 133, 156, 170, 155, 157, 158, 136, 140, 128, 153, 162, 147, 149, 150, 128,
            148, 152, 129, 218, 207, 207, 210, 176, 147, 129, 151, 152, 152, 205, 197, 150, 165, 167, 164, 168,
            186, 170, 190, 172, 174, 149, 161, 173, 179, 162, 135, 170, 182, 183, 185, 173, 187, 173, 189, 177,
            242, 133, 177, 189, 163, 178, 187, 165, 79, 69, 120, 71, 66, 96, 92, 72, 76, 3, 112, 14,
            106, 70, 82, 68, 83, 87, 89, 91, 82, 90, 113, 92, 64, 84, 89, 95, 119, 65, 85, 92,
            102, 106, 106, 101, 107, 47, 65, 108, 112, 100, 105, 111, 115, 116, 97, 97, 87, 122, 106, 126,
            119, 113, 73, 110, 119, 119, 98, 116, 101, 114, 102, 99, 15, 15, 37, 8, 28, 8, 5, 3,
            48, 6, 19, 4, 20, 17, 1, 1, 28, 9, 29, 28, 51, 30, 14, 26, 27, 29, 54, 3,
            19, 18, 25, 20, 56, 44, 33, 39, 28, 46, 56, 36, 45, 17, 33, 53, 47, 40, 33, 61,
            42, 52, 43, 44, 44, 58, 127, 105, 98, 125, 21, 41, 38, 56, 39, 32, 216, 206, 206, 192,
            207, 219, 238, 249, 225, 246, 243, 229, 229, 198, 202, 130, 206, 155, 222, 220, 202, 220, 212, 157,
            221, 193, 212, 212, 196, 196, 214, 192, 243, 231, 225, 228, 231, 251, 193, 236, 240, 232, 229, 245,
            202, 238, 233, 236, 238, 206, 246, 234, 235, 239, 236, 242, 224, 231, 245, 245, 182, 248, 230, 241,
            143, 153, 200, 157, 151, 159, 137, 205, 223, 195, 163, 128, 136, 192, 144, 197, 157, 158, 140, 217,
            142, 144, 143, 148, 134, 154, 159, 159, 133, 180, 149, 155, 237, 191, 232, 175, 167, 161, 168, 237,
            178, 172, 179, 168, 178, 174, 171, 171, 250, 172, 177, 173, 182, 255, 181, 185, 242, 144, 177, 191,
            241, 163, 244, 179, 67, 69, 76, 9, 65, 93, 72, 72, 80, 3, 87, 72, 82, 79, 4, 76,
            94, 27, 123, 88, 80, 24, 72, 29, 66, 82, 66, 66, 83, 23, 68, 84, 99, 121, 123, 108,
            98, 99
        };

        /// <summary>
        /// There is one slot per accessor, String0 through String106. Adding an accessor means
        /// growing this array, or its index will throw IndexOutOfRangeException.
        /// </summary>
        internal static string[] Cache = new string[107];

        /// <summary>
        /// The runtime runs this once, before any static member is first used. Decode and the
        /// accessors therefore only ever see unscrambled bytes. Running this loop a second time
        /// would scramble Data again, because XOR with the same value undoes itself.
        /// </summary>
        static VendorStrings()
        {
            // This rewrites Data in place, so the scrambled form is gone after type
            // initialisation. Any other code that writes to Data later changes what the texts
            // decode to, even for texts not yet cached.
            for (int i = 0; i < Data.Length; i++)
            {
                // The position i is an int, and the cast keeps only its low 8 bits. For example,
                // at i = 300 the low byte is 44, and 44 ^ 170 = 134 is the value XORed with the
                // stored byte. The pattern therefore repeats every 256 positions.
                Data[i] = (byte)(Data[i] ^ i ^ 170);
            }
        }

        /// <summary>
        /// The offset and length count bytes, not characters. A text with multi-byte UTF-8
        /// characters decodes to fewer chars than its length. A range that starts or ends inside a
        /// multi-byte sequence yields replacement characters instead of throwing.
        /// </summary>
        private static string Decode(int index, int offset, int length)
        {
            string s = Encoding.UTF8.GetString(Data, offset, length);
            // Storing the text here is what makes later calls skip decoding. A result is cached
            // only when it is non-null, and GetString never returns null.
            Cache[index] = s;
            return s;
        }

        /// <summary>
        /// Every accessor follows the same rule. Its offset equals the previous accessor's offset
        /// plus that accessor's length, so the ranges tile Data with no gaps or overlaps. The first
        /// range starts at 0.
        /// </summary>
        public static string String0() { return Cache[0] ?? Decode(0, 0, 11); }
        public static string String1() { return Cache[1] ?? Decode(1, 11, 9); }
        public static string String2() { return Cache[2] ?? Decode(2, 20, 16); }
        public static string String3() { return Cache[3] ?? Decode(3, 36, 11); }
        public static string String4() { return Cache[4] ?? Decode(4, 47, 17); }
        public static string String5() { return Cache[5] ?? Decode(5, 64, 9); }
        /// <summary>
        /// This range has length zero and starts where the next one begins. It reads no bytes, and
        /// the offset sequence stays continuous through it.
        /// </summary>
        public static string String6() { return Cache[6] ?? Decode(6, 73, 0); }
        public static string String7() { return Cache[7] ?? Decode(7, 73, 19); }
        public static string String8() { return Cache[8] ?? Decode(8, 92, 15); }
        public static string String9() { return Cache[9] ?? Decode(9, 107, 4); }
        public static string String10() { return Cache[10] ?? Decode(10, 111, 4); }
        public static string String11() { return Cache[11] ?? Decode(11, 115, 4); }
        public static string String12() { return Cache[12] ?? Decode(12, 119, 22); }
        public static string String13() { return Cache[13] ?? Decode(13, 141, 8); }
        public static string String14() { return Cache[14] ?? Decode(14, 149, 6); }
        public static string String15() { return Cache[15] ?? Decode(15, 155, 34); }
        public static string String16() { return Cache[16] ?? Decode(16, 189, 6); }
        public static string String17() { return Cache[17] ?? Decode(17, 195, 6); }
        public static string String18() { return Cache[18] ?? Decode(18, 201, 3); }
        public static string String19() { return Cache[19] ?? Decode(19, 204, 3); }
        public static string String20() { return Cache[20] ?? Decode(20, 207, 12); }
        public static string String21() { return Cache[21] ?? Decode(21, 219, 4); }
        public static string String22() { return Cache[22] ?? Decode(22, 223, 9); }
        public static string String23() { return Cache[23] ?? Decode(23, 232, 40); }
        public static string String24() { return Cache[24] ?? Decode(24, 272, 40); }
        public static string String25() { return Cache[25] ?? Decode(25, 312, 19); }
        public static string String26() { return Cache[26] ?? Decode(26, 331, 13); }
        public static string String27() { return Cache[27] ?? Decode(27, 344, 4); }
        public static string String28() { return Cache[28] ?? Decode(28, 348, 4); }
        public static string String29() { return Cache[29] ?? Decode(29, 352, 18); }
        public static string String30() { return Cache[30] ?? Decode(30, 370, 4); }
        public static string String31() { return Cache[31] ?? Decode(31, 374, 13); }
        public static string String32() { return Cache[32] ?? Decode(32, 387, 16); }
        public static string String33() { return Cache[33] ?? Decode(33, 403, 12); }
        public static string String34() { return Cache[34] ?? Decode(34, 415, 12); }
        public static string String35() { return Cache[35] ?? Decode(35, 427, 5); }
        public static string String36() { return Cache[36] ?? Decode(36, 432, 8); }
        public static string String37() { return Cache[37] ?? Decode(37, 440, 3); }
        public static string String38() { return Cache[38] ?? Decode(38, 443, 30); }
        public static string String39() { return Cache[39] ?? Decode(39, 473, 13); }
        public static string String40() { return Cache[40] ?? Decode(40, 486, 15); }
        public static string String41() { return Cache[41] ?? Decode(41, 501, 25); }
        public static string String42() { return Cache[42] ?? Decode(42, 526, 8); }
        public static string String43() { return Cache[43] ?? Decode(43, 534, 8); }
        /// <summary>
        /// This is one of the longer ranges. A wrong length here would spill into the neighbouring
        /// texts rather than fail, because GetString only throws when the range runs past the end
        /// of Data.
        /// </summary>
        public static string String44() { return Cache[44] ?? Decode(44, 542, 117); }
        public static string String45() { return Cache[45] ?? Decode(45, 659, 5); }
        public static string String46() { return Cache[46] ?? Decode(46, 664, 6); }
        public static string String47() { return Cache[47] ?? Decode(47, 670, 3); }
        public static string String48() { return Cache[48] ?? Decode(48, 673, 15); }
        public static string String49() { return Cache[49] ?? Decode(49, 688, 18); }
        public static string String50() { return Cache[50] ?? Decode(50, 706, 14); }
        public static string String51() { return Cache[51] ?? Decode(51, 720, 45); }
        public static string String52() { return Cache[52] ?? Decode(52, 765, 25); }
        public static string String53() { return Cache[53] ?? Decode(53, 790, 49); }
        public static string String54() { return Cache[54] ?? Decode(54, 839, 10); }
        /// <summary>
        /// This is the longest single range. The same tiling rule applies: the next accessor starts
        /// at 849 + 129 = 978.
        /// </summary>
        public static string String55() { return Cache[55] ?? Decode(55, 849, 129); }
        public static string String56() { return Cache[56] ?? Decode(56, 978, 17); }
        public static string String57() { return Cache[57] ?? Decode(57, 995, 22); }
        public static string String58() { return Cache[58] ?? Decode(58, 1017, 42); }
        public static string String59() { return Cache[59] ?? Decode(59, 1059, 23); }
        public static string String60() { return Cache[60] ?? Decode(60, 1082, 2); }
        public static string String61() { return Cache[61] ?? Decode(61, 1084, 16); }
        public static string String62() { return Cache[62] ?? Decode(62, 1100, 8); }
        public static string String63() { return Cache[63] ?? Decode(63, 1108, 5); }
        public static string String64() { return Cache[64] ?? Decode(64, 1113, 7); }
        public static string String65() { return Cache[65] ?? Decode(65, 1120, 15); }
        public static string String66() { return Cache[66] ?? Decode(66, 1135, 13); }
        public static string String67() { return Cache[67] ?? Decode(67, 1148, 18); }
        public static string String68() { return Cache[68] ?? Decode(68, 1166, 10); }
        public static string String69() { return Cache[69] ?? Decode(69, 1176, 14); }
        public static string String70() { return Cache[70] ?? Decode(70, 1190, 17); }
        public static string String71() { return Cache[71] ?? Decode(71, 1207, 7); }
        /// <summary>
        /// The next accessor starts at 1214 + 126 = 1340. Changing this length means shifting every
        /// later offset by the same amount.
        /// </summary>
        public static string String72() { return Cache[72] ?? Decode(72, 1214, 126); }
        public static string String73() { return Cache[73] ?? Decode(73, 1340, 15); }
        public static string String74() { return Cache[74] ?? Decode(74, 1355, 8); }
        public static string String75() { return Cache[75] ?? Decode(75, 1363, 10); }
        public static string String76() { return Cache[76] ?? Decode(76, 1373, 2); }
        public static string String77() { return Cache[77] ?? Decode(77, 1375, 15); }
        public static string String78() { return Cache[78] ?? Decode(78, 1390, 16); }
        public static string String79() { return Cache[79] ?? Decode(79, 1406, 7); }
        public static string String80() { return Cache[80] ?? Decode(80, 1413, 8); }
        public static string String81() { return Cache[81] ?? Decode(81, 1421, 15); }
        public static string String82() { return Cache[82] ?? Decode(82, 1436, 16); }
        public static string String83() { return Cache[83] ?? Decode(83, 1452, 10); }
        public static string String84() { return Cache[84] ?? Decode(84, 1462, 4); }
        public static string String85() { return Cache[85] ?? Decode(85, 1466, 14); }
        public static string String86() { return Cache[86] ?? Decode(86, 1480, 8); }
        public static string String87() { return Cache[87] ?? Decode(87, 1488, 10); }
        public static string String88() { return Cache[88] ?? Decode(88, 1498, 4); }
        public static string String89() { return Cache[89] ?? Decode(89, 1502, 11); }
        public static string String90() { return Cache[90] ?? Decode(90, 1513, 5); }
        public static string String91() { return Cache[91] ?? Decode(91, 1518, 8); }
        public static string String92() { return Cache[92] ?? Decode(92, 1526, 12); }
        public static string String93() { return Cache[93] ?? Decode(93, 1538, 4); }
        public static string String94() { return Cache[94] ?? Decode(94, 1542, 3); }
        public static string String95() { return Cache[95] ?? Decode(95, 1545, 3); }
        public static string String96() { return Cache[96] ?? Decode(96, 1548, 18); }
        public static string String97() { return Cache[97] ?? Decode(97, 1566, 3); }
        public static string String98() { return Cache[98] ?? Decode(98, 1569, 5); }
        public static string String99() { return Cache[99] ?? Decode(99, 1574, 6); }
        public static string String100() { return Cache[100] ?? Decode(100, 1580, 5); }
        public static string String101() { return Cache[101] ?? Decode(101, 1585, 25); }
        public static string String102() { return Cache[102] ?? Decode(102, 1610, 19); }
        public static string String103() { return Cache[103] ?? Decode(103, 1629, 28); }
        public static string String104() { return Cache[104] ?? Decode(104, 1657, 25); }
        public static string String105() { return Cache[105] ?? Decode(105, 1682, 16); }
        /// <summary>
        /// This is the last range: 1698 + 4 = 1702, which must equal Data.Length. If Data grows,
        /// the extra bytes are unreachable. If it shrinks, this call throws
        /// ArgumentOutOfRangeException from GetString.
        /// </summary>
        public static string String106() { return Cache[106] ?? Decode(106, 1698, 4); }
    }
}
