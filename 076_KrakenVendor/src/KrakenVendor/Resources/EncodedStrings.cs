/*
 * Keeps a fixed table of masked UTF-8 bytes plus a 64-slot string cache, and serves each string
 * through a numbered accessor. The static constructor first builds the cache and then unmasks the
 * byte table in place, so any accessor call already sees plain bytes. On its first call, an
 * accessor decodes its own fixed byte range into text. It stores that text in the matching cache
 * slot, and later calls return the stored string. The ranges lie end to end, from offset 0 to 695,
 * which is exactly the table's length.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace KrakenVendor.Resources
{
  [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
  internal class EncodedStrings
  {
    /// <summary>
    /// Shared byte table that every accessor slices. After the static constructor runs, it holds
    /// plain UTF-8 bytes. A range's length therefore counts bytes, not characters, so a multi-byte
    /// character uses more than one position.
    /// </summary>
    internal static byte[] data;
    /// <summary>
    /// One slot per accessor, indexed by the accessor's number. A slot stays null until that string
    /// is first decoded.
    /// </summary>
    internal static string[] cache;
    /// <summary>
    /// Turns the byte range [offset, offset + length) of the unmasked table into a string. It
    /// stores the result at cache[index] before returning it, and the accessors' ?? check relies on
    /// that slot to skip decoding next time. Two callers racing on first use may each decode, but
    /// they store equal strings. Every offset and length passed in must stay inside the table's 695
    /// bytes, or GetString throws.
    /// </summary>
    private static string Decode(int index, int offset, int length)
    {
      string string1 = Encoding.UTF8.GetString(EncodedStrings.data, offset, length);
      EncodedStrings.cache[index] = string1;
      return string1;
    }

    /// <summary>
    /// Each accessor pairs a cache index with a byte range. Here, index 0 covers bytes 0 to 10, and
    /// the next range starts where this one ends (0 + 11 = 11). The index must equal the accessor's
    /// number, or two accessors would share a slot and return each other's text.
    /// </summary>
    public static string String0() => EncodedStrings.cache[0] ?? EncodedStrings.Decode(0, 0, 11);

    public static string String1() => EncodedStrings.cache[1] ?? EncodedStrings.Decode(1, 11, 9);

    public static string String2() => EncodedStrings.cache[2] ?? EncodedStrings.Decode(2, 20, 16);

    public static string String3() => EncodedStrings.cache[3] ?? EncodedStrings.Decode(3, 36, 11);

    public static string String4() => EncodedStrings.cache[4] ?? EncodedStrings.Decode(4, 47, 17);

    public static string String5() => EncodedStrings.cache[5] ?? EncodedStrings.Decode(5, 64, 6);

    public static string String6() => EncodedStrings.cache[6] ?? EncodedStrings.Decode(6, 70, 22);

    public static string String7() => EncodedStrings.cache[7] ?? EncodedStrings.Decode(7, 92, 44);

    public static string String8() => EncodedStrings.cache[8] ?? EncodedStrings.Decode(8, 136, 19);

    /// <summary>
    /// This range is the longest at 101 bytes. It spans positions 155 to 255, ending just before
    /// offset 256, where the next two ranges begin.
    /// </summary>
    public static string String9() => EncodedStrings.cache[9] ?? EncodedStrings.Decode(9, 155, 101);

    public static string String10() => EncodedStrings.cache[10] ?? EncodedStrings.Decode(10, 256, 0);

    public static string String11() => EncodedStrings.cache[11] ?? EncodedStrings.Decode(11, 256, 13);

    public static string String12() => EncodedStrings.cache[12] ?? EncodedStrings.Decode(12, 269, 23);

    public static string String13() => EncodedStrings.cache[13] ?? EncodedStrings.Decode(13, 292, 1);

    public static string String14() => EncodedStrings.cache[14] ?? EncodedStrings.Decode(14, 293, 8);

    public static string String15() => EncodedStrings.cache[15] ?? EncodedStrings.Decode(15, 301, 2);

    public static string String16() => EncodedStrings.cache[16] ?? EncodedStrings.Decode(16, 303, 4);

    public static string String17() => EncodedStrings.cache[17] ?? EncodedStrings.Decode(17, 307, 4);

    public static string String18() => EncodedStrings.cache[18] ?? EncodedStrings.Decode(18, 311, 4);

    public static string String19() => EncodedStrings.cache[19] ?? EncodedStrings.Decode(19, 315, 16);

    public static string String20() => EncodedStrings.cache[20] ?? EncodedStrings.Decode(20, 331, 11);

    public static string String21() => EncodedStrings.cache[21] ?? EncodedStrings.Decode(21, 342, 11);

    public static string String22() => EncodedStrings.cache[22] ?? EncodedStrings.Decode(22, 353, 19);

    public static string String23() => EncodedStrings.cache[23] ?? EncodedStrings.Decode(23, 372, 12);

    public static string String24() => EncodedStrings.cache[24] ?? EncodedStrings.Decode(24, 384, 1);

    public static string String25() => EncodedStrings.cache[25] ?? EncodedStrings.Decode(25, 385, 13);

    public static string String26() => EncodedStrings.cache[26] ?? EncodedStrings.Decode(26, 398, 8);

    public static string String27() => EncodedStrings.cache[27] ?? EncodedStrings.Decode(27, 406, 9);

    public static string String28() => EncodedStrings.cache[28] ?? EncodedStrings.Decode(28, 415, 3);

    public static string String29() => EncodedStrings.cache[29] ?? EncodedStrings.Decode(29, 418, 14);

    /// <summary>
    /// Offsets keep chaining from the previous range, so 418 + 14 gives this range's start of 432.
    /// Changing one length shifts every later offset by the same amount.
    /// </summary>
    public static string String30() => EncodedStrings.cache[30] ?? EncodedStrings.Decode(30, 432, 15);

    public static string String31() => EncodedStrings.cache[31] ?? EncodedStrings.Decode(31, 447, 1);

    public static string String32() => EncodedStrings.cache[32] ?? EncodedStrings.Decode(32, 448, 15);

    public static string String33() => EncodedStrings.cache[33] ?? EncodedStrings.Decode(33, 463, 6);

    public static string String34() => EncodedStrings.cache[34] ?? EncodedStrings.Decode(34, 469, 10);

    public static string String35() => EncodedStrings.cache[35] ?? EncodedStrings.Decode(35, 479, 10);

    public static string String36() => EncodedStrings.cache[36] ?? EncodedStrings.Decode(36, 489, 10);

    public static string String37() => EncodedStrings.cache[37] ?? EncodedStrings.Decode(37, 499, 11);

    public static string String38() => EncodedStrings.cache[38] ?? EncodedStrings.Decode(38, 510, 7);

    public static string String39() => EncodedStrings.cache[39] ?? EncodedStrings.Decode(39, 517, 12);

    public static string String40() => EncodedStrings.cache[40] ?? EncodedStrings.Decode(40, 529, 7);

    public static string String41() => EncodedStrings.cache[41] ?? EncodedStrings.Decode(41, 536, 12);

    public static string String42() => EncodedStrings.cache[42] ?? EncodedStrings.Decode(42, 548, 12);

    public static string String43() => EncodedStrings.cache[43] ?? EncodedStrings.Decode(43, 560, 1);

    public static string String44() => EncodedStrings.cache[44] ?? EncodedStrings.Decode(44, 561, 8);

    public static string String45() => EncodedStrings.cache[45] ?? EncodedStrings.Decode(45, 569, 4);

    public static string String46() => EncodedStrings.cache[46] ?? EncodedStrings.Decode(46, 573, 4);

    public static string String47() => EncodedStrings.cache[47] ?? EncodedStrings.Decode(47, 577, 4);

    /// <summary>
    /// Accessors 48 to 57 each read a single byte, at positions 581 to 590 in turn. Each is a
    /// one-byte UTF-8 sequence, so each decodes to one character.
    /// </summary>
    public static string String48() => EncodedStrings.cache[48] ?? EncodedStrings.Decode(48, 581, 1);

    public static string String49() => EncodedStrings.cache[49] ?? EncodedStrings.Decode(49, 582, 1);

    public static string String50() => EncodedStrings.cache[50] ?? EncodedStrings.Decode(50, 583, 1);

    public static string String51() => EncodedStrings.cache[51] ?? EncodedStrings.Decode(51, 584, 1);

    public static string String52() => EncodedStrings.cache[52] ?? EncodedStrings.Decode(52, 585, 1);

    public static string String53() => EncodedStrings.cache[53] ?? EncodedStrings.Decode(53, 586, 1);

    public static string String54() => EncodedStrings.cache[54] ?? EncodedStrings.Decode(54, 587, 1);

    public static string String55() => EncodedStrings.cache[55] ?? EncodedStrings.Decode(55, 588, 1);

    public static string String56() => EncodedStrings.cache[56] ?? EncodedStrings.Decode(56, 589, 1);

    public static string String57() => EncodedStrings.cache[57] ?? EncodedStrings.Decode(57, 590, 1);

    /// <summary>
    /// Two consecutive 40-byte ranges follow, covering positions 591 to 630 and 631 to 670.
    /// </summary>
    public static string String58() => EncodedStrings.cache[58] ?? EncodedStrings.Decode(58, 591, 40);

    public static string String59() => EncodedStrings.cache[59] ?? EncodedStrings.Decode(59, 631, 40);

    public static string String60() => EncodedStrings.cache[60] ?? EncodedStrings.Decode(60, 671, 10);

    public static string String61() => EncodedStrings.cache[61] ?? EncodedStrings.Decode(61, 681, 6);

    public static string String62() => EncodedStrings.cache[62] ?? EncodedStrings.Decode(62, 687, 5);

    /// <summary>
    /// The last range, 692 to 694, ends at position 695, which equals the table's length. New text
    /// must be appended to the table with offset 695 and a larger cache.
    /// </summary>
    public static string String63() => EncodedStrings.cache[63] ?? EncodedStrings.Decode(63, 692, 3);

    static EncodedStrings()
    {
      // The 64 slots match accessors String0 to String63. Adding an accessor with index 64 would
      // throw IndexOutOfRangeException unless this size grows.
      EncodedStrings.cache = new string[64];
      EncodedStrings.data = new byte[]
      {
        249, 223, 201, 219, 218, 202, 222, 131, 199, 219, 197, 226, 201, 201, 208, 196,
        211, 213, 221, 203, 234, 205, 221, 217, 219, 221, 215, 225, 218, 214, 192, 211,
        229, 249, 229, 167, 221, 251, 237, 255, 246, 230, 242, 175, 226, 235, 232, 214,
        255, 233, 241, 245, 241, 248, 208, 242, 245, 244, 245, 227, 184, 243, 248, 249,
        161, 153, 137, 130, 139, 129, 132, 153, 150, 147, 147, 219, 201, 200, 133, 149,
        147, 213, 147, 139, 159, 148, 153, 147, 220, 144, 159, 156, 187, 150, 134, 158,
        175, 191, 232, 173, 175, 187, 173, 237, 161, 172, 174, 175, 163, 164, 176, 172,
        181, 181, 246, 249, 138, 173, 189, 185, 187, 189, 183, 241, 181, 184, 185, 188,
        68, 76, 8, 90, 65, 64, 66, 3, 108, 70, 84, 86, 73, 85, 79, 5,
        79, 85, 89, 79, 95, 86, 80, 92, 80, 95, 85, 114, 12, 107, 115, 92,
        126, 103, 105, 107, 35, 93, 121, 99, 108, 102, 114, 93, 100, 114, 109, 105,
        126, 104, 68, 43, 125, 71, 41, 95, 92, 95, 64, 77, 38, 75, 119, 121,
        3, 14, 6, 29, 50, 27, 9, 31, 15, 10, 14, 0, 10, 59, 0, 0,
        12, 30, 20, 22, 14, 18, 25, 19, 6, 47, 52, 16, 2, 22, 56, 20,
        51, 46, 58, 21, 5, 61, 45, 38, 39, 45, 22, 36, 40, 35, 43, 55,
        6, 16, 42, 56, 53, 58, 50, 11, 55, 61, 52, 62, 36, 121, 55, 38,
        235, 199, 196, 198, 217, 143, 216, 223, 195, 199, 201, 207, 193, 230, 200, 201,
        213, 204, 152, 213, 215, 206, 201, 212, 214, 210, 196, 216, 217, 217, 148, 197,
        248, 226, 235, 236, 191, 202, 244, 238, 234, 226, 238, 230, 227, 169, 224, 209,
        243, 248, 243, 205, 247, 242, 249, 189, 228, 224, 176, 178, 164, 167, 186, 193,
        152, 138, 140, 128, 128, 136, 204, 132, 140, 133, 143, 172, 135, 149, 131, 140,
        148, 219, 155, 152, 146, 147, 177, 156, 128, 148, 153, 159, 214, 132, 128, 154,
        186, 141, 173, 172, 238, 185, 163, 161, 183, 174, 165, 225, 165, 178, 182, 183,
        191, 181, 187, 160, 146, 186, 170, 184, 160, 178, 183, 180, 246, 181, 161, 172,
        6, 103, 77, 95, 75, 93, 77, 74, 71, 3, 83, 68, 74, 75, 7, 29,
        10, 21, 126, 92, 91, 76, 31, 5, 2, 29, 118, 84, 83, 68, 107, 21,
        48, 43, 43, 48, 62, 33, 74, 104, 103, 112, 32, 108, 103, 108, 97, 119,
        57, 34, 40, 55, 88, 122, 121, 110, 50, 126, 113, 122, 115, 101, 75, 46,
        56, 14, 27, 28, 2, 27, 76, 4, 17, 67, 5, 12, 22, 19, 29, 36,
        9, 8, 29, 13, 13, 62, 15, 14, 23, 7, 32, 16, 31, 5, 7, 58,
        2, 7, 11, 118, 62, 46, 37, 63, 127, 101, 41, 47, 50, 34, 54, 51,
        59, 55, 101, 29, 59, 47, 40, 53, 109, 35, 49, 56, 36, 106, 114, 54,
        197, 222, 198, 221, 147, 251, 222, 204, 198, 198, 211, 158, 214, 198, 205, 215,
        135, 157, 203, 208, 208, 220, 217, 128, 225, 195, 194, 212, 215, 211, 139, 197,
        235, 226, 250, 180, 218, 230, 239, 230, 231, 241, 191, 241, 231, 238, 246, 184,
        181, 180, 232, 236, 252, 243, 245, 254, 189, 241, 249, 245, 229, 246, 231, 254,
        153, 135, 137, 154, 154, 142, 142, 142, 148, 147, 148, 141, 142, 136, 137, 208,
        201, 202, 205, 202, 205, 189, 203, 196, 203, 196, 177, 201, 183, 198, 176, 180,
        253, 254, 140, 255, 250, 246, 244, 248, 251, 251, 134, 243, 135, 130, 135, 243,
        227, 159, 232, 239, 156, 157, 233, 232, 226, 227, 228, 229, 148, 226, 228, 228,
        107, 28, 16, 24, 111, 108, 105, 108, 16, 98, 21, 18, 22, 19, 101, 99,
        13, 11, 126, 1, 13, 8, 14, 11, 2, 113, 7, 6, 3, 118, 12, 94,
        120, 106, 99, 108, 96, 33, 127, 123, 101, 91, 66, 85, 83, 84, 64, 72,
        87, 82, 92, 70, 62, 50, 60
      };
      // Unmasks every byte by XOR with the low eight bits of its position and with 170. Because
      // (byte)index wraps at 256, position 300 is XORed with 44 ^ 170. XOR undoes itself, so
      // running this loop a second time would restore the masked form. It must therefore run
      // exactly once, which the static constructor ensures, and only before any Decode call.
      for (int index = 0; index < EncodedStrings.data.Length; ++index)
        EncodedStrings.data[index] = (byte) ((uint) EncodedStrings.data[index] ^ (uint) (byte) index ^ 170U);
    }
  }
}
