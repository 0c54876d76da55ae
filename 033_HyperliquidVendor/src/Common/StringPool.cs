/*
 * Holds 187 UTF-8 strings as one masked byte array and hands each one out through its own numbered
 * accessor, decoding it only when first asked for. The static constructor allocates the 187-slot
 * cache and unmasks the whole byte array in place before any accessor can run. Each accessor
 * checks its cache slot. Only while that slot is null does it call Decode with a fixed byte offset
 * and byte length, which converts that slice and stores the result in the slot. The slices sit end
 * to end in accessor order, so each offset is the previous offset plus the previous length, and
 * later calls for the same index return the stored string without reading the bytes again.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace HyperliquidVendor.Common;

/// <summary>
/// Auto layout lets the runtime order instance fields, and Auto charset affects how string fields
/// are marshalled. The class declares only static fields, so neither setting arranges any instance
/// data here.
/// </summary>
[StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
internal class StringPool
{
    /// <summary>
    /// Holds the masked bytes until the static constructor finishes, then the plain UTF-8 bytes of
    /// every string back to back. It is writable from the assembly, so any write into it changes
    /// what later first-time decodes return for the affected slices.
    /// </summary>
    internal static byte[] data;
    /// <summary>
    /// One slot per accessor, indexed 0 to 186. A null slot means that string has not been decoded
    /// yet. A non-null slot is returned unchanged by its accessor.
    /// </summary>
    internal static string[] cache;
    /// <summary>
    /// Turns length bytes starting at offset into a string and records it in cache[index], so the
    /// caller's null check skips this work next time. The length counts bytes, not characters, so a
    /// slice holding multi-byte UTF-8 sequences yields a shorter string. GetString throws if offset
    /// plus length runs past the end of data, and the store throws if index is 187 or more.
    /// </summary>
    private static string Decode(int index, int offset, int length)
    {
        // Reads the already unmasked bytes. The runtime runs the explicit static constructor
        // before any static member of the class is used, so the unmasking loop has always finished
        // by this point.
        string value = Encoding.UTF8.GetString(data, offset, length);
        // The store comes after the decode, so two threads making the first call for one index at
        // the same moment can both decode. Each produces the same text from the same bytes, and
        // the later store replaces an equal string.
        cache[index] = value;
        return value;
    }
    /// <summary>
    /// The null-coalescing operator calls Decode only while cache[0] is null. String0 takes the
    /// first 38 bytes, positions 0 through 37.
    /// </summary>
    public static string String0() => cache[0] ?? Decode(0, 0, 38);
    /// <summary>
    /// Offset 38 is String0's offset 0 plus its length 38. Every accessor below follows the same
    /// chaining, so changing one length means shifting every later offset by the same amount.
    /// </summary>
    public static string String1() => cache[1] ?? Decode(1, 38, 11);
    /// <summary>
    /// Offset 49 is 38 + 11 from the slice before. The nine bytes run through position 57, and
    /// String3 begins at 58.
    /// </summary>
    public static string String2() => cache[2] ?? Decode(2, 49, 9);
    public static string String3() => cache[3] ?? Decode(3, 58, 16);
    public static string String4() => cache[4] ?? Decode(4, 74, 11);
    public static string String5() => cache[5] ?? Decode(5, 85, 17);
    public static string String6() => cache[6] ?? Decode(6, 102, 27);
    public static string String7() => cache[7] ?? Decode(7, 129, 28);
    public static string String8() => cache[8] ?? Decode(8, 157, 3);
    public static string String9() => cache[9] ?? Decode(9, 160, 3);
    public static string String10() => cache[10] ?? Decode(10, 163, 25);
    public static string String11() => cache[11] ?? Decode(11, 188, 4);
    public static string String12() => cache[12] ?? Decode(12, 192, 6);
    public static string String13() => cache[13] ?? Decode(13, 198, 8);
    public static string String14() => cache[14] ?? Decode(14, 206, 18);
    public static string String15() => cache[15] ?? Decode(15, 224, 6);
    public static string String16() => cache[16] ?? Decode(16, 230, 5);
    public static string String17() => cache[17] ?? Decode(17, 235, 11);
    public static string String18() => cache[18] ?? Decode(18, 246, 10);
    public static string String19() => cache[19] ?? Decode(19, 256, 4);
    public static string String20() => cache[20] ?? Decode(20, 260, 9);
    public static string String21() => cache[21] ?? Decode(21, 269, 11);
    public static string String22() => cache[22] ?? Decode(22, 280, 19);
    /// <summary>
    /// This is the longest slice, 111 bytes from offset 299. The next slice starts at 299 + 111 =
    /// 410, which is String24's offset.
    /// </summary>
    public static string String23() => cache[23] ?? Decode(23, 299, 111);
    public static string String24() => cache[24] ?? Decode(24, 410, 15);
    public static string String25() => cache[25] ?? Decode(25, 425, 32);
    public static string String26() => cache[26] ?? Decode(26, 457, 25);
    public static string String27() => cache[27] ?? Decode(27, 482, 13);
    public static string String28() => cache[28] ?? Decode(28, 495, 4);
    public static string String29() => cache[29] ?? Decode(29, 499, 7);
    public static string String30() => cache[30] ?? Decode(30, 506, 4);
    public static string String31() => cache[31] ?? Decode(31, 510, 13);
    public static string String32() => cache[32] ?? Decode(32, 523, 9);
    public static string String33() => cache[33] ?? Decode(33, 532, 19);
    public static string String34() => cache[34] ?? Decode(34, 551, 11);
    /// <summary>
    /// A zero length reads no bytes, so Decode returns an empty string. That value is not null, so
    /// it is cached, and later calls return it without calling Decode.
    /// </summary>
    public static string String35() => cache[35] ?? Decode(35, 562, 0);
    /// <summary>
    /// Shares offset 562 with String35 because the zero-length slice before it consumed no bytes.
    /// It covers positions 562 through 583, and String37 starts at 584.
    /// </summary>
    public static string String36() => cache[36] ?? Decode(36, 562, 22);
    public static string String37() => cache[37] ?? Decode(37, 584, 1);
    public static string String38() => cache[38] ?? Decode(38, 585, 8);
    public static string String39() => cache[39] ?? Decode(39, 593, 5);
    public static string String40() => cache[40] ?? Decode(40, 598, 6);
    public static string String41() => cache[41] ?? Decode(41, 604, 6);
    public static string String42() => cache[42] ?? Decode(42, 610, 11);
    public static string String43() => cache[43] ?? Decode(43, 621, 9);
    public static string String44() => cache[44] ?? Decode(44, 630, 7);
    public static string String45() => cache[45] ?? Decode(45, 637, 4);
    public static string String46() => cache[46] ?? Decode(46, 641, 4);
    public static string String47() => cache[47] ?? Decode(47, 645, 30);
    /// <summary>
    /// Slices of nearly equal length sit back to back here. 645 + 30 = 675, 675 + 30 = 705 and 705
    /// + 31 = 736 give the next three offsets.
    /// </summary>
    public static string String48() => cache[48] ?? Decode(48, 675, 30);
    public static string String49() => cache[49] ?? Decode(49, 705, 31);
    public static string String50() => cache[50] ?? Decode(50, 736, 6);
    public static string String51() => cache[51] ?? Decode(51, 742, 20);
    public static string String52() => cache[52] ?? Decode(52, 762, 29);
    public static string String53() => cache[53] ?? Decode(53, 791, 13);
    public static string String54() => cache[54] ?? Decode(54, 804, 1);
    public static string String55() => cache[55] ?? Decode(55, 805, 4);
    public static string String56() => cache[56] ?? Decode(56, 809, 1);
    public static string String57() => cache[57] ?? Decode(57, 810, 4);
    public static string String58() => cache[58] ?? Decode(58, 814, 3);
    public static string String59() => cache[59] ?? Decode(59, 817, 3);
    public static string String60() => cache[60] ?? Decode(60, 820, 6);
    public static string String61() => cache[61] ?? Decode(61, 826, 8);
    public static string String62() => cache[62] ?? Decode(62, 834, 4);
    public static string String63() => cache[63] ?? Decode(63, 838, 8);
    public static string String64() => cache[64] ?? Decode(64, 846, 7);
    public static string String65() => cache[65] ?? Decode(65, 853, 3);
    public static string String66() => cache[66] ?? Decode(66, 856, 5);
    public static string String67() => cache[67] ?? Decode(67, 861, 30);
    public static string String68() => cache[68] ?? Decode(68, 891, 8);
    public static string String69() => cache[69] ?? Decode(69, 899, 6);
    public static string String70() => cache[70] ?? Decode(70, 905, 42);
    public static string String71() => cache[71] ?? Decode(71, 947, 7);
    public static string String72() => cache[72] ?? Decode(72, 954, 4);
    public static string String73() => cache[73] ?? Decode(73, 958, 8);
    public static string String74() => cache[74] ?? Decode(74, 966, 17);
    public static string String75() => cache[75] ?? Decode(75, 983, 7);
    public static string String76() => cache[76] ?? Decode(76, 990, 5);
    public static string String77() => cache[77] ?? Decode(77, 995, 6);
    public static string String78() => cache[78] ?? Decode(78, 1001, 6);
    public static string String79() => cache[79] ?? Decode(79, 1007, 12);
    public static string String80() => cache[80] ?? Decode(80, 1019, 7);
    public static string String81() => cache[81] ?? Decode(81, 1026, 2);
    public static string String82() => cache[82] ?? Decode(82, 1028, 3);
    public static string String83() => cache[83] ?? Decode(83, 1031, 1);
    /// <summary>
    /// This is the middle of three one-byte slices at 1031, 1032 and 1033. Each advances the
    /// running offset by exactly one, so String86 starts at 1034.
    /// </summary>
    public static string String84() => cache[84] ?? Decode(84, 1032, 1);
    public static string String85() => cache[85] ?? Decode(85, 1033, 1);
    public static string String86() => cache[86] ?? Decode(86, 1034, 5);
    public static string String87() => cache[87] ?? Decode(87, 1039, 2);
    public static string String88() => cache[88] ?? Decode(88, 1041, 2);
    public static string String89() => cache[89] ?? Decode(89, 1043, 6);
    public static string String90() => cache[90] ?? Decode(90, 1049, 1);
    public static string String91() => cache[91] ?? Decode(91, 1050, 1);
    public static string String92() => cache[92] ?? Decode(92, 1051, 40);
    public static string String93() => cache[93] ?? Decode(93, 1091, 7);
    public static string String94() => cache[94] ?? Decode(94, 1098, 7);
    public static string String95() => cache[95] ?? Decode(95, 1105, 4);
    public static string String96() => cache[96] ?? Decode(96, 1109, 12);
    public static string String97() => cache[97] ?? Decode(97, 1121, 9);
    /// <summary>
    /// 54 bytes from 1130 end at position 1183, so String99 begins at 1184.
    /// </summary>
    public static string String98() => cache[98] ?? Decode(98, 1130, 54);
    public static string String99() => cache[99] ?? Decode(99, 1184, 9);
    public static string String100() => cache[100] ?? Decode(100, 1193, 2);
    public static string String101() => cache[101] ?? Decode(101, 1195, 1);
    public static string String102() => cache[102] ?? Decode(102, 1196, 40);
    /// <summary>
    /// 40 bytes from 1236, directly after String102's 40 bytes from 1196 (1196 + 40 = 1236). It
    /// ends before 1276, where String104 starts.
    /// </summary>
    public static string String103() => cache[103] ?? Decode(103, 1236, 40);
    public static string String104() => cache[104] ?? Decode(104, 1276, 20);
    public static string String105() => cache[105] ?? Decode(105, 1296, 16);
    public static string String106() => cache[106] ?? Decode(106, 1312, 27);
    public static string String107() => cache[107] ?? Decode(107, 1339, 10);
    public static string String108() => cache[108] ?? Decode(108, 1349, 49);
    public static string String109() => cache[109] ?? Decode(109, 1398, 10);
    public static string String110() => cache[110] ?? Decode(110, 1408, 12);
    public static string String111() => cache[111] ?? Decode(111, 1420, 18);
    public static string String112() => cache[112] ?? Decode(112, 1438, 9);
    public static string String113() => cache[113] ?? Decode(113, 1447, 9);
    /// <summary>
    /// 60 bytes from offset 1456, so the next slice starts at 1456 + 60 = 1516.
    /// </summary>
    public static string String114() => cache[114] ?? Decode(114, 1456, 60);
    public static string String115() => cache[115] ?? Decode(115, 1516, 14);
    public static string String116() => cache[116] ?? Decode(116, 1530, 16);
    public static string String117() => cache[117] ?? Decode(117, 1546, 25);
    public static string String118() => cache[118] ?? Decode(118, 1571, 5);
    public static string String119() => cache[119] ?? Decode(119, 1576, 25);
    public static string String120() => cache[120] ?? Decode(120, 1601, 13);
    public static string String121() => cache[121] ?? Decode(121, 1614, 18);
    public static string String122() => cache[122] ?? Decode(122, 1632, 19);
    public static string String123() => cache[123] ?? Decode(123, 1651, 18);
    public static string String124() => cache[124] ?? Decode(124, 1669, 16);
    public static string String125() => cache[125] ?? Decode(125, 1685, 23);
    public static string String126() => cache[126] ?? Decode(126, 1708, 8);
    public static string String127() => cache[127] ?? Decode(127, 1716, 8);
    public static string String128() => cache[128] ?? Decode(128, 1724, 20);
    /// <summary>
    /// 42 bytes from 1744, so String130 starts at 1744 + 42 = 1786.
    /// </summary>
    public static string String129() => cache[129] ?? Decode(129, 1744, 42);
    public static string String130() => cache[130] ?? Decode(130, 1786, 17);
    public static string String131() => cache[131] ?? Decode(131, 1803, 23);
    public static string String132() => cache[132] ?? Decode(132, 1826, 4);
    public static string String133() => cache[133] ?? Decode(133, 1830, 15);
    public static string String134() => cache[134] ?? Decode(134, 1845, 25);
    public static string String135() => cache[135] ?? Decode(135, 1870, 1);
    public static string String136() => cache[136] ?? Decode(136, 1871, 36);
    public static string String137() => cache[137] ?? Decode(137, 1907, 10);
    public static string String138() => cache[138] ?? Decode(138, 1917, 18);
    public static string String139() => cache[139] ?? Decode(139, 1935, 34);
    public static string String140() => cache[140] ?? Decode(140, 1969, 16);
    public static string String141() => cache[141] ?? Decode(141, 1985, 12);
    public static string String142() => cache[142] ?? Decode(142, 1997, 13);
    public static string String143() => cache[143] ?? Decode(143, 2010, 8);
    public static string String144() => cache[144] ?? Decode(144, 2018, 8);
    public static string String145() => cache[145] ?? Decode(145, 2026, 11);
    public static string String146() => cache[146] ?? Decode(146, 2037, 12);
    public static string String147() => cache[147] ?? Decode(147, 2049, 18);
    public static string String148() => cache[148] ?? Decode(148, 2067, 20);
    public static string String149() => cache[149] ?? Decode(149, 2087, 16);
    public static string String150() => cache[150] ?? Decode(150, 2103, 5);
    public static string String151() => cache[151] ?? Decode(151, 2108, 1);
    public static string String152() => cache[152] ?? Decode(152, 2109, 2);
    public static string String153() => cache[153] ?? Decode(153, 2111, 14);
    public static string String154() => cache[154] ?? Decode(154, 2125, 16);
    public static string String155() => cache[155] ?? Decode(155, 2141, 7);
    public static string String156() => cache[156] ?? Decode(156, 2148, 20);
    public static string String157() => cache[157] ?? Decode(157, 2168, 1);
    public static string String158() => cache[158] ?? Decode(158, 2169, 6);
    public static string String159() => cache[159] ?? Decode(159, 2175, 7);
    public static string String160() => cache[160] ?? Decode(160, 2182, 6);
    public static string String161() => cache[161] ?? Decode(161, 2188, 5);
    public static string String162() => cache[162] ?? Decode(162, 2193, 9);
    public static string String163() => cache[163] ?? Decode(163, 2202, 3);
    public static string String164() => cache[164] ?? Decode(164, 2205, 5);
    public static string String165() => cache[165] ?? Decode(165, 2210, 1);
    public static string String166() => cache[166] ?? Decode(166, 2211, 1);
    public static string String167() => cache[167] ?? Decode(167, 2212, 6);
    public static string String168() => cache[168] ?? Decode(168, 2218, 6);
    public static string String169() => cache[169] ?? Decode(169, 2224, 7);
    public static string String170() => cache[170] ?? Decode(170, 2231, 8);
    public static string String171() => cache[171] ?? Decode(171, 2239, 9);
    public static string String172() => cache[172] ?? Decode(172, 2248, 4);
    public static string String173() => cache[173] ?? Decode(173, 2252, 2);
    public static string String174() => cache[174] ?? Decode(174, 2254, 2);
    public static string String175() => cache[175] ?? Decode(175, 2256, 5);
    public static string String176() => cache[176] ?? Decode(176, 2261, 8);
    public static string String177() => cache[177] ?? Decode(177, 2269, 2);
    public static string String178() => cache[178] ?? Decode(178, 2271, 14);
    public static string String179() => cache[179] ?? Decode(179, 2285, 5);
    public static string String180() => cache[180] ?? Decode(180, 2290, 7);
    public static string String181() => cache[181] ?? Decode(181, 2297, 8);
    public static string String182() => cache[182] ?? Decode(182, 2305, 22);
    public static string String183() => cache[183] ?? Decode(183, 2327, 15);
    public static string String184() => cache[184] ?? Decode(184, 2342, 18);
    public static string String185() => cache[185] ?? Decode(185, 2360, 16);
    /// <summary>
    /// The last accessor uses index 186, the highest slot of the 187-entry cache. Its slice ends at
    /// 2376 + 15 = 2391, where the chained offsets stop.
    /// </summary>
    public static string String186() => cache[186] ?? Decode(186, 2376, 15);
    /// <summary>
    /// Runs once, before the first use of any static member. Both setup steps must be done before
    /// any accessor runs: the cache must exist for the accessor's null check, and the bytes must be
    /// unmasked before Decode reads them.
    /// </summary>
    static StringPool()
    {
        // The size of 187 matches the accessors String0 through String186. An added accessor with
        // a higher index needs a larger array, or its store in Decode throws
        // IndexOutOfRangeException.
        cache = new string[187];
        // Every stored byte is combined with both its own position and a fixed value, so the array
        // is not valid UTF-8 text until the loop below has run over it.
        data = new byte[]{209,208,136,196,203,219,196,194,198,131,157,129,221,151,217,137,154,200,205,219,205,220,206,212,194,199,217,222,216,151,137,149,241,186,245,169,243,242,223,249,227,241,244,228,244,169,225,253,255,216,247,247,234,254,245,243,247,225,196,227,247,243,253,251,141,187,132,136,154,137,131,159,143,205,179,149,135,149,144,128,136,213,156,149,146,172,153,143,155,159,159,150,186,152,147,146,175,185,230,173,162,163,164,185,182,179,179,251,233,232,165,181,179,245,176,160,174,186,174,177,187,162,165,184,178,249,172,172,80,92,91,90,20,0,3,76,82,74,14,73,95,87,65,87,86,82,73,76,87,91,18,69,75,73,31,70,69,112,64,86,67,100,107,92,96,124,121,125,114,108,114,117,99,99,36,113,115,118,125,57,119,113,60,123,125,97,115,116,121,103,113,123,12,2,4,5,11,11,15,12,12,0,5,13,3,3,22,0,30,14,27,28,49,17,16,4,32,22,26,20,21,3,17,17,7,42,58,34,43,59,0,36,47,42,52,18,50,40,52,101,23,58,42,50,59,43,15,41,61,35,112,29,63,58,61,33,249,223,199,217,253,219,195,221,238,202,205,200,210,239,221,213,223,201,212,208,207,202,213,217,252,214,196,198,217,197,223,149,255,229,233,255,239,230,224,236,224,239,229,194,188,219,195,236,238,247,249,251,179,205,233,243,252,246,226,205,244,226,253,249,142,152,180,219,141,183,217,175,172,175,176,189,214,187,135,137,147,158,150,141,162,139,153,143,159,154,158,144,154,171,144,144,188,174,164,166,190,162,169,163,182,159,132,160,178,166,136,164,163,190,170,133,150,166,172,184,160,191,185,160,163,190,176,131,79,69,76,70,92,115,100,84,82,70,82,77,79,86,81,76,94,109,93,87,90,80,78,19,81,64,115,94,88,89,81,86,126,98,103,103,73,125,99,120,114,64,97,111,33,115,36,99,115,117,124,57,125,112,114,115,119,112,100,120,121,121,52,101,11,25,9,4,11,27,9,31,17,34,4,5,15,19,13,10,20,26,20,41,31,13,29,16,23,7,21,3,5,48,6,26,63,59,14,40,61,59,3,63,38,38,50,3,41,40,47,12,52,61,55,13,44,62,56,52,60,52,5,34,51,37,1,38,207,217,136,192,221,143,201,192,210,215,217,242,195,196,214,192,206,240,221,192,237,218,223,207,215,199,144,218,211,206,148,220,249,171,237,228,254,251,245,223,231,231,245,226,227,167,203,235,246,226,212,246,255,251,245,243,245,179,227,230,247,231,180,230,147,134,138,134,130,156,214,205,205,183,137,140,131,199,139,144,142,212,145,151,152,144,185,143,128,156,130,209,154,197,182,154,165,160,189,167,189,186,174,190,161,177,169,163,163,180,177,167,169,184,170,176,188,186,191,181,179,189,190,180,186,167,187,187,77,79,73,93,79,103,85,93,71,81,76,72,87,82,77,65,26,22,24,78,91,93,79,82,81,88,85,69,22,88,68,80,100,110,108,65,119,127,105,127,110,106,113,116,111,99,36,40,58,108,125,123,109,112,127,118,119,103,48,114,122,120,103,112,14,35,17,25,11,29,0,4,19,22,9,5,70,74,68,18,31,25,11,22,29,20,25,9,82,22,2,3,25,5,78,85,62,57,41,45,43,60,55,109,96,46,37,53,46,40,32,103,96,123,122,41,55,49,59,127,114,46,5,63,37,34,36,37,197,217,220,204,202,143,196,196,209,215,207,211,223,135,212,192,200,210,215,221,158,146,156,232,220,216,222,222,193,217,148,208,248,249,231,251,191,219,229,224,231,193,160,247,245,167,230,236,254,250,235,242,237,235,253,233,231,224,226,244,229,231,251,251,153,142,156,144,158,138,159,153,131,151,149,146,131,148,150,128,137,143,145,151,153,144,149,153,151,129,130,158,132,178,140,133,175,168,188,172,170,239,173,191,176,162,185,225,177,174,176,173,250,233,248,188,178,186,177,184,188,167,163,164,184,190,162,176,88,88,77,93,65,68,73,67,81,19,88,17,22,23,20,21,10,11,8,9,14,15,12,13,2,3,0,1,6,7,4,5,58,59,56,57,62,63,60,61,50,51,48,49,54,55,52,53,42,43,40,122,118,126,117,115,91,119,126,112,123,114,81,109,9,3,9,7,9,10,26,8,16,10,6,24,15,9,3,38,21,21,12,11,31,28,8,11,23,1,3,24,25,25,53,18,47,37,60,58,33,58,62,46,39,48,52,51,47,41,35,38,53,53,54,60,61,43,53,50,60,26,52,51,47,35,49,38,153,153,152,209,198,202,212,223,209,213,144,145,150,151,148,149,138,139,137,219,215,209,221,207,203,210,210,229,222,210,148,197,248,228,254,224,234,234,232,173,237,225,234,228,229,243,164,236,233,187,246,246,234,191,253,189,246,250,243,229,255,248,250,244,152,146,198,136,138,139,158,136,145,144,149,136,136,147,214,208,204,136,153,149,138,186,181,173,197,194,194,181,153,154,149,156,164,169,177,189,171,188,255,255,153,158,148,169,163,231,172,160,162,251,171,173,172,182,178,186,242,190,165,162,162,247,188,180,92,78,8,72,64,15,73,91,71,77,0,79,83,74,70,64,72,27,87,95,30,92,84,92,64,82,83,69,83,69,71,27,98,110,112,90,122,125,101,99,101,91,50,121,51,52,53,48,41,40,90,46,39,38,43,92,42,82,33,85,87,32,33,81,92,95,81,81,91,86,84,43,80,34,37,34,80,94,32,85,76,57,58,76,75,79,76,73,70,49,69,65,71,54,67,77,123,10,11,12,15,125,13,120,113,115,116,0,0,112,116,3,98,104,111,107,104,111,30,106,101,102,17,105,62,46,36,48,216,199,193,216,219,198,200,242,206,204,199,206,136,212,210,194,232,222,223,208,205,203,217,207,146,210,211,210,217,194,218,193,226,255,252,249,253,181,163,162,227,243,240,175,238,254,244,224,232,247,241,232,235,246,248,179,234,234,234,194,243,244,230,240,158,203,131,140,151,169,141,158,150,195,143,147,130,130,150,197,152,148,151,146,222,215,152,152,130,135,152,209,154,158,153,156,190,174,172,233,186,160,236,248,226,179,178,168,165,162,228,169,191,173,189,181,173,246,179,173,183,189,159,163,178,178,166,166,69,89,76,76,92,122,92,73,67,87,69,82,69,75,65,68,72,82,86,94,86,80,73,78,87,96,68,80,66,82,65,70,111,121,78,96,98,99,127,34,103,123,99,105,103,105,99,96,83,117,108,124,108,113,125,113,50,118,98,99,121,101,58,53,58,7,13,8,29,10,64,77,1,11,5,2,13,71,11,23,30,30,10,89,14,30,14,28,31,22,4,20,4,4,84,20,36,47,104,61,60,54,108,44,37,34,41,47,15,41,48,32,40,53,57,53,126,58,46,47,61,33,3,40,59,53,59,57,138,197,199,221,142,201,195,216,204,199,237,200,194,212,132,203,213,207,152,223,209,202,210,217,146,213,223,195,150,196,205,216,232,228,228,234,252,224,255,254,196,226,233,237,227,227,164,241,245,187,251,241,255,241,251,248,178,255,245,231,243,229,245,242,143,170,132,133,129,152,204,153,144,130,132,136,136,128,165,137,150,148,143,217,147,144,152,148,148,138,208,158,132,147,145,135,139,167,164,166,185,239,161,162,166,170,166,184,230,166,169,170,175,181,172,152,178,179,179,170,242,190,191,181,191,177,173,245,90,89,65,74,75,110,64,65,77,84,0,76,73,67,77,67,67,27,76,80,88,126,80,81,93,68,16,92,89,83,93,83,115,43,103,123,106,106,126,45,118,122,112,100,71,107,104,106,109,59,75,85,95,115,112,114,101,51,68,65,90,82,66,80,38,89,55,32,61,48,45,42,37,49,37,38,39,51,33,33,42,55,57,58,59,32,51,47,54,54,34,46,34,37,53,49,3,5,15,22,1,31,9,31,3,23,9,14,8,24,12,4,9,4,23,11,26,26,14,2,27,23,17,61,58,56,35,117,216,206,204,220,205,202,129,194,204,207,217,224,202,203,203,210,154,215,209,200,203,214,216,220,198,218,223,223,150,199,198,220,233,238,221,218,202,204,195,255,230,230,242,161,232,232,240,165,252,244,237,247,250,220,253,243,181,231,176,252,249,243,253,243,147,203,135,155,138,138,158,205,150,154,144,132,198,197,198,166,155,149,223,141,222,146,147,153,155,149,137,209,134,150,134,148,167,174,188,172,188,239,238,159,167,167,181,162,163,231,139,171,182,162,250,151,177,255,191,181,179,189,183,180,165,135,187,166,67,95,65,70,64,15,66,66,86,3,70,78,83,73,64,109,67,75,93,75,82,86,77,72,91,87,10,17,101,71,91,65,42,105,105,101,111,97,111,104,113,35,117,113,98,102,112,96,126,56,42,41,48,75,110,124,118,122,126,118,54,126,122,115,5,39,13,31,11,29,13,10,7,55,25,17,3,43,1,19,31,9,25,30,27,95,8,4,2,22,25,2,25,27,21,1,47,47,4,44,56,42,62,44,37,38,13,32,62,11,33,51,63,41,57,62,59,18,61,37,114,63,53,39,51,37,53,50,207,232,218,198,221,220,225,204,208,196,201,207,245,210,201,200,219,201,193,250,204,208,207,206,146,222,209,195,209,222,218,149,249,254,229,228,239,253,245,236,242,243,236,232,229,230,240,236,245,245,183,243,237,240,242,176,199,192,212,210,184,239,166,246,139,133,140,133,139,188,130,140,146,144,136,142,146,138,129,145,155,186,150,157,191,140,143,152,134,176,132,137,133,150,152,153,135,162,172,186,189,191,163,185,143,166,180,160,135,169,160,132,169,168,189,173,157,171,164,174,189,176,177,191,181,178,184,182,75,69,75,76,66,92,77,78,86,74,79,79,72,72,74,70,95,72,81,94,80,94,72,72,64,86,68,88,80,91,93,88,99,127,120,125,99,96,104,100,100,122,111,115,98,98,118,118,110,105,113,126,121,122,110,116,97,94,113,99,125,114,96,97,24,2,15,14,11,29,60,21,22,19,19,13,21,11,16,21,21,9,28,28,12,24,14,18,7,3,25,31,17,25,21,0,58,47,41,61,43,3,41,59,39,49,33,38,35,38,55,54,63,47,49,42,29,45,51,46,33,63,53,39,51,37,53,50,207,216,216,198,218,236,192,200,195,209,201,207,193,207,203,208,201,222,235,205,223,203,217,220,209,199,217,199,211,246,199,198,239,255,204,232,250,238,234,255,237,237,244,228,232,227,203,245,255,245,215,235,250,250,238,238,250,250,227,229,249,229,253,246,139,135,167,155,138,138,158,158,151,144,133,147,160,142,136,137,137,185,129,173,151,146,153};
        // Unmasks in place over the whole array, so it must run exactly once. XOR with the same
        // mask twice restores the starting value, so a second pass would return data to its stored
        // form.
        for (int i = 0; i < data.Length; i++)
        {
            // data[i] is widened to int, combined with the int index and with 170, then cast back
            // to byte, which keeps only the low eight bits. Index 256 therefore contributes 256 &
            // 255 = 0 and index 300 contributes 300 & 255 = 44, so the position part of the mask
            // repeats every 256 bytes.
            data[i] = (byte)(data[i] ^ i ^ 170);
        }
    }
}
