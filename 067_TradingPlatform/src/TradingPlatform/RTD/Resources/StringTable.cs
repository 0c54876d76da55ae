/*
 * Holds a fixed set of text constants as one masked byte array and hands each out through a
 * numbered accessor. The static constructor unmasks the whole array in place once, before any
 * accessor can run. Each accessor then returns its cached string, or on first use decodes its own
 * UTF-8 slice of the array into the cache. Slices are laid end to end in accessor order, so each
 * offset is the previous offset plus the previous length. TableSubscription reads String48 and
 * String49 for cells missing from a snapshot.
 */
using System.Text;
using System.Runtime.InteropServices;

namespace TradingPlatform.RTD.Resources
{
  /// <summary>
  /// The class has only static members, so these layout settings leave no instance fields to
  /// arrange.
  /// </summary>
  [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
  internal class StringTable
  {
    /// <summary>
    /// Filled and unmasked in place by the static constructor; afterwards it holds plain UTF-8
    /// bytes that Decode slices.
    /// </summary>
    internal static byte[] data;
    /// <summary>
    /// One slot per accessor, 74 in all, String0 to String73; a null slot means that string has not
    /// been decoded yet.
    /// </summary>
    internal static string[] cache;
    /// <summary>
    /// Decodes bytes from offset up to offset + length - 1 and stores the result in slot index. The
    /// lengths count bytes, so a slice holding multi-byte UTF-8 characters yields fewer chars than
    /// its length.
    /// </summary>
    private static string Decode(int index, int offset, int length)
    {
      // GetString throws ArgumentOutOfRangeException if offset + length runs past the array, so
      // every slice must lie inside data.
      string local = Encoding.UTF8.GetString(data, offset, length);
      // GetString never returns null, so once stored, the slot makes every later call take the
      // cached branch of the ?? in its accessor.
      cache[index] = local;
      return local;
    }
    public static string String0()
    {
      // Takes the first 20 bytes, positions 0 to 19, so String1 starts at 20 and String2 at 20 +
      // 10 = 30.
      return cache[0] ?? Decode(0, 0, 20);
    }
    public static string String1()
    {
      return cache[1] ?? Decode(1, 20, 10);
    }
    public static string String2()
    {
      return cache[2] ?? Decode(2, 30, 10);
    }
    public static string String3()
    {
      return cache[3] ?? Decode(3, 40, 13);
    }
    public static string String4()
    {
      return cache[4] ?? Decode(4, 53, 13);
    }
    public static string String5()
    {
      return cache[5] ?? Decode(5, 66, 13);
    }
    public static string String6()
    {
      return cache[6] ?? Decode(6, 79, 11);
    }
    public static string String7()
    {
      return cache[7] ?? Decode(7, 90, 11);
    }
    public static string String8()
    {
      return cache[8] ?? Decode(8, 101, 14);
    }
    public static string String9()
    {
      return cache[9] ?? Decode(9, 115, 20);
    }
    public static string String10()
    {
      return cache[10] ?? Decode(10, 135, 5);
    }
    public static string String11()
    {
      // 26 bytes from 140 end at 165, and String12 begins at 166.
      return cache[11] ?? Decode(11, 140, 26);
    }
    public static string String12()
    {
      return cache[12] ?? Decode(12, 166, 3);
    }
    public static string String13()
    {
      return cache[13] ?? Decode(13, 169, 21);
    }
    public static string String14()
    {
      // String14 to String16 are three 3-byte slices covering 190 to 198.
      return cache[14] ?? Decode(14, 190, 3);
    }
    public static string String15()
    {
      return cache[15] ?? Decode(15, 193, 3);
    }
    public static string String16()
    {
      return cache[16] ?? Decode(16, 196, 3);
    }
    public static string String17()
    {
      return cache[17] ?? Decode(17, 199, 7);
    }
    public static string String18()
    {
      return cache[18] ?? Decode(18, 206, 7);
    }
    public static string String19()
    {
      return cache[19] ?? Decode(19, 213, 4);
    }
    public static string String20()
    {
      return cache[20] ?? Decode(20, 217, 4);
    }
    public static string String21()
    {
      return cache[21] ?? Decode(21, 221, 4);
    }
    public static string String22()
    {
      return cache[22] ?? Decode(22, 225, 4);
    }
    public static string String23()
    {
      // Offset 229 follows the run of 4-byte slices String19 to String22, which spans 213 to 228.
      return cache[23] ?? Decode(23, 229, 8);
    }
    public static string String24()
    {
      return cache[24] ?? Decode(24, 237, 12);
    }
    public static string String25()
    {
      return cache[25] ?? Decode(25, 249, 12);
    }
    public static string String26()
    {
      // String26 to String29 are four 6-byte slices from 261 to 284, and String30 to String33 four
      // 5-byte slices from 285 to 304.
      return cache[26] ?? Decode(26, 261, 6);
    }
    public static string String27()
    {
      return cache[27] ?? Decode(27, 267, 6);
    }
    public static string String28()
    {
      return cache[28] ?? Decode(28, 273, 6);
    }
    public static string String29()
    {
      return cache[29] ?? Decode(29, 279, 6);
    }
    public static string String30()
    {
      return cache[30] ?? Decode(30, 285, 5);
    }
    public static string String31()
    {
      return cache[31] ?? Decode(31, 290, 5);
    }
    public static string String32()
    {
      return cache[32] ?? Decode(32, 295, 5);
    }
    public static string String33()
    {
      return cache[33] ?? Decode(33, 300, 5);
    }
    public static string String34()
    {
      return cache[34] ?? Decode(34, 305, 16);
    }
    public static string String35()
    {
      return cache[35] ?? Decode(35, 321, 16);
    }
    public static string String36()
    {
      return cache[36] ?? Decode(36, 337, 9);
    }
    public static string String37()
    {
      return cache[37] ?? Decode(37, 346, 14);
    }
    public static string String38()
    {
      return cache[38] ?? Decode(38, 360, 2);
    }
    public static string String39()
    {
      // 31 bytes starting at 362, which is 360 + 2 from String38.
      return cache[39] ?? Decode(39, 362, 31);
    }
    public static string String40()
    {
      // One of two single-byte slices, with String61. One byte decodes to one char only if it is
      // below 0x80; otherwise GetString yields a replacement character.
      return cache[40] ?? Decode(40, 393, 1);
    }
    public static string String41()
    {
      return cache[41] ?? Decode(41, 394, 24);
    }
    public static string String42()
    {
      return cache[42] ?? Decode(42, 418, 27);
    }
    public static string String43()
    {
      return cache[43] ?? Decode(43, 445, 25);
    }
    public static string String44()
    {
      return cache[44] ?? Decode(44, 470, 24);
    }
    public static string String45()
    {
      return cache[45] ?? Decode(45, 494, 27);
    }
    public static string String46()
    {
      return cache[46] ?? Decode(46, 521, 33);
    }
    public static string String47()
    {
      return cache[47] ?? Decode(47, 554, 7);
    }
    public static string String48()
    {
      // Used by TableSubscription as the value of a cell missing from a snapshot; it is decoded on
      // the first such miss and cached after that.
      return cache[48] ?? Decode(48, 561, 4);
    }
    public static string String49()
    {
      // Paired with String48 as the missing cell's text. TableCellTopic forwards it, because the
      // fallback type is object.
      return cache[49] ?? Decode(49, 565, 3);
    }
    public static string String50()
    {
      // The longest slice, 80 bytes spanning 568 to 647.
      return cache[50] ?? Decode(50, 568, 80);
    }
    public static string String51()
    {
      return cache[51] ?? Decode(51, 648, 44);
    }
    public static string String52()
    {
      return cache[52] ?? Decode(52, 692, 4);
    }
    public static string String53()
    {
      return cache[53] ?? Decode(53, 696, 38);
    }
    public static string String54()
    {
      return cache[54] ?? Decode(54, 734, 2);
    }
    public static string String55()
    {
      return cache[55] ?? Decode(55, 736, 14);
    }
    public static string String56()
    {
      return cache[56] ?? Decode(56, 750, 7);
    }
    public static string String57()
    {
      return cache[57] ?? Decode(57, 757, 11);
    }
    public static string String58()
    {
      return cache[58] ?? Decode(58, 768, 15);
    }
    public static string String59()
    {
      return cache[59] ?? Decode(59, 783, 8);
    }
    public static string String60()
    {
      return cache[60] ?? Decode(60, 791, 10);
    }
    public static string String61()
    {
      return cache[61] ?? Decode(61, 801, 1);
    }
    public static string String62()
    {
      // String61 to String65 are one 1-byte and four 2-byte slices packed from 801 to 809.
      return cache[62] ?? Decode(62, 802, 2);
    }
    public static string String63()
    {
      return cache[63] ?? Decode(63, 804, 2);
    }
    public static string String64()
    {
      return cache[64] ?? Decode(64, 806, 2);
    }
    public static string String65()
    {
      return cache[65] ?? Decode(65, 808, 2);
    }
    public static string String66()
    {
      // 42 bytes from 810, right after the short run that ends at 809.
      return cache[66] ?? Decode(66, 810, 42);
    }
    public static string String67()
    {
      return cache[67] ?? Decode(67, 852, 34);
    }
    public static string String68()
    {
      return cache[68] ?? Decode(68, 886, 37);
    }
    public static string String69()
    {
      return cache[69] ?? Decode(69, 923, 33);
    }
    public static string String70()
    {
      return cache[70] ?? Decode(70, 956, 3);
    }
    public static string String71()
    {
      return cache[71] ?? Decode(71, 959, 10);
    }
    public static string String72()
    {
      return cache[72] ?? Decode(72, 969, 10);
    }
    public static string String73()
    {
      // The last slice ends at byte 1016 (979 + 38 - 1), so data must hold at least 1017 bytes.
      return cache[73] ?? Decode(73, 979, 38);
    }
    /// <summary>
    /// The runtime runs this once, before the first access to any static member, so accessors never
    /// see masked bytes or a null cache.
    /// </summary>
    static StringTable()
    {
      int i;
      // All 74 slots start null, so each string is decoded only when its accessor is first called.
      cache = new string[74];
      data = new byte[]{138, 216, 205, 219, 199, 206, 192, 196, 216, 194, 212, 200, 201, 201, 132, 192, 200, 201, 215, 203, 249, 218, 200, 238, 203, 222, 210, 222, 218, 196, 243, 208, 254, 195, 225, 250, 250, 224, 254, 244, 197, 230, 244, 210, 255, 234, 230, 234, 246, 210, 246, 255, 241, 216, 249, 233, 223, 242, 226, 250, 243, 227, 208, 244, 158, 138, 175, 140, 154, 163, 137, 155, 135, 143, 210, 165, 135, 147, 133, 162, 159, 143, 185, 154, 157, 144, 137, 147, 134, 128, 162, 144, 152, 147, 155, 152, 139, 185, 186, 168, 183, 136, 169, 185, 131, 160, 163, 174, 179, 169, 176, 140, 180, 189, 183, 158, 187, 171, 152, 188, 166, 178, 150, 163, 185, 186, 128, 180, 72, 71, 77, 106, 75, 67, 64, 121, 75, 78, 69, 83, 117, 94, 73, 71, 85, 87, 113, 93, 30, 72, 93, 78, 18, 93, 95, 69, 22, 68, 68, 80, 105, 98, 110, 96, 107, 107, 78, 100, 102, 81, 84, 69, 38, 110, 119, 37, 124, 116, 106, 123, 119, 123, 120, 120, 124, 51, 118, 126, 100, 55, 85, 102, 1, 39, 7, 30, 60, 7, 3, 47, 11, 7, 51, 8, 28, 2, 37, 22, 17, 40, 17, 3, 27, 51, 29, 14, 6, 60, 0, 20, 24, 63, 29, 18, 34, 29, 45, 46, 47, 3, 45, 62, 54, 16, 41, 59, 35, 11, 37, 54, 46, 31, 57, 45, 59, 11, 53, 48, 55, 28, 32, 52, 56, 30, 58, 33, 207, 217, 205, 218, 218, 249, 195, 193, 215, 206, 197, 245, 212, 198, 192, 192, 201, 232, 200, 203, 219, 222, 216, 254, 218, 210, 222, 214, 211, 227, 221, 214, 225, 248, 204, 236, 226, 251, 237, 202, 227, 238, 237, 224, 210, 239, 225, 241, 251, 200, 232, 235, 251, 254, 248, 205, 247, 225, 243, 244, 248, 227, 245, 242, 143, 168, 128, 136, 128, 136, 137, 189, 135, 145, 131, 132, 136, 147, 133, 130, 159, 171, 138, 156, 136, 188, 144, 146, 129, 150, 160, 131, 147, 129, 167, 144, 190, 191, 164, 172, 163, 170, 162, 185, 139, 149, 131, 160, 168, 231, 170, 170, 174, 251, 190, 176, 176, 187, 252, 174, 162, 182, 179, 184, 176, 190, 177, 177, 10, 95, 71, 89, 71, 76, 22, 13, 5, 4, 105, 79, 69, 72, 86, 87, 95, 88, 76, 25, 119, 81, 88, 88, 74, 19, 70, 80, 90, 66, 81, 15, 42, 44, 73, 106, 109, 96, 121, 99, 118, 74, 100, 33, 113, 102, 119, 37, 116, 116, 108, 57, 109, 111, 121, 126, 123, 117, 121, 116, 114, 69, 64, 81, 80, 75, 33, 7, 13, 0, 30, 31, 7, 0, 20, 65, 22, 21, 11, 19, 19, 31, 29, 11, 55, 27, 46, 41, 54, 73, 80, 56, 24, 20, 27, 7, 56, 46, 43, 61, 110, 61, 35, 58, 98, 42, 46, 37, 35, 63, 22, 17, 30, 97, 120, 16, 48, 60, 51, 47, 32, 54, 51, 37, 118, 52, 59, 57, 223, 198, 198, 137, 199, 193, 200, 200, 218, 224, 193, 207, 134, 201, 203, 209, 154, 221, 209, 215, 218, 159, 207, 205, 215, 208, 217, 215, 223, 210, 208, 149, 233, 228, 229, 228, 239, 225, 232, 183, 162, 164, 193, 204, 214, 168, 199, 212, 221, 213, 237, 245, 242, 209, 179, 220, 211, 179, 246, 244, 225, 183, 231, 236, 135, 137, 135, 133, 157, 207, 155, 132, 150, 139, 192, 146, 150, 130, 135, 140, 156, 146, 157, 157, 222, 182, 152, 221, 151, 139, 153, 130, 130, 132, 218, 213, 154, 167, 173, 168, 189, 170, 236, 190, 178, 166, 163, 168, 160, 190, 228, 134, 181, 181, 182, 188, 189, 171, 181, 178, 188, 157, 177, 188, 179, 247, 164, 180, 88, 74, 69, 76, 90, 74, 94, 3, 97, 66, 78, 1, 72, 72, 80, 5, 92, 82, 86, 93, 30, 92, 83, 83, 92, 86, 83, 69, 95, 88, 90, 21, 104, 114, 40, 122, 126, 106, 111, 100, 100, 106, 101, 101, 38, 105, 101, 104, 127, 33, 56, 62, 80, 126, 113, 120, 81, 114, 126, 49, 120, 120, 96, 53, 12, 2, 6, 13, 78, 14, 15, 14, 13, 22, 14, 21, 70, 5, 29, 69, 9, 11, 29, 26, 23, 25, 21, 24, 22, 83, 57, 53, 76, 87, 61, 17, 9, 36, 38, 39, 43, 44, 56, 36, 45, 45, 14, 32, 43, 34, 6, 36, 54, 58, 54, 58, 59, 17, 57, 41, 38, 58, 62, 54, 2, 46, 36, 48, 235, 200, 203, 198, 219, 193, 216, 238, 215, 209, 210, 196, 200, 196, 221, 236, 201, 247, 215, 218, 213, 218, 216, 254, 199, 192, 196, 222, 219, 249, 213, 216, 239, 176, 164, 169, 181, 175, 247, 173, 162, 254, 222, 169, 185, 187, 233, 240, 246, 239, 241, 233, 242, 246, 249, 239, 172, 187, 204, 245, 189, 190, 189, 189, 213, 215, 138, 136, 157, 138, 188, 136, 144, 138, 143, 133, 216, 207, 184, 161, 209, 210, 209, 221, 189, 158, 146, 221, 156, 156, 132, 209, 132, 146, 151, 154, 173, 165, 161, 179, 171, 239, 191, 189, 167, 160, 169, 167, 175, 162, 160, 229, 138, 190, 170, 176, 177, 187, 159, 188, 188, 243, 190, 190, 162, 247, 178, 188, 68, 79, 8, 90, 94, 74, 79, 68, 68, 74, 69, 69, 6, 111, 77, 86, 78, 84, 74, 64, 106, 70, 76, 88, 8, 19, 23, 114, 87, 89, 20, 91, 101, 127, 40, 123, 107, 108, 99, 106, 108, 106, 122, 100, 38, 116, 116, 96, 121, 114, 126, 112, 123, 123, 60, 79, 115, 125, 119, 116, 44, 55, 51, 120, 31, 7, 28, 0, 30, 3, 5, 8, 16, 1, 1, 18, 3, 55, 1, 23, 19, 20, 28, 58, 31, 17, 92, 19, 29, 7, 80, 23, 31, 25, 16, 85, 57, 50, 37, 43, 33, 35, 108, 47, 59, 99, 51, 49, 35, 36, 45, 35, 51, 62, 60, 121, 23, 27, 102, 125, 117};
      // Each byte is XORed with its position and with 170, and XOR undoes itself. The cast to byte
      // keeps the low eight bits, so the mask repeats every 256 positions. At position 1 the mask
      // is 1 ^ 170 = 171, and at 257 the low byte of 257 ^ 170 is also 171.
      for (i = 0; i < data.Length; i++)
        data[i] = (byte)(data[i] ^ (uint) i ^ 170U);
    }
  }
}
