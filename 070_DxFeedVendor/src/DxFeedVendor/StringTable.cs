/*
 * Lazily turns fixed byte spans of one shared UTF-8 buffer into strings and keeps each result for
 * reuse. Each accessor TextN pairs cache slot N with a hard-coded byte offset and byte length. It
 * returns the slot when it is filled; otherwise it calls Decode, which converts the span, stores
 * the string in slot N and returns it. The static arrays data and cache are shared by every
 * accessor, and both must be assigned before the first accessor runs. The spans lie end to end
 * from byte 0 to byte 5180 across 363 slots, numbered 0 to 362.
 */
using System.Text;
using System.Runtime.InteropServices;

namespace DxFeedVendor
{
    [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
    internal partial class StringTable
    {
        /// <summary>
        /// Holds the encoded bytes of every entry back to back, and the accessors only read from
        /// it. It must hold at least 5180 bytes, because the last span starts at 5172 and is 8
        /// bytes long. If the array is shorter, GetString throws ArgumentOutOfRangeException for
        /// the first accessor whose span runs past the end, while spans that fit still decode. If
        /// the array is null, the first uncached accessor throws ArgumentNullException from
        /// GetString.
        /// </summary>
        internal static byte[] data;
        /// <summary>
        /// Slot N holds the string for TextN, or null until that accessor first runs. Null is the
        /// only marker the accessors test for "not decoded yet". Indexes run from 0 to 362, so the
        /// array needs at least 363 elements; otherwise TextN for an N past its end throws
        /// IndexOutOfRangeException. If the array itself is null, every accessor throws
        /// NullReferenceException at the lookup. Setting a slot back to null makes its next call
        /// decode the span again.
        /// </summary>
        internal static string[] cache;
        /// <summary>
        /// Converts length bytes of data, starting at offset, into a string, stores it in
        /// cache[index] and returns it. The caller's first call and every later cache hit therefore
        /// return the same object. The method makes no checks of its own, so bad arguments fail in
        /// GetString or the array indexer. Nothing here ties index to a span, so each accessor must
        /// pass the offset and length that belong to its own slot.
        /// </summary>
        private static string Decode(int index, int offset, int length)
        {
            // Length counts bytes, not characters. A span that holds multi-byte UTF-8 sequences
            // gives a string shorter than its length; for example, three bytes that encode one
            // non-ASCII character give a one-char string. Encoding.UTF8 replaces malformed bytes
            // with U+FFFD instead of throwing. So a span that starts or ends inside a multi-byte
            // sequence yields replacement characters, not an error. Changing an offset by even one
            // byte can do this.
            string text = Encoding.UTF8.GetString(data, offset, length);
            // The string is stored before it is returned, so the next call finds a non-null slot
            // and skips this method. GetString never returns null, and every length here is at
            // least 3, so a filled slot is never refilled. If GetString throws, nothing is stored:
            // the slot stays null and the next call tries again. When two threads race on one
            // slot, both decode and both store equal text, and the last write stays in the slot.
            cache[index] = text;
            // Returning the local text rather than reading cache[index] again gives the caller its
            // own decoded value, even if another thread writes the slot in between.
            return text;
        }
        /// <summary>
        /// Each accessor has the same shape. The ?? operator reads the slot first and evaluates
        /// Decode only when the slot is null. Traced for Text0: the first call finds cache[0] null,
        /// decodes bytes 0 through 51 (52 bytes), stores the result and returns it. Every later
        /// call returns the stored string and never touches data.
        /// </summary>
        public static string Text0() { return cache[0] ?? Decode(0, 0, 52); }
        /// <summary>
        /// Offsets are cumulative: each span starts where the previous one ends. Text1 starts at 0
        /// + 52 = 52 and covers bytes 52 to 91. Changing any length means shifting every later
        /// offset by the same amount and rebuilding data to match.
        /// </summary>
        public static string Text1() { return cache[1] ?? Decode(1, 52, 40); }
        /// <summary>
        /// 92 = 52 + 40 continues the chain. In every accessor, the slot number passed to Decode
        /// equals the cache index it reads and the number in its name. This is what stops one
        /// accessor from handing out another's text or overwriting another's slot.
        /// </summary>
        public static string Text2() { return cache[2] ?? Decode(2, 92, 11); }
        public static string Text3() { return cache[3] ?? Decode(3, 103, 9); }
        /// <summary>
        /// 112 + 16 = 128, which is exactly Text5's offset. The chain has no gaps or overlaps
        /// anywhere, so the bytes of data in use equal the sum of all lengths.
        /// </summary>
        public static string Text4() { return cache[4] ?? Decode(4, 112, 16); }
        public static string Text5() { return cache[5] ?? Decode(5, 128, 11); }
        public static string Text6() { return cache[6] ?? Decode(6, 139, 17); }
        public static string Text7() { return cache[7] ?? Decode(7, 156, 24); }
        public static string Text8() { return cache[8] ?? Decode(8, 180, 19); }
        /// <summary>
        /// Lengths vary per entry, from 3 bytes up to 256 (Text57). This one reads 6 bytes at 199
        /// and ends just before Text10's offset of 199 + 6 = 205.
        /// </summary>
        public static string Text9() { return cache[9] ?? Decode(9, 199, 6); }
        public static string Text10() { return cache[10] ?? Decode(10, 205, 18); }
        public static string Text11() { return cache[11] ?? Decode(11, 223, 16); }
        public static string Text12() { return cache[12] ?? Decode(12, 239, 8); }
        public static string Text13() { return cache[13] ?? Decode(13, 247, 26); }
        public static string Text14() { return cache[14] ?? Decode(14, 273, 19); }
        public static string Text15() { return cache[15] ?? Decode(15, 292, 20); }
        /// <summary>
        /// Bytes 312 through 353 (312 + 42 = 354, Text17's start). Longer spans still cost only one
        /// decode each, on first use.
        /// </summary>
        public static string Text16() { return cache[16] ?? Decode(16, 312, 42); }
        public static string Text17() { return cache[17] ?? Decode(17, 354, 35); }
        public static string Text18() { return cache[18] ?? Decode(18, 389, 9); }
        public static string Text19() { return cache[19] ?? Decode(19, 398, 9); }
        public static string Text20() { return cache[20] ?? Decode(20, 407, 7); }
        public static string Text21() { return cache[21] ?? Decode(21, 414, 6); }
        /// <summary>
        /// 420 + 37 = 457, where Text23 starts. Every offset in the table can be checked this way
        /// against the line above it.
        /// </summary>
        public static string Text22() { return cache[22] ?? Decode(22, 420, 37); }
        public static string Text23() { return cache[23] ?? Decode(23, 457, 6); }
        public static string Text24() { return cache[24] ?? Decode(24, 463, 7); }
        public static string Text25() { return cache[25] ?? Decode(25, 470, 11); }
        public static string Text26() { return cache[26] ?? Decode(26, 481, 9); }
        public static string Text27() { return cache[27] ?? Decode(27, 490, 9); }
        public static string Text28() { return cache[28] ?? Decode(28, 499, 9); }
        public static string Text29() { return cache[29] ?? Decode(29, 508, 5); }
        public static string Text30() { return cache[30] ?? Decode(30, 513, 5); }
        /// <summary>
        /// Text31, Text32 and Text33 each read 4 bytes, at 518, 522 and 526. Equal lengths still
        /// map to separate slots, so identical bytes at two places would be decoded and cached
        /// twice, once per slot.
        /// </summary>
        public static string Text31() { return cache[31] ?? Decode(31, 518, 4); }
        public static string Text32() { return cache[32] ?? Decode(32, 522, 4); }
        public static string Text33() { return cache[33] ?? Decode(33, 526, 4); }
        /// <summary>
        /// A 3-byte span at 530 to 532, the shortest length in the table. The next span starts at
        /// 533.
        /// </summary>
        public static string Text34() { return cache[34] ?? Decode(34, 530, 3); }
        public static string Text35() { return cache[35] ?? Decode(35, 533, 6); }
        public static string Text36() { return cache[36] ?? Decode(36, 539, 13); }
        public static string Text37() { return cache[37] ?? Decode(37, 552, 12); }
        public static string Text38() { return cache[38] ?? Decode(38, 564, 23); }
        public static string Text39() { return cache[39] ?? Decode(39, 587, 12); }
        public static string Text40() { return cache[40] ?? Decode(40, 599, 12); }
        public static string Text41() { return cache[41] ?? Decode(41, 611, 5); }
        public static string Text42() { return cache[42] ?? Decode(42, 616, 5); }
        public static string Text43() { return cache[43] ?? Decode(43, 621, 5); }
        public static string Text44() { return cache[44] ?? Decode(44, 626, 4); }
        public static string Text45() { return cache[45] ?? Decode(45, 630, 8); }
        public static string Text46() { return cache[46] ?? Decode(46, 638, 8); }
        public static string Text47() { return cache[47] ?? Decode(47, 646, 14); }
        public static string Text48() { return cache[48] ?? Decode(48, 660, 6); }
        public static string Text49() { return cache[49] ?? Decode(49, 666, 5); }
        public static string Text50() { return cache[50] ?? Decode(50, 671, 25); }
        public static string Text51() { return cache[51] ?? Decode(51, 696, 12); }
        public static string Text52() { return cache[52] ?? Decode(52, 708, 13); }
        public static string Text53() { return cache[53] ?? Decode(53, 721, 7); }
        public static string Text54() { return cache[54] ?? Decode(54, 728, 6); }
        /// <summary>
        /// 734 + 44 = 778, so Text56 starts at 778 and ends at 778 + 43 = 821.
        /// </summary>
        public static string Text55() { return cache[55] ?? Decode(55, 734, 44); }
        public static string Text56() { return cache[56] ?? Decode(56, 778, 43); }
        /// <summary>
        /// The largest span: 256 bytes, from 821 through 1076. Only the first call pays for
        /// decoding it, unless its slot is set back to null.
        /// </summary>
        public static string Text57() { return cache[57] ?? Decode(57, 821, 256); }
        /// <summary>
        /// 1077 = 821 + 256 follows Text57's long span. 231 bytes here end at 1308, where Text59
        /// begins.
        /// </summary>
        public static string Text58() { return cache[58] ?? Decode(58, 1077, 231); }
        public static string Text59() { return cache[59] ?? Decode(59, 1308, 42); }
        /// <summary>
        /// From Text60 to Text80, each even-numbered accessor reads 3 bytes, alternating with a
        /// longer span. Text60 covers 1350 to 1352, and Text61 starts at 1350 + 3 = 1353.
        /// </summary>
        public static string Text60() { return cache[60] ?? Decode(60, 1350, 3); }
        public static string Text61() { return cache[61] ?? Decode(61, 1353, 15); }
        public static string Text62() { return cache[62] ?? Decode(62, 1368, 3); }
        public static string Text63() { return cache[63] ?? Decode(63, 1371, 17); }
        public static string Text64() { return cache[64] ?? Decode(64, 1388, 3); }
        public static string Text65() { return cache[65] ?? Decode(65, 1391, 18); }
        /// <summary>
        /// 1409 = 1391 + 18, and 1409 + 3 = 1412 is Text67's start, keeping the 3-byte alternation.
        /// </summary>
        public static string Text66() { return cache[66] ?? Decode(66, 1409, 3); }
        public static string Text67() { return cache[67] ?? Decode(67, 1412, 11); }
        public static string Text68() { return cache[68] ?? Decode(68, 1423, 3); }
        public static string Text69() { return cache[69] ?? Decode(69, 1426, 18); }
        public static string Text70() { return cache[70] ?? Decode(70, 1444, 3); }
        public static string Text71() { return cache[71] ?? Decode(71, 1447, 11); }
        public static string Text72() { return cache[72] ?? Decode(72, 1458, 3); }
        public static string Text73() { return cache[73] ?? Decode(73, 1461, 9); }
        public static string Text74() { return cache[74] ?? Decode(74, 1470, 3); }
        public static string Text75() { return cache[75] ?? Decode(75, 1473, 22); }
        public static string Text76() { return cache[76] ?? Decode(76, 1495, 3); }
        public static string Text77() { return cache[77] ?? Decode(77, 1498, 6); }
        public static string Text78() { return cache[78] ?? Decode(78, 1504, 3); }
        public static string Text79() { return cache[79] ?? Decode(79, 1507, 11); }
        public static string Text80() { return cache[80] ?? Decode(80, 1518, 3); }
        public static string Text81() { return cache[81] ?? Decode(81, 1521, 10); }
        /// <summary>
        /// Text82 through Text98 form a run of seventeen 4-byte spans. They start at 1531 and end
        /// at 1531 + 17 × 4 = 1599, where Text99 begins.
        /// </summary>
        public static string Text82() { return cache[82] ?? Decode(82, 1531, 4); }
        public static string Text83() { return cache[83] ?? Decode(83, 1535, 4); }
        public static string Text84() { return cache[84] ?? Decode(84, 1539, 4); }
        public static string Text85() { return cache[85] ?? Decode(85, 1543, 4); }
        public static string Text86() { return cache[86] ?? Decode(86, 1547, 4); }
        public static string Text87() { return cache[87] ?? Decode(87, 1551, 4); }
        public static string Text88() { return cache[88] ?? Decode(88, 1555, 4); }
        public static string Text89() { return cache[89] ?? Decode(89, 1559, 4); }
        public static string Text90() { return cache[90] ?? Decode(90, 1563, 4); }
        public static string Text91() { return cache[91] ?? Decode(91, 1567, 4); }
        public static string Text92() { return cache[92] ?? Decode(92, 1571, 4); }
        public static string Text93() { return cache[93] ?? Decode(93, 1575, 4); }
        public static string Text94() { return cache[94] ?? Decode(94, 1579, 4); }
        public static string Text95() { return cache[95] ?? Decode(95, 1583, 4); }
        public static string Text96() { return cache[96] ?? Decode(96, 1587, 4); }
        public static string Text97() { return cache[97] ?? Decode(97, 1591, 4); }
        public static string Text98() { return cache[98] ?? Decode(98, 1595, 4); }
        /// <summary>
        /// Text99 and Text100 are two 3-byte spans, at 1599 and 1602, ending at 1605.
        /// </summary>
        public static string Text99() { return cache[99] ?? Decode(99, 1599, 3); }
        public static string Text100() { return cache[100] ?? Decode(100, 1602, 3); }
        /// <summary>
        /// From here, each odd-numbered accessor up to Text361 reads an 8-byte span, interleaved
        /// with the even-numbered spans. Text101 covers 1605 to 1612, and Text102 then starts at
        /// 1613.
        /// </summary>
        public static string Text101() { return cache[101] ?? Decode(101, 1605, 8); }
        public static string Text102() { return cache[102] ?? Decode(102, 1613, 19); }
        public static string Text103() { return cache[103] ?? Decode(103, 1632, 8); }
        public static string Text104() { return cache[104] ?? Decode(104, 1640, 18); }
        public static string Text105() { return cache[105] ?? Decode(105, 1658, 8); }
        public static string Text106() { return cache[106] ?? Decode(106, 1666, 9); }
        public static string Text107() { return cache[107] ?? Decode(107, 1675, 8); }
        public static string Text108() { return cache[108] ?? Decode(108, 1683, 19); }
        public static string Text109() { return cache[109] ?? Decode(109, 1702, 8); }
        public static string Text110() { return cache[110] ?? Decode(110, 1710, 24); }
        public static string Text111() { return cache[111] ?? Decode(111, 1734, 8); }
        public static string Text112() { return cache[112] ?? Decode(112, 1742, 22); }
        public static string Text113() { return cache[113] ?? Decode(113, 1764, 8); }
        /// <summary>
        /// Text113, Text114 and Text115 are three 8-byte spans in a row, at 1764, 1772 and 1780. So
        /// odd or even numbering does not decide an entry's length; only the literal arguments do.
        /// </summary>
        public static string Text114() { return cache[114] ?? Decode(114, 1772, 8); }
        public static string Text115() { return cache[115] ?? Decode(115, 1780, 8); }
        public static string Text116() { return cache[116] ?? Decode(116, 1788, 6); }
        public static string Text117() { return cache[117] ?? Decode(117, 1794, 8); }
        /// <summary>
        /// 32 bytes at 1802; 1802 + 32 = 1834 is where the 8-byte Text119 begins.
        /// </summary>
        public static string Text118() { return cache[118] ?? Decode(118, 1802, 32); }
        public static string Text119() { return cache[119] ?? Decode(119, 1834, 8); }
        public static string Text120() { return cache[120] ?? Decode(120, 1842, 4); }
        public static string Text121() { return cache[121] ?? Decode(121, 1846, 8); }
        public static string Text122() { return cache[122] ?? Decode(122, 1854, 6); }
        public static string Text123() { return cache[123] ?? Decode(123, 1860, 8); }
        public static string Text124() { return cache[124] ?? Decode(124, 1868, 30); }
        public static string Text125() { return cache[125] ?? Decode(125, 1898, 8); }
        public static string Text126() { return cache[126] ?? Decode(126, 1906, 11); }
        public static string Text127() { return cache[127] ?? Decode(127, 1917, 8); }
        public static string Text128() { return cache[128] ?? Decode(128, 1925, 5); }
        public static string Text129() { return cache[129] ?? Decode(129, 1930, 8); }
        public static string Text130() { return cache[130] ?? Decode(130, 1938, 24); }
        public static string Text131() { return cache[131] ?? Decode(131, 1962, 8); }
        public static string Text132() { return cache[132] ?? Decode(132, 1970, 18); }
        public static string Text133() { return cache[133] ?? Decode(133, 1988, 8); }
        public static string Text134() { return cache[134] ?? Decode(134, 1996, 10); }
        public static string Text135() { return cache[135] ?? Decode(135, 2006, 8); }
        public static string Text136() { return cache[136] ?? Decode(136, 2014, 21); }
        public static string Text137() { return cache[137] ?? Decode(137, 2035, 8); }
        /// <summary>
        /// 2043 + 34 = 2077. The next 8-byte span, Text139, covers 2077 to 2084.
        /// </summary>
        public static string Text138() { return cache[138] ?? Decode(138, 2043, 34); }
        public static string Text139() { return cache[139] ?? Decode(139, 2077, 8); }
        public static string Text140() { return cache[140] ?? Decode(140, 2085, 24); }
        public static string Text141() { return cache[141] ?? Decode(141, 2109, 8); }
        public static string Text142() { return cache[142] ?? Decode(142, 2117, 21); }
        public static string Text143() { return cache[143] ?? Decode(143, 2138, 8); }
        public static string Text144() { return cache[144] ?? Decode(144, 2146, 21); }
        public static string Text145() { return cache[145] ?? Decode(145, 2167, 8); }
        public static string Text146() { return cache[146] ?? Decode(146, 2175, 22); }
        public static string Text147() { return cache[147] ?? Decode(147, 2197, 8); }
        public static string Text148() { return cache[148] ?? Decode(148, 2205, 22); }
        public static string Text149() { return cache[149] ?? Decode(149, 2227, 8); }
        public static string Text150() { return cache[150] ?? Decode(150, 2235, 17); }
        public static string Text151() { return cache[151] ?? Decode(151, 2252, 8); }
        public static string Text152() { return cache[152] ?? Decode(152, 2260, 11); }
        public static string Text153() { return cache[153] ?? Decode(153, 2271, 8); }
        public static string Text154() { return cache[154] ?? Decode(154, 2279, 14); }
        public static string Text155() { return cache[155] ?? Decode(155, 2293, 8); }
        public static string Text156() { return cache[156] ?? Decode(156, 2301, 17); }
        public static string Text157() { return cache[157] ?? Decode(157, 2318, 8); }
        public static string Text158() { return cache[158] ?? Decode(158, 2326, 23); }
        public static string Text159() { return cache[159] ?? Decode(159, 2349, 8); }
        public static string Text160() { return cache[160] ?? Decode(160, 2357, 12); }
        public static string Text161() { return cache[161] ?? Decode(161, 2369, 8); }
        public static string Text162() { return cache[162] ?? Decode(162, 2377, 15); }
        public static string Text163() { return cache[163] ?? Decode(163, 2392, 8); }
        public static string Text164() { return cache[164] ?? Decode(164, 2400, 16); }
        public static string Text165() { return cache[165] ?? Decode(165, 2416, 8); }
        /// <summary>
        /// Text165, Text166 and Text167 are three 8-byte spans in a row, at 2416, 2424 and 2432,
        /// ending at 2440.
        /// </summary>
        public static string Text166() { return cache[166] ?? Decode(166, 2424, 8); }
        public static string Text167() { return cache[167] ?? Decode(167, 2432, 8); }
        public static string Text168() { return cache[168] ?? Decode(168, 2440, 7); }
        public static string Text169() { return cache[169] ?? Decode(169, 2447, 8); }
        public static string Text170() { return cache[170] ?? Decode(170, 2455, 7); }
        public static string Text171() { return cache[171] ?? Decode(171, 2462, 8); }
        public static string Text172() { return cache[172] ?? Decode(172, 2470, 17); }
        public static string Text173() { return cache[173] ?? Decode(173, 2487, 8); }
        public static string Text174() { return cache[174] ?? Decode(174, 2495, 15); }
        public static string Text175() { return cache[175] ?? Decode(175, 2510, 8); }
        public static string Text176() { return cache[176] ?? Decode(176, 2518, 16); }
        public static string Text177() { return cache[177] ?? Decode(177, 2534, 8); }
        public static string Text178() { return cache[178] ?? Decode(178, 2542, 17); }
        public static string Text179() { return cache[179] ?? Decode(179, 2559, 8); }
        public static string Text180() { return cache[180] ?? Decode(180, 2567, 14); }
        public static string Text181() { return cache[181] ?? Decode(181, 2581, 8); }
        public static string Text182() { return cache[182] ?? Decode(182, 2589, 16); }
        public static string Text183() { return cache[183] ?? Decode(183, 2605, 8); }
        public static string Text184() { return cache[184] ?? Decode(184, 2613, 15); }
        public static string Text185() { return cache[185] ?? Decode(185, 2628, 8); }
        /// <summary>
        /// 2636 + 32 = 2668, which is Text187's offset.
        /// </summary>
        public static string Text186() { return cache[186] ?? Decode(186, 2636, 32); }
        public static string Text187() { return cache[187] ?? Decode(187, 2668, 8); }
        public static string Text188() { return cache[188] ?? Decode(188, 2676, 14); }
        public static string Text189() { return cache[189] ?? Decode(189, 2690, 8); }
        public static string Text190() { return cache[190] ?? Decode(190, 2698, 29); }
        public static string Text191() { return cache[191] ?? Decode(191, 2727, 8); }
        public static string Text192() { return cache[192] ?? Decode(192, 2735, 21); }
        public static string Text193() { return cache[193] ?? Decode(193, 2756, 8); }
        public static string Text194() { return cache[194] ?? Decode(194, 2764, 19); }
        public static string Text195() { return cache[195] ?? Decode(195, 2783, 8); }
        public static string Text196() { return cache[196] ?? Decode(196, 2791, 17); }
        public static string Text197() { return cache[197] ?? Decode(197, 2808, 8); }
        public static string Text198() { return cache[198] ?? Decode(198, 2816, 21); }
        public static string Text199() { return cache[199] ?? Decode(199, 2837, 8); }
        public static string Text200() { return cache[200] ?? Decode(200, 2845, 15); }
        public static string Text201() { return cache[201] ?? Decode(201, 2860, 8); }
        public static string Text202() { return cache[202] ?? Decode(202, 2868, 23); }
        public static string Text203() { return cache[203] ?? Decode(203, 2891, 8); }
        public static string Text204() { return cache[204] ?? Decode(204, 2899, 15); }
        public static string Text205() { return cache[205] ?? Decode(205, 2914, 8); }
        public static string Text206() { return cache[206] ?? Decode(206, 2922, 23); }
        public static string Text207() { return cache[207] ?? Decode(207, 2945, 8); }
        public static string Text208() { return cache[208] ?? Decode(208, 2953, 20); }
        public static string Text209() { return cache[209] ?? Decode(209, 2973, 8); }
        public static string Text210() { return cache[210] ?? Decode(210, 2981, 23); }
        public static string Text211() { return cache[211] ?? Decode(211, 3004, 8); }
        public static string Text212() { return cache[212] ?? Decode(212, 3012, 26); }
        public static string Text213() { return cache[213] ?? Decode(213, 3038, 8); }
        public static string Text214() { return cache[214] ?? Decode(214, 3046, 18); }
        public static string Text215() { return cache[215] ?? Decode(215, 3064, 8); }
        public static string Text216() { return cache[216] ?? Decode(216, 3072, 15); }
        public static string Text217() { return cache[217] ?? Decode(217, 3087, 8); }
        public static string Text218() { return cache[218] ?? Decode(218, 3095, 11); }
        public static string Text219() { return cache[219] ?? Decode(219, 3106, 8); }
        public static string Text220() { return cache[220] ?? Decode(220, 3114, 16); }
        public static string Text221() { return cache[221] ?? Decode(221, 3130, 8); }
        public static string Text222() { return cache[222] ?? Decode(222, 3138, 11); }
        public static string Text223() { return cache[223] ?? Decode(223, 3149, 8); }
        public static string Text224() { return cache[224] ?? Decode(224, 3157, 13); }
        public static string Text225() { return cache[225] ?? Decode(225, 3170, 8); }
        public static string Text226() { return cache[226] ?? Decode(226, 3178, 14); }
        public static string Text227() { return cache[227] ?? Decode(227, 3192, 8); }
        public static string Text228() { return cache[228] ?? Decode(228, 3200, 16); }
        public static string Text229() { return cache[229] ?? Decode(229, 3216, 8); }
        public static string Text230() { return cache[230] ?? Decode(230, 3224, 17); }
        public static string Text231() { return cache[231] ?? Decode(231, 3241, 8); }
        /// <summary>
        /// 33 bytes from 3249 through 3281. Text233 picks up at 3282.
        /// </summary>
        public static string Text232() { return cache[232] ?? Decode(232, 3249, 33); }
        public static string Text233() { return cache[233] ?? Decode(233, 3282, 8); }
        public static string Text234() { return cache[234] ?? Decode(234, 3290, 23); }
        public static string Text235() { return cache[235] ?? Decode(235, 3313, 8); }
        public static string Text236() { return cache[236] ?? Decode(236, 3321, 13); }
        public static string Text237() { return cache[237] ?? Decode(237, 3334, 8); }
        public static string Text238() { return cache[238] ?? Decode(238, 3342, 13); }
        public static string Text239() { return cache[239] ?? Decode(239, 3355, 8); }
        public static string Text240() { return cache[240] ?? Decode(240, 3363, 29); }
        public static string Text241() { return cache[241] ?? Decode(241, 3392, 8); }
        public static string Text242() { return cache[242] ?? Decode(242, 3400, 14); }
        public static string Text243() { return cache[243] ?? Decode(243, 3414, 8); }
        public static string Text244() { return cache[244] ?? Decode(244, 3422, 29); }
        public static string Text245() { return cache[245] ?? Decode(245, 3451, 8); }
        public static string Text246() { return cache[246] ?? Decode(246, 3459, 15); }
        public static string Text247() { return cache[247] ?? Decode(247, 3474, 8); }
        public static string Text248() { return cache[248] ?? Decode(248, 3482, 17); }
        public static string Text249() { return cache[249] ?? Decode(249, 3499, 8); }
        public static string Text250() { return cache[250] ?? Decode(250, 3507, 14); }
        public static string Text251() { return cache[251] ?? Decode(251, 3521, 8); }
        public static string Text252() { return cache[252] ?? Decode(252, 3529, 7); }
        public static string Text253() { return cache[253] ?? Decode(253, 3536, 8); }
        public static string Text254() { return cache[254] ?? Decode(254, 3544, 13); }
        public static string Text255() { return cache[255] ?? Decode(255, 3557, 8); }
        public static string Text256() { return cache[256] ?? Decode(256, 3565, 26); }
        public static string Text257() { return cache[257] ?? Decode(257, 3591, 8); }
        /// <summary>
        /// 38 bytes at 3599, ending at 3637. Text259 picks up there.
        /// </summary>
        public static string Text258() { return cache[258] ?? Decode(258, 3599, 38); }
        public static string Text259() { return cache[259] ?? Decode(259, 3637, 8); }
        public static string Text260() { return cache[260] ?? Decode(260, 3645, 16); }
        public static string Text261() { return cache[261] ?? Decode(261, 3661, 8); }
        public static string Text262() { return cache[262] ?? Decode(262, 3669, 23); }
        public static string Text263() { return cache[263] ?? Decode(263, 3692, 8); }
        public static string Text264() { return cache[264] ?? Decode(264, 3700, 24); }
        public static string Text265() { return cache[265] ?? Decode(265, 3724, 8); }
        public static string Text266() { return cache[266] ?? Decode(266, 3732, 27); }
        public static string Text267() { return cache[267] ?? Decode(267, 3759, 8); }
        public static string Text268() { return cache[268] ?? Decode(268, 3767, 15); }
        public static string Text269() { return cache[269] ?? Decode(269, 3782, 8); }
        public static string Text270() { return cache[270] ?? Decode(270, 3790, 30); }
        public static string Text271() { return cache[271] ?? Decode(271, 3820, 8); }
        public static string Text272() { return cache[272] ?? Decode(272, 3828, 22); }
        public static string Text273() { return cache[273] ?? Decode(273, 3850, 8); }
        public static string Text274() { return cache[274] ?? Decode(274, 3858, 20); }
        public static string Text275() { return cache[275] ?? Decode(275, 3878, 8); }
        /// <summary>
        /// 3886 + 37 = 3923, where the 8-byte Text277 begins.
        /// </summary>
        public static string Text276() { return cache[276] ?? Decode(276, 3886, 37); }
        public static string Text277() { return cache[277] ?? Decode(277, 3923, 8); }
        public static string Text278() { return cache[278] ?? Decode(278, 3931, 19); }
        public static string Text279() { return cache[279] ?? Decode(279, 3950, 8); }
        public static string Text280() { return cache[280] ?? Decode(280, 3958, 25); }
        public static string Text281() { return cache[281] ?? Decode(281, 3983, 8); }
        public static string Text282() { return cache[282] ?? Decode(282, 3991, 28); }
        public static string Text283() { return cache[283] ?? Decode(283, 4019, 8); }
        public static string Text284() { return cache[284] ?? Decode(284, 4027, 23); }
        public static string Text285() { return cache[285] ?? Decode(285, 4050, 8); }
        public static string Text286() { return cache[286] ?? Decode(286, 4058, 21); }
        public static string Text287() { return cache[287] ?? Decode(287, 4079, 8); }
        public static string Text288() { return cache[288] ?? Decode(288, 4087, 16); }
        public static string Text289() { return cache[289] ?? Decode(289, 4103, 8); }
        public static string Text290() { return cache[290] ?? Decode(290, 4111, 20); }
        public static string Text291() { return cache[291] ?? Decode(291, 4131, 8); }
        public static string Text292() { return cache[292] ?? Decode(292, 4139, 10); }
        public static string Text293() { return cache[293] ?? Decode(293, 4149, 8); }
        public static string Text294() { return cache[294] ?? Decode(294, 4157, 12); }
        public static string Text295() { return cache[295] ?? Decode(295, 4169, 8); }
        public static string Text296() { return cache[296] ?? Decode(296, 4177, 13); }
        public static string Text297() { return cache[297] ?? Decode(297, 4190, 8); }
        public static string Text298() { return cache[298] ?? Decode(298, 4198, 30); }
        public static string Text299() { return cache[299] ?? Decode(299, 4228, 8); }
        /// <summary>
        /// Text298 and Text300 are both 30 bytes, at 4198 and 4236, with Text299's 8 bytes between
        /// them: 4228 + 8 = 4236.
        /// </summary>
        public static string Text300() { return cache[300] ?? Decode(300, 4236, 30); }
        public static string Text301() { return cache[301] ?? Decode(301, 4266, 8); }
        public static string Text302() { return cache[302] ?? Decode(302, 4274, 18); }
        public static string Text303() { return cache[303] ?? Decode(303, 4292, 8); }
        public static string Text304() { return cache[304] ?? Decode(304, 4300, 13); }
        public static string Text305() { return cache[305] ?? Decode(305, 4313, 8); }
        public static string Text306() { return cache[306] ?? Decode(306, 4321, 20); }
        public static string Text307() { return cache[307] ?? Decode(307, 4341, 8); }
        public static string Text308() { return cache[308] ?? Decode(308, 4349, 19); }
        public static string Text309() { return cache[309] ?? Decode(309, 4368, 8); }
        public static string Text310() { return cache[310] ?? Decode(310, 4376, 30); }
        public static string Text311() { return cache[311] ?? Decode(311, 4406, 8); }
        public static string Text312() { return cache[312] ?? Decode(312, 4414, 30); }
        public static string Text313() { return cache[313] ?? Decode(313, 4444, 8); }
        public static string Text314() { return cache[314] ?? Decode(314, 4452, 12); }
        public static string Text315() { return cache[315] ?? Decode(315, 4464, 8); }
        public static string Text316() { return cache[316] ?? Decode(316, 4472, 7); }
        public static string Text317() { return cache[317] ?? Decode(317, 4479, 8); }
        public static string Text318() { return cache[318] ?? Decode(318, 4487, 19); }
        public static string Text319() { return cache[319] ?? Decode(319, 4506, 8); }
        public static string Text320() { return cache[320] ?? Decode(320, 4514, 27); }
        public static string Text321() { return cache[321] ?? Decode(321, 4541, 8); }
        public static string Text322() { return cache[322] ?? Decode(322, 4549, 19); }
        public static string Text323() { return cache[323] ?? Decode(323, 4568, 8); }
        public static string Text324() { return cache[324] ?? Decode(324, 4576, 25); }
        public static string Text325() { return cache[325] ?? Decode(325, 4601, 8); }
        public static string Text326() { return cache[326] ?? Decode(326, 4609, 30); }
        public static string Text327() { return cache[327] ?? Decode(327, 4639, 8); }
        public static string Text328() { return cache[328] ?? Decode(328, 4647, 30); }
        public static string Text329() { return cache[329] ?? Decode(329, 4677, 8); }
        public static string Text330() { return cache[330] ?? Decode(330, 4685, 13); }
        public static string Text331() { return cache[331] ?? Decode(331, 4698, 8); }
        public static string Text332() { return cache[332] ?? Decode(332, 4706, 26); }
        public static string Text333() { return cache[333] ?? Decode(333, 4732, 8); }
        public static string Text334() { return cache[334] ?? Decode(334, 4740, 25); }
        public static string Text335() { return cache[335] ?? Decode(335, 4765, 8); }
        public static string Text336() { return cache[336] ?? Decode(336, 4773, 29); }
        public static string Text337() { return cache[337] ?? Decode(337, 4802, 8); }
        /// <summary>
        /// 4810 + 35 = 4845, where the 8-byte Text339 starts.
        /// </summary>
        public static string Text338() { return cache[338] ?? Decode(338, 4810, 35); }
        public static string Text339() { return cache[339] ?? Decode(339, 4845, 8); }
        public static string Text340() { return cache[340] ?? Decode(340, 4853, 23); }
        public static string Text341() { return cache[341] ?? Decode(341, 4876, 8); }
        public static string Text342() { return cache[342] ?? Decode(342, 4884, 29); }
        public static string Text343() { return cache[343] ?? Decode(343, 4913, 8); }
        public static string Text344() { return cache[344] ?? Decode(344, 4921, 30); }
        public static string Text345() { return cache[345] ?? Decode(345, 4951, 8); }
        public static string Text346() { return cache[346] ?? Decode(346, 4959, 17); }
        public static string Text347() { return cache[347] ?? Decode(347, 4976, 8); }
        public static string Text348() { return cache[348] ?? Decode(348, 4984, 30); }
        public static string Text349() { return cache[349] ?? Decode(349, 5014, 8); }
        public static string Text350() { return cache[350] ?? Decode(350, 5022, 19); }
        public static string Text351() { return cache[351] ?? Decode(351, 5041, 8); }
        public static string Text352() { return cache[352] ?? Decode(352, 5049, 28); }
        public static string Text353() { return cache[353] ?? Decode(353, 5077, 8); }
        public static string Text354() { return cache[354] ?? Decode(354, 5085, 23); }
        public static string Text355() { return cache[355] ?? Decode(355, 5108, 8); }
        /// <summary>
        /// Text355, Text356 and Text357 are three 8-byte spans in a row, at 5108, 5116 and 5124,
        /// ending at 5132.
        /// </summary>
        public static string Text356() { return cache[356] ?? Decode(356, 5116, 8); }
        public static string Text357() { return cache[357] ?? Decode(357, 5124, 8); }
        public static string Text358() { return cache[358] ?? Decode(358, 5132, 9); }
        public static string Text359() { return cache[359] ?? Decode(359, 5141, 8); }
        public static string Text360() { return cache[360] ?? Decode(360, 5149, 15); }
        public static string Text361() { return cache[361] ?? Decode(361, 5164, 8); }
        /// <summary>
        /// The last entry covers bytes 5172 to 5179, so data needs at least 5180 bytes and cache at
        /// least 363 slots. A new entry would take slot 363 at offset 5180, and both arrays would
        /// have to grow to fit it.
        /// </summary>
        public static string Text362() { return cache[362] ?? Decode(362, 5172, 8); }
    }
}
