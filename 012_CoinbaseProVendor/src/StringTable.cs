/*
 * Holds 43 UTF-8 strings packed back to back in one byte array and hands each one out through its
 * own numbered accessor. The static constructor allocates the cache and restores the bytes in
 * place before any accessor can run. On first use an accessor decodes the slice at its fixed
 * offset and length and stores the result; later calls return the cached string. Callers such as
 * the level 2 converter take JSON keys and values from here by accessor number.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace CoinbaseProVendor
{
    [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
    class StringTable
    {
        /// <summary>
        /// Packed string bytes, usable only after the static constructor's in-place pass. Each
        /// accessor's offset plus length must stay within the array, or Encoding.GetString throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        internal static byte[] data;
        /// <summary>
        /// One slot per accessor, indexed by the accessor's number; a null slot means the string
        /// has not been decoded yet.
        /// </summary>
        internal static string[] cache;

        /// <summary>
        /// Decodes one slice and records it under index so later calls skip decoding. A length of
        /// zero yields an empty string, which is non-null and so is cached too. There is no lock:
        /// two threads that reach the same empty slot at once both decode the same bytes and store
        /// equal strings.
        /// </summary>
        private static string Decode(int index, int offset, int length)
        {
            string value = Encoding.UTF8.GetString(data, offset, length);
            cache[index] = value;
            return value;
        }

        public static string String0()
        {
            // Every slice starts where the previous one ended, so String0 spans bytes 0 to 10 and
            // String1 starts at 11. Inserting or resizing a string shifts every later offset.
            return cache[0] ?? Decode(0, 0, 11);
        }

        public static string String1()
        {
            return cache[1] ?? Decode(1, 11, 9);
        }

        public static string String2()
        {
            return cache[2] ?? Decode(2, 20, 16);
        }

        public static string String3()
        {
            return cache[3] ?? Decode(3, 36, 11);
        }

        public static string String4()
        {
            return cache[4] ?? Decode(4, 47, 17);
        }

        public static string String5()
        {
            // Zero length at offset 64 decodes to an empty string and takes no bytes, so String6
            // also starts at 64.
            return cache[5] ?? Decode(5, 64, 0);
        }

        public static string String6()
        {
            return cache[6] ?? Decode(6, 64, 13);
        }

        public static string String7()
        {
            return cache[7] ?? Decode(7, 77, 13);
        }

        public static string String8()
        {
            return cache[8] ?? Decode(8, 90, 4);
        }

        public static string String9()
        {
            return cache[9] ?? Decode(9, 94, 3);
        }

        public static string String10()
        {
            return cache[10] ?? Decode(10, 97, 4);
        }

        public static string String11()
        {
            return cache[11] ?? Decode(11, 101, 30);
        }

        public static string String12()
        {
            return cache[12] ?? Decode(12, 131, 10);
        }

        public static string String13()
        {
            return cache[13] ?? Decode(13, 141, 17);
        }

        public static string String14()
        {
            return cache[14] ?? Decode(14, 158, 20);
        }

        public static string String15()
        {
            return cache[15] ?? Decode(15, 178, 9);
        }

        public static string String16()
        {
            return cache[16] ?? Decode(16, 187, 11);
        }

        public static string String17()
        {
            return cache[17] ?? Decode(17, 198, 10);
        }

        public static string String18()
        {
            return cache[18] ?? Decode(18, 208, 15);
        }

        public static string String19()
        {
            return cache[19] ?? Decode(19, 223, 1);
        }

        public static string String20()
        {
            return cache[20] ?? Decode(20, 224, 5);
        }

        public static string String21()
        {
            return cache[21] ?? Decode(21, 229, 13);
        }

        public static string String22()
        {
            return cache[22] ?? Decode(22, 242, 6);
        }

        public static string String23()
        {
            return cache[23] ?? Decode(23, 248, 8);
        }

        public static string String24()
        {
            return cache[24] ?? Decode(24, 256, 7);
        }

        public static string String25()
        {
            return cache[25] ?? Decode(25, 263, 8);
        }

        public static string String26()
        {
            return cache[26] ?? Decode(26, 271, 7);
        }

        public static string String27()
        {
            return cache[27] ?? Decode(27, 278, 28);
        }

        public static string String28()
        {
            return cache[28] ?? Decode(28, 306, 19);
        }

        public static string String29()
        {
            // This is the longest slice at 108 bytes. It ends at byte 432, just before String30
            // begins at 433.
            return cache[29] ?? Decode(29, 325, 108);
        }

        public static string String30()
        {
            return cache[30] ?? Decode(30, 433, 4);
        }

        public static string String31()
        {
            return cache[31] ?? Decode(31, 437, 4);
        }

        public static string String32()
        {
            return cache[32] ?? Decode(32, 441, 3);
        }

        public static string String33()
        {
            return cache[33] ?? Decode(33, 444, 3);
        }

        public static string String34()
        {
            return cache[34] ?? Decode(34, 447, 1);
        }

        public static string String35()
        {
            return cache[35] ?? Decode(35, 448, 10);
        }

        public static string String36()
        {
            return cache[36] ?? Decode(36, 458, 10);
        }

        public static string String37()
        {
            return cache[37] ?? Decode(37, 468, 4);
        }

        public static string String38()
        {
            return cache[38] ?? Decode(38, 472, 4);
        }

        public static string String39()
        {
            return cache[39] ?? Decode(39, 476, 7);
        }

        public static string String40()
        {
            return cache[40] ?? Decode(40, 483, 40);
        }

        public static string String41()
        {
            return cache[41] ?? Decode(41, 523, 40);
        }

        public static string String42()
        {
            // Last slice, ending at byte 585, so the array must hold at least 586 bytes.
            return cache[42] ?? Decode(42, 563, 23);
        }

        /// <summary>
        /// The runtime runs this once, before the first access to any static member, so accessors
        /// always see the allocated cache and the restored bytes.
        /// </summary>
        static StringTable()
        {
            // Sized at 43 slots for String0 through String42. A new accessor needs a larger array,
            // or its index throws IndexOutOfRangeException.
            cache = new string[43];
            data = new byte[] { 249, 223, 201, 219, 218, 202, 222, 131, 199, 219, 197, 226, 201, 201, 208, 196, 211, 213, 221, 203, 234, 205, 221, 217, 219, 221, 215, 225, 218, 214, 192, 211, 229, 249, 229, 167, 221, 251, 237, 255, 246, 230, 242, 175, 226, 235, 232, 214, 255, 233, 241, 245, 241, 248, 208, 242, 245, 244, 245, 227, 184, 243, 248, 249, 191, 133, 131, 135, 129, 152, 130, 205, 135, 145, 146, 142, 148, 166, 136, 137, 149, 140, 216, 141, 140, 158, 152, 148, 156, 148, 208, 135, 133, 215, 150, 128, 179, 184, 173, 165, 162, 184, 191, 190, 248, 236, 239, 182, 181, 234, 162, 160, 191, 191, 246, 169, 172, 176, 242, 190, 189, 186, 190, 179, 183, 164, 177, 251, 73, 68, 69, 124, 93, 74, 94, 0, 99, 68, 69, 79, 82, 100, 75, 76, 84, 89, 89, 74, 91, 111, 78, 82, 113, 95, 89, 84, 88, 67, 85, 69, 99, 37, 120, 123, 97, 33, 111, 98, 107, 109, 98, 96, 117, 98, 42, 102, 117, 118, 55, 105, 108, 112, 120, 104, 113, 103, 99, 62, 117, 98, 102, 103, 15, 5, 11, 0, 11, 28, 67, 29, 16, 12, 4, 20, 5, 19, 23, 74, 85, 24, 25, 23, 26, 19, 25, 14, 77, 0, 4, 16, 4, 3, 73, 6, 108, 46, 38, 45, 115, 105, 43, 63, 35, 45, 53, 45, 39, 53, 45, 49, 35, 102, 52, 48, 51, 54, 40, 96, 116, 49, 53, 55, 57, 37, 49, 104, 140, 202, 206, 221, 203, 221, 145, 130, 214, 209, 193, 197, 195, 212, 155, 138, 206, 210, 219, 210, 219, 205, 212, 201, 198, 195, 195, 139, 153, 152, 213, 197, 227, 165, 248, 251, 225, 161, 239, 226, 235, 237, 226, 224, 245, 226, 170, 230, 245, 246, 214, 252, 234, 232, 243, 239, 249, 179, 229, 255, 247, 225, 245, 252, 134, 138, 138, 133, 139, 172, 214, 177, 165, 138, 148, 141, 135, 133, 201, 183, 143, 149, 150, 156, 140, 163, 158, 136, 155, 159, 148, 130, 170, 197, 151, 173, 255, 137, 134, 133, 158, 147, 252, 145, 161, 175, 169, 164, 168, 179, 152, 177, 191, 169, 181, 176, 176, 190, 176, 129, 182, 182, 166, 180, 186, 184, 164, 184, 79, 69, 92, 117, 106, 78, 88, 76, 110, 66, 89, 68, 84, 123, 103, 74, 83, 85, 90, 88, 77, 90, 108, 79, 93, 101, 85, 95, 82, 88, 70, 105, 73, 100, 97, 103, 108, 110, 127, 104, 84, 102, 110, 101, 105, 117, 42, 102, 105, 79, 113, 122, 117, 75, 117, 112, 119, 113, 121, 117, 119, 100, 127, 74, 41, 4, 1, 7, 12, 14, 31, 8, 88, 67, 16, 19, 9, 3, 17, 6, 14, 36, 17, 29, 31, 12, 23, 14, 16, 26, 20, 2, 21, 31, 21, 27, 45, 46, 59, 124, 125, 126, 121, 126, 113, 1, 119, 120, 127, 112, 5, 125, 27, 106, 28, 24, 105, 106, 24, 107, 102, 106, 104, 100, 111, 111, 18, 103, 235, 238, 235, 159, 151, 235, 156, 155, 224, 225, 149, 148, 150, 151, 144, 145, 248, 142, 136, 136, 255, 136, 132, 140, 243, 240, 245, 240, 132, 246, 129, 134, 186, 191, 201, 207, 185, 191, 202, 181, 177, 180, 178, 183, 182, 197, 179, 178, 175, 218, 160, 216, 242, 243, 243, 234, 178, 255, 249, 224, 227, 254, 240, 244, 158, 130, 135, 135, 206, 159, 158, 132, 129, 134 };
            // Each byte is XORed with its own index and with 170. The cast keeps only the low 8
            // bits, so the effective mask is (k & 255) ^ 170: for k = 300 the low byte is 44 and
            // the mask is 44 ^ 170 = 134. Because XOR undoes itself, the pass must run exactly
            // once; a second pass would bring back the bytes as written in the literal.
            for (int k = 0; k < data.Length; k++)
            {
                data[k] = (byte)(data[k] ^ k ^ 170);
            }
        }
    }
}
