/*
 * Holds a byte table and hands out strings from it by index. Before any member is used, the static
 * constructor rewrites the whole byte array once, in place. Each StringN accessor returns its
 * cached string if there is one. Otherwise it calls Decode, which reads a fixed byte slice as
 * UTF-8 and stores the result in CachedStrings, so later calls skip the work.
 */
namespace Text;

using System.Runtime.InteropServices;
using System.Text;

[StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
internal partial class StringTable
{
    /// <summary>
    /// The stored bytes are not usable text until the static constructor has rewritten them. The
    /// accessors' slices lie back to back: each offset is the previous offset plus the previous
    /// length, running from 0 up to 604 + 4 = 608.
    /// </summary>
    static internal byte[] EncodedBytes = new byte[]
    {
        251,222,199,221,203,226,201,201,203,194,200,213,210,215,215,159,149,148,217,201,206,145,205,200,221,199,213,220,211,211
,221,212,164,232,231,228,192,234,248,250,237,241,235,161,243,233,229,243,251,242,244,248,252,243,249,222,253,253,254,244
,245,227,253,250,132,172,154,134,155,159,155,128,139,135,181,146,131,149,138,132,151,158,216,154,159,145,219,137,210,145
,149,209,147,154,132,129,179,155,169,186,189,184,163,191,166,227,163,160,168,224,176,229,184,190,248,188,179,175,168,164
,133,190,185,181,246,180,181,187,13,95,8,75,75,15,73,64,82,87,89,101,99,97,101,112,118,111,103,106,118,112,107,98,97,103,98
,120,125,114,103,106,73,68,93,71,90,79,88,100,97,104,84,104,107,98,65,100,105,111,125,107,112,63,79,105,115,125,116,112,100
,115,52,65,3,6,13,70,8,26,24,24,16,6,63,49,19,19,39,4,20,92,12,89,14,30,14,14,23,83,22,4,2,2,6,16,57,107,38,40,35,42,108,43
,45,49,37,57,47,41,32,32,34,62,41,44,55,43,37,63,61,61,52,50,55,36,60,50,197,221,205,219,192,194,201,195,214,131,194,206,200
,195,201,208,212,210,219,208,206,222,208,157,208,220,222,213,213,216,198,197,229,249,233,253,235,175,238,226,236,231,230,244
,242,242,246,224,186,244,232,237,247,240,242,248,227,230,249,229,239,183,251,229,158,130,135,135,139,155,138,152,140,136,142
,142,145,137,162,144,142,142,138,156,141,223,152,152,158,154,134,148,132,142,212,152,165,165,188,161,238,172,163,169,167,227
,231,230,230,174,183,229,180,180,172,249,168,190,176,180,182,158,131,151,130,150,149,133,102,98,106,100,1,106,127,92,87,76
,84,68,75,66,64,76,91,21,75,79,89,109,89,90,91,64,68,84,68,23,85,86,105,100,125,103,122,103,120,121,114,112,58,46,41,100,104
,108,127,117,108,55,111,106,115,105,119,126,117,117,127,118,58,118,5,6,71,24,29,12,30,8,5,76,17,20,7,9,16,10,13,30,10,86,43
,12,25,15,28,18,29,20,53,77,40,50,35,63,36,40,44,98,30,56,44,45,37,51,26,37,49,44,54,63,43,5,108,60,4,104,16,29,28,1,10,103
,8,54,198,194,205,199,218,243,216,200,208,206,201,207,199,203,248,193,223,205,221,213,209,207,209,216,220,199,236,245,215
,195,213,249,235,242,237,251,210,222,249,226,246,230,205,228,226,238,229,217,203,238,247,237,251,210,249,249,251,242,198
,244,248,243,251,231,182,186,157,134,154,138,161,136,134,138,129,183,131,137,128,138,136,213,155,138,174,158,143,142,133,156
,130,149,161,154,157,145
    };
    /// <summary>
    /// There is one slot per accessor, indexed 0 through 43, and a null slot means that string has
    /// not been produced yet.
    /// </summary>
    static internal string[] CachedStrings;
    static StringTable()
    {
        // The size 44 must cover every index the accessors pass to Decode, or storing the result
        // throws IndexOutOfRangeException.
        CachedStrings = new string[44];
        // Each byte is XORed with its own position and with 170, so equal stored bytes at
        // different positions give different results; for example, a stored byte b at position 1
        // becomes b ^ 1 ^ 170. The runtime runs a static constructor only once, and that matters
        // here because applying the same XOR again would restore the stored bytes.
        for (int i = 0; i < EncodedBytes.Length; i++) EncodedBytes[i] = (byte)(EncodedBytes[i] ^ i ^ 170);
    }
    /// <summary>
    /// Offset and length count bytes, not characters, so a multi-byte UTF-8 character uses several
    /// bytes of length and the returned string can be shorter than length.
    /// </summary>
    static string Decode(int index, int offset, int length)
    {
        string t = Encoding.UTF8.GetString(EncodedBytes, offset, length);
        // Filling the slot lets later calls to the same accessor return this string without
        // reading bytes again. There is no lock, so two threads arriving first at the same time
        // may both decode and store equal strings.
        CachedStrings[index] = t;
        return t;
    }
    /// <summary>
    /// Each accessor pairs a cache index with the slice it reads; for example, String0 returns slot
    /// 0 or else decodes bytes 0 through 9.
    /// </summary>
    public static string String0() { return CachedStrings[0] ?? Decode(0, 0, 10); }
    public static string String1() { return CachedStrings[1] ?? Decode(1, 10, 26); }
    public static string String2() { return CachedStrings[2] ?? Decode(2, 36, 19); }
    public static string String3() { return CachedStrings[3] ?? Decode(3, 55, 15); }
    public static string String4() { return CachedStrings[4] ?? Decode(4, 70, 4); }
    public static string String5() { return CachedStrings[5] ?? Decode(5, 74, 23); }
    public static string String6() { return CachedStrings[6] ?? Decode(6, 97, 23); }
    public static string String7() { return CachedStrings[7] ?? Decode(7, 120, 19); }
    /// <summary>
    /// With length 0 this slice is empty, which is why String9 starts at the same offset, 139. The
    /// empty result is not null, so it is cached like any other.
    /// </summary>
    public static string String8() { return CachedStrings[8] ?? Decode(8, 139, 0); }
    public static string String9() { return CachedStrings[9] ?? Decode(9, 139, 26); }
    public static string String10() { return CachedStrings[10] ?? Decode(10, 165, 1); }
    public static string String11() { return CachedStrings[11] ?? Decode(11, 166, 4); }
    public static string String12() { return CachedStrings[12] ?? Decode(12, 170, 4); }
    public static string String13() { return CachedStrings[13] ?? Decode(13, 174, 21); }
    public static string String14() { return CachedStrings[14] ?? Decode(14, 195, 1); }
    public static string String15() { return CachedStrings[15] ?? Decode(15, 196, 6); }
    public static string String16() { return CachedStrings[16] ?? Decode(16, 202, 1); }
    public static string String17() { return CachedStrings[17] ?? Decode(17, 203, 3); }
    public static string String18() { return CachedStrings[18] ?? Decode(18, 206, 25); }
    public static string String19() { return CachedStrings[19] ?? Decode(19, 231, 5); }
    public static string String20() { return CachedStrings[20] ?? Decode(20, 236, 5); }
    public static string String21() { return CachedStrings[21] ?? Decode(21, 241, 6); }
    public static string String22() { return CachedStrings[22] ?? Decode(22, 247, 4); }
    public static string String23() { return CachedStrings[23] ?? Decode(23, 251, 4); }
    public static string String24() { return CachedStrings[24] ?? Decode(24, 255, 15); }
    public static string String25() { return CachedStrings[25] ?? Decode(25, 270, 14); }
    public static string String26() { return CachedStrings[26] ?? Decode(26, 284, 14); }
    public static string String27() { return CachedStrings[27] ?? Decode(27, 298, 13); }
    public static string String28() { return CachedStrings[28] ?? Decode(28, 311, 13); }
    public static string String29() { return CachedStrings[29] ?? Decode(29, 324, 3); }
    public static string String30() { return CachedStrings[30] ?? Decode(30, 327, 7); }
    public static string String31() { return CachedStrings[31] ?? Decode(31, 334, 29); }
    public static string String32() { return CachedStrings[32] ?? Decode(32, 363, 14); }
    public static string String33() { return CachedStrings[33] ?? Decode(33, 377, 4); }
    public static string String34() { return CachedStrings[34] ?? Decode(34, 381, 4); }
    public static string String35() { return CachedStrings[35] ?? Decode(35, 385, 3); }
    public static string String36() { return CachedStrings[36] ?? Decode(36, 388, 3); }
    public static string String37() { return CachedStrings[37] ?? Decode(37, 391, 14); }
    public static string String38() { return CachedStrings[38] ?? Decode(38, 405, 16); }
    public static string String39() { return CachedStrings[39] ?? Decode(39, 421, 47); }
    public static string String40() { return CachedStrings[40] ?? Decode(40, 468, 8); }
    /// <summary>
    /// This is the longest slice: 120 bytes starting at 476, ending exactly where String42 begins
    /// at 596.
    /// </summary>
    public static string String41() { return CachedStrings[41] ?? Decode(41, 476, 120); }
    public static string String42() { return CachedStrings[42] ?? Decode(42, 596, 8); }
    public static string String43() { return CachedStrings[43] ?? Decode(43, 604, 4); }
}
