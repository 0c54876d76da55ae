/*
 * Serves a fixed set of strings by index from one shared UTF-8 byte buffer, decoding each string
 * on its first request and caching it. Each numbered accessor pairs cache slot n with a fixed byte
 * offset and byte length into data, and calls Decode only while that slot is still null. Decode
 * turns the byte slice into a string, stores it in the slot and returns it, so every later call is
 * a single array read. Both static arrays must be assigned before any accessor runs: data must be
 * long enough for the last slice (7550 + 13 = 7563 bytes) and cache must have at least 363 slots.
 * Slices are laid end to end, so each offset equals the previous offset plus the previous length.
 */
namespace PluginStrings {
    using System.Runtime.InteropServices;
    using System.Text;

    [StructLayout(LayoutKind.Auto, CharSet=CharSet.Auto)]
    internal partial class StringPool {
        
        /// <summary>
        /// Holds the UTF-8 bytes of every pooled string back to back, with no separators or length
        /// prefixes, so only the offset and length fixed in each accessor mark where one string
        /// ends. Accessors only read it. If it is replaced after some slots are filled, those slots
        /// keep the strings decoded from the earlier bytes.
        /// </summary>
        internal static byte[] data;
        
        /// <summary>
        /// Slot n holds the result of StringN once that accessor has been called, and null before
        /// that. A null slot is the only thing that triggers decoding. The highest index written is
        /// 362, so a shorter array makes the later accessors throw IndexOutOfRangeException.
        /// </summary>
        internal static string[] cache;
        
        /// <summary>
        /// Decodes length bytes of data starting at offset as UTF-8, writes the string into
        /// cache[index] and returns it, so the caller's ?? expression yields the same value the
        /// slot now holds. It does not check whether the slot is already filled; the caller's null
        /// test decides that. The counts are bytes, not characters, so a 4-byte slice can decode to
        /// fewer than 4 chars when it holds multi-byte sequences.
        /// </summary>
        private static string Decode(int index, int offset, int length) {
            // Encoding.UTF8 substitutes the replacement character for invalid sequences instead of
            // throwing, so a slice that starts or ends inside a multi-byte character yields
            // altered text rather than an error. If offset plus length runs past the end of data,
            // GetString throws ArgumentOutOfRangeException before anything is cached.
            string value = System.Text.Encoding.UTF8.GetString(data, offset, length);
            // Storing the string before returning it is what makes later calls cheap, because the
            // next call for this index finds a non-null slot. Two threads that both see null may
            // each decode and store. The strings are equal in content and the last write stays,
            // but the two callers may hold different instances.
            cache[index] = value;
            return value;
        }
        
        /// <summary>
        /// Reads the first slice, bytes 0 through 27, 28 bytes in all. String1 starts at 28 because
        /// each offset runs on from the end of the previous slice.
        /// </summary>
        public static string String0() {
            return cache[0] ?? Decode(0, 0, 28);
        }
        
        /// <summary>
        /// On the first call cache[1] is null, so Decode(1, 28, 2) reads bytes 28 and 29 and fills
        /// the slot. A second call returns cache[1] without touching data.
        /// </summary>
        public static string String1() {
            return cache[1] ?? Decode(1, 28, 2);
        }
        
        /// <summary>
        /// Covers bytes 30 through 45. 30 + 16 = 46 is exactly where String3 begins.
        /// </summary>
        public static string String2() {
            return cache[2] ?? Decode(2, 30, 16);
        }
        
        public static string String3() {
            return cache[3] ?? Decode(3, 46, 2);
        }
        
        public static string String4() {
            return cache[4] ?? Decode(4, 48, 2);
        }
        
        /// <summary>
        /// Reads fourteen bytes from 50. The returned string's Length is 14 only if every one of
        /// those bytes is a single-byte character.
        /// </summary>
        public static string String5() {
            return cache[5] ?? Decode(5, 50, 14);
        }
        
        public static string String6() {
            return cache[6] ?? Decode(6, 64, 4);
        }
        
        public static string String7() {
            return cache[7] ?? Decode(7, 68, 8);
        }
        
        public static string String8() {
            return cache[8] ?? Decode(8, 76, 2);
        }
        
        /// <summary>
        /// Reads a one-byte slice at 78. One byte decodes to one character when it is below 0x80.
        /// Otherwise it is an incomplete sequence and becomes a replacement character.
        /// </summary>
        public static string String9() {
            return cache[9] ?? Decode(9, 78, 1);
        }
        
        /// <summary>
        /// Starts at 79, which is 78 + 1, right after String9's single byte. Changing any earlier
        /// length without shifting every later offset would make this slice and all the ones after
        /// it read the wrong bytes.
        /// </summary>
        public static string String10() {
            return cache[10] ?? Decode(10, 79, 19);
        }
        
        public static string String11() {
            return cache[11] ?? Decode(11, 98, 17);
        }
        
        /// <summary>
        /// Reads one of the long slices, 173 bytes from 115 through 287, in a single GetString call
        /// the first time. No further decoding happens while cache[12] stays set.
        /// </summary>
        public static string String12() {
            return cache[12] ?? Decode(12, 115, 173);
        }
        
        public static string String13() {
            return cache[13] ?? Decode(13, 288, 18);
        }
        
        public static string String14() {
            return cache[14] ?? Decode(14, 306, 21);
        }
        
        public static string String15() {
            return cache[15] ?? Decode(15, 327, 12);
        }
        
        public static string String16() {
            return cache[16] ?? Decode(16, 339, 20);
        }
        
        /// <summary>
        /// Reads four bytes at 359, the offset that String16's slice ends on (339 + 20).
        /// </summary>
        public static string String17() {
            return cache[17] ?? Decode(17, 359, 4);
        }
        
        public static string String18() {
            return cache[18] ?? Decode(18, 363, 8);
        }
        
        public static string String19() {
            return cache[19] ?? Decode(19, 371, 16);
        }
        
        /// <summary>
        /// Reads seven bytes from 387, that is bytes 387 to 393. String21 therefore begins at 394.
        /// </summary>
        public static string String20() {
            return cache[20] ?? Decode(20, 387, 7);
        }
        
        public static string String21() {
            return cache[21] ?? Decode(21, 394, 14);
        }
        
        public static string String22() {
            return cache[22] ?? Decode(22, 408, 8);
        }
        
        public static string String23() {
            return cache[23] ?? Decode(23, 416, 9);
        }
        
        public static string String24() {
            return cache[24] ?? Decode(24, 425, 7);
        }
        
        public static string String25() {
            return cache[25] ?? Decode(25, 432, 3);
        }
        
        public static string String26() {
            return cache[26] ?? Decode(26, 435, 8);
        }
        
        public static string String27() {
            return cache[27] ?? Decode(27, 443, 6);
        }
        
        public static string String28() {
            return cache[28] ?? Decode(28, 449, 11);
        }
        
        public static string String29() {
            return cache[29] ?? Decode(29, 460, 12);
        }
        
        public static string String30() {
            return cache[30] ?? Decode(30, 472, 15);
        }
        
        public static string String31() {
            return cache[31] ?? Decode(31, 487, 8);
        }
        
        /// <summary>
        /// Reads bytes 495 to 503. The nine-byte count comes from the span between this offset and
        /// String33's offset of 504.
        /// </summary>
        public static string String32() {
            return cache[32] ?? Decode(32, 495, 9);
        }
        
        public static string String33() {
            return cache[33] ?? Decode(33, 504, 10);
        }
        
        public static string String34() {
            return cache[34] ?? Decode(34, 514, 11);
        }
        
        public static string String35() {
            return cache[35] ?? Decode(35, 525, 16);
        }
        
        public static string String36() {
            return cache[36] ?? Decode(36, 541, 17);
        }
        
        public static string String37() {
            return cache[37] ?? Decode(37, 558, 8);
        }
        
        public static string String38() {
            return cache[38] ?? Decode(38, 566, 7);
        }
        
        public static string String39() {
            return cache[39] ?? Decode(39, 573, 10);
        }
        
        /// <summary>
        /// Reads 43 bytes from 583 and ends at 625, so String41 picks up at 626.
        /// </summary>
        public static string String40() {
            return cache[40] ?? Decode(40, 583, 43);
        }
        
        /// <summary>
        /// Reads 172 bytes from 626 through 797. Slots fill only through their own accessor, so
        /// calling String40 does not decode this slice.
        /// </summary>
        public static string String41() {
            return cache[41] ?? Decode(41, 626, 172);
        }
        
        public static string String42() {
            return cache[42] ?? Decode(42, 798, 12);
        }
        
        public static string String43() {
            return cache[43] ?? Decode(43, 810, 9);
        }
        
        /// <summary>
        /// Reads five bytes from 819 through 823. If any of them begins a multi-byte sequence, the
        /// decoded string is shorter than five characters.
        /// </summary>
        public static string String44() {
            return cache[44] ?? Decode(44, 819, 5);
        }
        
        public static string String45() {
            return cache[45] ?? Decode(45, 824, 11);
        }
        
        public static string String46() {
            return cache[46] ?? Decode(46, 835, 4);
        }
        
        public static string String47() {
            return cache[47] ?? Decode(47, 839, 9);
        }
        
        /// <summary>
        /// Reads 22 bytes from 848 through 869, ending just before String49's single byte at 870.
        /// </summary>
        public static string String48() {
            return cache[48] ?? Decode(48, 848, 22);
        }
        
        public static string String49() {
            return cache[49] ?? Decode(49, 870, 1);
        }
        
        public static string String50() {
            return cache[50] ?? Decode(50, 871, 16);
        }
        
        public static string String51() {
            return cache[51] ?? Decode(51, 887, 17);
        }
        
        public static string String52() {
            return cache[52] ?? Decode(52, 904, 6);
        }
        
        public static string String53() {
            return cache[53] ?? Decode(53, 910, 6);
        }
        
        public static string String54() {
            return cache[54] ?? Decode(54, 916, 20);
        }
        
        public static string String55() {
            return cache[55] ?? Decode(55, 936, 8);
        }
        
        public static string String56() {
            return cache[56] ?? Decode(56, 944, 17);
        }
        
        public static string String57() {
            return cache[57] ?? Decode(57, 961, 23);
        }
        
        /// <summary>
        /// Reads nine bytes from 984. Like every accessor, it runs Decode at most once per thread
        /// race; afterwards only the cached string is returned.
        /// </summary>
        public static string String58() {
            return cache[58] ?? Decode(58, 984, 9);
        }
        
        public static string String59() {
            return cache[59] ?? Decode(59, 993, 17);
        }
        
        /// <summary>
        /// Reads 41 bytes from 1010 through 1050. String61 continues at 1051.
        /// </summary>
        public static string String60() {
            return cache[60] ?? Decode(60, 1010, 41);
        }
        
        public static string String61() {
            return cache[61] ?? Decode(61, 1051, 13);
        }
        
        public static string String62() {
            return cache[62] ?? Decode(62, 1064, 5);
        }
        
        /// <summary>
        /// Has length 0 at offset 1069, so GetString reads no bytes and returns an empty, non-null
        /// string. That string is cached, so the slot counts as filled after one call like every
        /// other slot.
        /// </summary>
        public static string String63() {
            return cache[63] ?? Decode(63, 1069, 0);
        }
        
        /// <summary>
        /// Shares offset 1069 with String63 because the zero-length slice before it takes up no
        /// bytes. This accessor reads the single byte at 1069, and String65 starts at 1070.
        /// </summary>
        public static string String64() {
            return cache[64] ?? Decode(64, 1069, 1);
        }
        
        public static string String65() {
            return cache[65] ?? Decode(65, 1070, 9);
        }
        
        public static string String66() {
            return cache[66] ?? Decode(66, 1079, 7);
        }
        
        public static string String67() {
            return cache[67] ?? Decode(67, 1086, 1);
        }
        
        public static string String68() {
            return cache[68] ?? Decode(68, 1087, 3);
        }
        
        public static string String69() {
            return cache[69] ?? Decode(69, 1090, 31);
        }
        
        /// <summary>
        /// Reads ten bytes from 1121. Since cache[70] starts null, the first call pays for decoding
        /// and later calls do not.
        /// </summary>
        public static string String70() {
            return cache[70] ?? Decode(70, 1121, 10);
        }
        
        public static string String71() {
            return cache[71] ?? Decode(71, 1131, 11);
        }
        
        /// <summary>
        /// Reads 153 bytes from 1142 through 1294. String73 follows at 1295.
        /// </summary>
        public static string String72() {
            return cache[72] ?? Decode(72, 1142, 153);
        }
        
        public static string String73() {
            return cache[73] ?? Decode(73, 1295, 10);
        }
        
        public static string String74() {
            return cache[74] ?? Decode(74, 1305, 11);
        }
        
        public static string String75() {
            return cache[75] ?? Decode(75, 1316, 15);
        }
        
        public static string String76() {
            return cache[76] ?? Decode(76, 1331, 16);
        }
        
        public static string String77() {
            return cache[77] ?? Decode(77, 1347, 10);
        }
        
        public static string String78() {
            return cache[78] ?? Decode(78, 1357, 11);
        }
        
        public static string String79() {
            return cache[79] ?? Decode(79, 1368, 15);
        }
        
        public static string String80() {
            return cache[80] ?? Decode(80, 1383, 16);
        }
        
        public static string String81() {
            return cache[81] ?? Decode(81, 1399, 11);
        }
        
        public static string String82() {
            return cache[82] ?? Decode(82, 1410, 4);
        }
        
        public static string String83() {
            return cache[83] ?? Decode(83, 1414, 4);
        }
        
        public static string String84() {
            return cache[84] ?? Decode(84, 1418, 12);
        }
        
        public static string String85() {
            return cache[85] ?? Decode(85, 1430, 13);
        }
        
        /// <summary>
        /// Reads thirteen bytes from 1443. Its neighbour String85 also has length 13, and 1430 + 13
        /// = 1443 ties the two together.
        /// </summary>
        public static string String86() {
            return cache[86] ?? Decode(86, 1443, 13);
        }
        
        public static string String87() {
            return cache[87] ?? Decode(87, 1456, 12);
        }
        
        public static string String88() {
            return cache[88] ?? Decode(88, 1468, 14);
        }
        
        public static string String89() {
            return cache[89] ?? Decode(89, 1482, 14);
        }
        
        public static string String90() {
            return cache[90] ?? Decode(90, 1496, 16);
        }
        
        public static string String91() {
            return cache[91] ?? Decode(91, 1512, 4);
        }
        
        public static string String92() {
            return cache[92] ?? Decode(92, 1516, 7);
        }
        
        public static string String93() {
            return cache[93] ?? Decode(93, 1523, 5);
        }
        
        public static string String94() {
            return cache[94] ?? Decode(94, 1528, 12);
        }
        
        public static string String95() {
            return cache[95] ?? Decode(95, 1540, 9);
        }
        
        /// <summary>
        /// Reads six bytes from 1549 through 1554. String97's longer 22-byte slice starts at 1555.
        /// </summary>
        public static string String96() {
            return cache[96] ?? Decode(96, 1549, 6);
        }
        
        public static string String97() {
            return cache[97] ?? Decode(97, 1555, 22);
        }
        
        public static string String98() {
            return cache[98] ?? Decode(98, 1577, 3);
        }
        
        public static string String99() {
            return cache[99] ?? Decode(99, 1580, 8);
        }
        
        public static string String100() {
            return cache[100] ?? Decode(100, 1588, 8);
        }
        
        public static string String101() {
            return cache[101] ?? Decode(101, 1596, 8);
        }
        
        public static string String102() {
            return cache[102] ?? Decode(102, 1604, 11);
        }
        
        public static string String103() {
            return cache[103] ?? Decode(103, 1615, 7);
        }
        
        /// <summary>
        /// Reads exactly one byte, at 1622, and String105 reads only the byte at 1623. A character
        /// encoded in two bytes could not span these two slices without each producing a
        /// replacement character.
        /// </summary>
        public static string String104() {
            return cache[104] ?? Decode(104, 1622, 1);
        }
        
        public static string String105() {
            return cache[105] ?? Decode(105, 1623, 1);
        }
        
        public static string String106() {
            return cache[106] ?? Decode(106, 1624, 2);
        }
        
        /// <summary>
        /// Reads two bytes at 1626 and 1627. It is one of three consecutive two-byte slices,
        /// String106 to String108, at 1624, 1626 and 1628.
        /// </summary>
        public static string String107() {
            return cache[107] ?? Decode(107, 1626, 2);
        }
        
        public static string String108() {
            return cache[108] ?? Decode(108, 1628, 2);
        }
        
        public static string String109() {
            return cache[109] ?? Decode(109, 1630, 6);
        }
        
        public static string String110() {
            return cache[110] ?? Decode(110, 1636, 1);
        }
        
        public static string String111() {
            return cache[111] ?? Decode(111, 1637, 10);
        }
        
        public static string String112() {
            return cache[112] ?? Decode(112, 1647, 11);
        }
        
        /// <summary>
        /// Reads 176 bytes from 1658 through 1833.
        /// </summary>
        public static string String113() {
            return cache[113] ?? Decode(113, 1658, 176);
        }
        
        /// <summary>
        /// Reads the byte at 1834. It is the first of four one-byte slices, String114 to String117,
        /// at 1834, 1835, 1836 and 1837, each cached in its own slot.
        /// </summary>
        public static string String114() {
            return cache[114] ?? Decode(114, 1834, 1);
        }
        
        public static string String115() {
            return cache[115] ?? Decode(115, 1835, 1);
        }
        
        public static string String116() {
            return cache[116] ?? Decode(116, 1836, 1);
        }
        
        public static string String117() {
            return cache[117] ?? Decode(117, 1837, 1);
        }
        
        /// <summary>
        /// Begins at 1838, one past the last of those four single bytes, and reads 14 bytes through
        /// 1851.
        /// </summary>
        public static string String118() {
            return cache[118] ?? Decode(118, 1838, 14);
        }
        
        public static string String119() {
            return cache[119] ?? Decode(119, 1852, 18);
        }
        
        public static string String120() {
            return cache[120] ?? Decode(120, 1870, 18);
        }
        
        public static string String121() {
            return cache[121] ?? Decode(121, 1888, 4);
        }
        
        /// <summary>
        /// Reads four bytes at 1892, directly after String121's four bytes at 1888.
        /// </summary>
        public static string String122() {
            return cache[122] ?? Decode(122, 1892, 4);
        }
        
        public static string String123() {
            return cache[123] ?? Decode(123, 1896, 10);
        }
        
        public static string String124() {
            return cache[124] ?? Decode(124, 1906, 6);
        }
        
        public static string String125() {
            return cache[125] ?? Decode(125, 1912, 23);
        }
        
        public static string String126() {
            return cache[126] ?? Decode(126, 1935, 18);
        }
        
        public static string String127() {
            return cache[127] ?? Decode(127, 1953, 17);
        }
        
        /// <summary>
        /// Reads 175 bytes from 1970 through 2144, so String129 starts at 2145.
        /// </summary>
        public static string String128() {
            return cache[128] ?? Decode(128, 1970, 175);
        }
        
        public static string String129() {
            return cache[129] ?? Decode(129, 2145, 23);
        }
        
        public static string String130() {
            return cache[130] ?? Decode(130, 2168, 13);
        }
        
        public static string String131() {
            return cache[131] ?? Decode(131, 2181, 20);
        }
        
        /// <summary>
        /// Reads 23 bytes from 2201, the same length as String129's slice but over different bytes.
        /// </summary>
        public static string String132() {
            return cache[132] ?? Decode(132, 2201, 23);
        }
        
        public static string String133() {
            return cache[133] ?? Decode(133, 2224, 17);
        }
        
        public static string String134() {
            return cache[134] ?? Decode(134, 2241, 8);
        }
        
        public static string String135() {
            return cache[135] ?? Decode(135, 2249, 20);
        }
        
        /// <summary>
        /// Reads 168 bytes from 2269 through 2436.
        /// </summary>
        public static string String136() {
            return cache[136] ?? Decode(136, 2269, 168);
        }
        
        public static string String137() {
            return cache[137] ?? Decode(137, 2437, 14);
        }
        
        public static string String138() {
            return cache[138] ?? Decode(138, 2451, 16);
        }
        
        public static string String139() {
            return cache[139] ?? Decode(139, 2467, 14);
        }
        
        public static string String140() {
            return cache[140] ?? Decode(140, 2481, 24);
        }
        
        public static string String141() {
            return cache[141] ?? Decode(141, 2505, 3);
        }
        
        public static string String142() {
            return cache[142] ?? Decode(142, 2508, 16);
        }
        
        public static string String143() {
            return cache[143] ?? Decode(143, 2524, 21);
        }
        
        /// <summary>
        /// Reads five bytes from 2545 through 2549. String145 through String149 then take four
        /// bytes each, at 2550, 2554 (nine bytes) and so on.
        /// </summary>
        public static string String144() {
            return cache[144] ?? Decode(144, 2545, 5);
        }
        
        public static string String145() {
            return cache[145] ?? Decode(145, 2550, 4);
        }
        
        public static string String146() {
            return cache[146] ?? Decode(146, 2554, 9);
        }
        
        public static string String147() {
            return cache[147] ?? Decode(147, 2563, 4);
        }
        
        public static string String148() {
            return cache[148] ?? Decode(148, 2567, 4);
        }
        
        public static string String149() {
            return cache[149] ?? Decode(149, 2571, 4);
        }
        
        /// <summary>
        /// Reads two bytes at 2575 and 2576. String151 and String152 then take three bytes each, at
        /// 2577 and 2580.
        /// </summary>
        public static string String150() {
            return cache[150] ?? Decode(150, 2575, 2);
        }
        
        public static string String151() {
            return cache[151] ?? Decode(151, 2577, 3);
        }
        
        public static string String152() {
            return cache[152] ?? Decode(152, 2580, 3);
        }
        
        public static string String153() {
            return cache[153] ?? Decode(153, 2583, 4);
        }
        
        public static string String154() {
            return cache[154] ?? Decode(154, 2587, 7);
        }
        
        public static string String155() {
            return cache[155] ?? Decode(155, 2594, 6);
        }
        
        public static string String156() {
            return cache[156] ?? Decode(156, 2600, 10);
        }
        
        public static string String157() {
            return cache[157] ?? Decode(157, 2610, 10);
        }
        
        /// <summary>
        /// Reads six bytes from 2620, ending at 2625.
        /// </summary>
        public static string String158() {
            return cache[158] ?? Decode(158, 2620, 6);
        }
        
        public static string String159() {
            return cache[159] ?? Decode(159, 2626, 5);
        }
        
        public static string String160() {
            return cache[160] ?? Decode(160, 2631, 9);
        }
        
        public static string String161() {
            return cache[161] ?? Decode(161, 2640, 12);
        }
        
        public static string String162() {
            return cache[162] ?? Decode(162, 2652, 9);
        }
        
        public static string String163() {
            return cache[163] ?? Decode(163, 2661, 13);
        }
        
        public static string String164() {
            return cache[164] ?? Decode(164, 2674, 10);
        }
        
        public static string String165() {
            return cache[165] ?? Decode(165, 2684, 14);
        }
        
        public static string String166() {
            return cache[166] ?? Decode(166, 2698, 16);
        }
        
        public static string String167() {
            return cache[167] ?? Decode(167, 2714, 21);
        }
        
        public static string String168() {
            return cache[168] ?? Decode(168, 2735, 5);
        }
        
        /// <summary>
        /// Reads seven bytes from 2740 through 2746.
        /// </summary>
        public static string String169() {
            return cache[169] ?? Decode(169, 2740, 7);
        }
        
        public static string String170() {
            return cache[170] ?? Decode(170, 2747, 14);
        }
        
        public static string String171() {
            return cache[171] ?? Decode(171, 2761, 16);
        }
        
        public static string String172() {
            return cache[172] ?? Decode(172, 2777, 4);
        }
        
        public static string String173() {
            return cache[173] ?? Decode(173, 2781, 6);
        }
        
        public static string String174() {
            return cache[174] ?? Decode(174, 2787, 5);
        }
        
        public static string String175() {
            return cache[175] ?? Decode(175, 2792, 7);
        }
        
        public static string String176() {
            return cache[176] ?? Decode(176, 2799, 7);
        }
        
        /// <summary>
        /// Reads 175 bytes from 2806 through 2980, the same length as String128's slice.
        /// </summary>
        public static string String177() {
            return cache[177] ?? Decode(177, 2806, 175);
        }
        
        public static string String178() {
            return cache[178] ?? Decode(178, 2981, 22);
        }
        
        /// <summary>
        /// Reads 35 bytes from 3003 through 3037.
        /// </summary>
        public static string String179() {
            return cache[179] ?? Decode(179, 3003, 35);
        }
        
        public static string String180() {
            return cache[180] ?? Decode(180, 3038, 11);
        }
        
        public static string String181() {
            return cache[181] ?? Decode(181, 3049, 12);
        }
        
        public static string String182() {
            return cache[182] ?? Decode(182, 3061, 27);
        }
        
        public static string String183() {
            return cache[183] ?? Decode(183, 3088, 17);
        }
        
        /// <summary>
        /// Reads 20 bytes from 3105. String185 follows at 3125.
        /// </summary>
        public static string String184() {
            return cache[184] ?? Decode(184, 3105, 20);
        }
        
        public static string String185() {
            return cache[185] ?? Decode(185, 3125, 21);
        }
        
        public static string String186() {
            return cache[186] ?? Decode(186, 3146, 12);
        }
        
        public static string String187() {
            return cache[187] ?? Decode(187, 3158, 14);
        }
        
        public static string String188() {
            return cache[188] ?? Decode(188, 3172, 19);
        }
        
        public static string String189() {
            return cache[189] ?? Decode(189, 3191, 22);
        }
        
        public static string String190() {
            return cache[190] ?? Decode(190, 3213, 13);
        }
        
        public static string String191() {
            return cache[191] ?? Decode(191, 3226, 17);
        }
        
        public static string String192() {
            return cache[192] ?? Decode(192, 3243, 13);
        }
        
        public static string String193() {
            return cache[193] ?? Decode(193, 3256, 15);
        }
        
        public static string String194() {
            return cache[194] ?? Decode(194, 3271, 24);
        }
        
        /// <summary>
        /// Reads 22 bytes from 3295 through 3316.
        /// </summary>
        public static string String195() {
            return cache[195] ?? Decode(195, 3295, 22);
        }
        
        public static string String196() {
            return cache[196] ?? Decode(196, 3317, 24);
        }
        
        public static string String197() {
            return cache[197] ?? Decode(197, 3341, 7);
        }
        
        public static string String198() {
            return cache[198] ?? Decode(198, 3348, 7);
        }
        
        public static string String199() {
            return cache[199] ?? Decode(199, 3355, 8);
        }
        
        public static string String200() {
            return cache[200] ?? Decode(200, 3363, 5);
        }
        
        public static string String201() {
            return cache[201] ?? Decode(201, 3368, 6);
        }
        
        public static string String202() {
            return cache[202] ?? Decode(202, 3374, 6);
        }
        
        public static string String203() {
            return cache[203] ?? Decode(203, 3380, 7);
        }
        
        public static string String204() {
            return cache[204] ?? Decode(204, 3387, 7);
        }
        
        /// <summary>
        /// Reads the third of five back-to-back seven-byte slices, String203 to String207, at 3380,
        /// 3387, 3394, 3401 and 3408. The offsets step by 7.
        /// </summary>
        public static string String205() {
            return cache[205] ?? Decode(205, 3394, 7);
        }
        
        public static string String206() {
            return cache[206] ?? Decode(206, 3401, 7);
        }
        
        public static string String207() {
            return cache[207] ?? Decode(207, 3408, 7);
        }
        
        public static string String208() {
            return cache[208] ?? Decode(208, 3415, 6);
        }
        
        public static string String209() {
            return cache[209] ?? Decode(209, 3421, 7);
        }
        
        public static string String210() {
            return cache[210] ?? Decode(210, 3428, 7);
        }
        
        public static string String211() {
            return cache[211] ?? Decode(211, 3435, 8);
        }
        
        public static string String212() {
            return cache[212] ?? Decode(212, 3443, 8);
        }
        
        /// <summary>
        /// Reads eight bytes at 3451, the last of three eight-byte slices that start at 3435, 3443
        /// and 3451.
        /// </summary>
        public static string String213() {
            return cache[213] ?? Decode(213, 3451, 8);
        }
        
        public static string String214() {
            return cache[214] ?? Decode(214, 3459, 9);
        }
        
        public static string String215() {
            return cache[215] ?? Decode(215, 3468, 10);
        }
        
        public static string String216() {
            return cache[216] ?? Decode(216, 3478, 10);
        }
        
        public static string String217() {
            return cache[217] ?? Decode(217, 3488, 4);
        }
        
        public static string String218() {
            return cache[218] ?? Decode(218, 3492, 4);
        }
        
        public static string String219() {
            return cache[219] ?? Decode(219, 3496, 6);
        }
        
        public static string String220() {
            return cache[220] ?? Decode(220, 3502, 8);
        }
        
        public static string String221() {
            return cache[221] ?? Decode(221, 3510, 11);
        }
        
        /// <summary>
        /// Reads 24 bytes from 3521 through 3544.
        /// </summary>
        public static string String222() {
            return cache[222] ?? Decode(222, 3521, 24);
        }
        
        public static string String223() {
            return cache[223] ?? Decode(223, 3545, 23);
        }
        
        public static string String224() {
            return cache[224] ?? Decode(224, 3568, 9);
        }
        
        public static string String225() {
            return cache[225] ?? Decode(225, 3577, 5);
        }
        
        public static string String226() {
            return cache[226] ?? Decode(226, 3582, 16);
        }
        
        public static string String227() {
            return cache[227] ?? Decode(227, 3598, 4);
        }
        
        /// <summary>
        /// Reads 165 bytes from 3602 through 3766.
        /// </summary>
        public static string String228() {
            return cache[228] ?? Decode(228, 3602, 165);
        }
        
        public static string String229() {
            return cache[229] ?? Decode(229, 3767, 12);
        }
        
        public static string String230() {
            return cache[230] ?? Decode(230, 3779, 11);
        }
        
        public static string String231() {
            return cache[231] ?? Decode(231, 3790, 5);
        }
        
        public static string String232() {
            return cache[232] ?? Decode(232, 3795, 14);
        }
        
        public static string String233() {
            return cache[233] ?? Decode(233, 3809, 15);
        }
        
        public static string String234() {
            return cache[234] ?? Decode(234, 3824, 9);
        }
        
        public static string String235() {
            return cache[235] ?? Decode(235, 3833, 15);
        }
        
        /// <summary>
        /// Reads 42 bytes from 3848 through 3889.
        /// </summary>
        public static string String236() {
            return cache[236] ?? Decode(236, 3848, 42);
        }
        
        public static string String237() {
            return cache[237] ?? Decode(237, 3890, 8);
        }
        
        public static string String238() {
            return cache[238] ?? Decode(238, 3898, 13);
        }
        
        public static string String239() {
            return cache[239] ?? Decode(239, 3911, 8);
        }
        
        public static string String240() {
            return cache[240] ?? Decode(240, 3919, 27);
        }
        
        /// <summary>
        /// Reads 27 bytes from 3946, directly after String240's 27 bytes at 3919.
        /// </summary>
        public static string String241() {
            return cache[241] ?? Decode(241, 3946, 27);
        }
        
        public static string String242() {
            return cache[242] ?? Decode(242, 3973, 34);
        }
        
        public static string String243() {
            return cache[243] ?? Decode(243, 4007, 11);
        }
        
        public static string String244() {
            return cache[244] ?? Decode(244, 4018, 11);
        }
        
        public static string String245() {
            return cache[245] ?? Decode(245, 4029, 9);
        }
        
        public static string String246() {
            return cache[246] ?? Decode(246, 4038, 26);
        }
        
        public static string String247() {
            return cache[247] ?? Decode(247, 4064, 31);
        }
        
        public static string String248() {
            return cache[248] ?? Decode(248, 4095, 15);
        }
        
        /// <summary>
        /// Reads 190 bytes from 4110 through 4299.
        /// </summary>
        public static string String249() {
            return cache[249] ?? Decode(249, 4110, 190);
        }
        
        public static string String250() {
            return cache[250] ?? Decode(250, 4300, 8);
        }
        
        public static string String251() {
            return cache[251] ?? Decode(251, 4308, 22);
        }
        
        public static string String252() {
            return cache[252] ?? Decode(252, 4330, 14);
        }
        
        public static string String253() {
            return cache[253] ?? Decode(253, 4344, 12);
        }
        
        public static string String254() {
            return cache[254] ?? Decode(254, 4356, 12);
        }
        
        public static string String255() {
            return cache[255] ?? Decode(255, 4368, 11);
        }
        
        /// <summary>
        /// Reads twelve bytes from 4379 through 4390.
        /// </summary>
        public static string String256() {
            return cache[256] ?? Decode(256, 4379, 12);
        }
        
        public static string String257() {
            return cache[257] ?? Decode(257, 4391, 11);
        }
        
        public static string String258() {
            return cache[258] ?? Decode(258, 4402, 14);
        }
        
        public static string String259() {
            return cache[259] ?? Decode(259, 4416, 10);
        }
        
        /// <summary>
        /// Reads 169 bytes from 4426 through 4594.
        /// </summary>
        public static string String260() {
            return cache[260] ?? Decode(260, 4426, 169);
        }
        
        public static string String261() {
            return cache[261] ?? Decode(261, 4595, 10);
        }
        
        public static string String262() {
            return cache[262] ?? Decode(262, 4605, 14);
        }
        
        public static string String263() {
            return cache[263] ?? Decode(263, 4619, 13);
        }
        
        public static string String264() {
            return cache[264] ?? Decode(264, 4632, 13);
        }
        
        public static string String265() {
            return cache[265] ?? Decode(265, 4645, 10);
        }
        
        public static string String266() {
            return cache[266] ?? Decode(266, 4655, 17);
        }
        
        /// <summary>
        /// Reads eleven bytes from 4672, followed by another eleven-byte slice, String268, at 4683.
        /// </summary>
        public static string String267() {
            return cache[267] ?? Decode(267, 4672, 11);
        }
        
        public static string String268() {
            return cache[268] ?? Decode(268, 4683, 11);
        }
        
        public static string String269() {
            return cache[269] ?? Decode(269, 4694, 3);
        }
        
        public static string String270() {
            return cache[270] ?? Decode(270, 4697, 9);
        }
        
        /// <summary>
        /// Reads 198 bytes from 4706 through 4903.
        /// </summary>
        public static string String271() {
            return cache[271] ?? Decode(271, 4706, 198);
        }
        
        public static string String272() {
            return cache[272] ?? Decode(272, 4904, 16);
        }
        
        public static string String273() {
            return cache[273] ?? Decode(273, 4920, 5);
        }
        
        public static string String274() {
            return cache[274] ?? Decode(274, 4925, 6);
        }
        
        public static string String275() {
            return cache[275] ?? Decode(275, 4931, 3);
        }
        
        /// <summary>
        /// Reads 207 bytes from 4934. Since 4934 + 207 = 5141, String277 starts there.
        /// </summary>
        public static string String276() {
            return cache[276] ?? Decode(276, 4934, 207);
        }
        
        /// <summary>
        /// Reads 198 bytes from 5141 through 5338.
        /// </summary>
        public static string String277() {
            return cache[277] ?? Decode(277, 5141, 198);
        }
        
        /// <summary>
        /// Reads 50 bytes from 5339 through 5388.
        /// </summary>
        public static string String278() {
            return cache[278] ?? Decode(278, 5339, 50);
        }
        
        /// <summary>
        /// Reads 207 bytes from 5389 through 5595.
        /// </summary>
        public static string String279() {
            return cache[279] ?? Decode(279, 5389, 207);
        }
        
        public static string String280() {
            return cache[280] ?? Decode(280, 5596, 16);
        }
        
        public static string String281() {
            return cache[281] ?? Decode(281, 5612, 10);
        }
        
        public static string String282() {
            return cache[282] ?? Decode(282, 5622, 10);
        }
        
        public static string String283() {
            return cache[283] ?? Decode(283, 5632, 10);
        }
        
        public static string String284() {
            return cache[284] ?? Decode(284, 5642, 15);
        }
        
        public static string String285() {
            return cache[285] ?? Decode(285, 5657, 11);
        }
        
        /// <summary>
        /// Reads nine bytes from 5668 through 5676.
        /// </summary>
        public static string String286() {
            return cache[286] ?? Decode(286, 5668, 9);
        }
        
        public static string String287() {
            return cache[287] ?? Decode(287, 5677, 10);
        }
        
        public static string String288() {
            return cache[288] ?? Decode(288, 5687, 8);
        }
        
        public static string String289() {
            return cache[289] ?? Decode(289, 5695, 3);
        }
        
        public static string String290() {
            return cache[290] ?? Decode(290, 5698, 4);
        }
        
        public static string String291() {
            return cache[291] ?? Decode(291, 5702, 12);
        }
        
        public static string String292() {
            return cache[292] ?? Decode(292, 5714, 9);
        }
        
        public static string String293() {
            return cache[293] ?? Decode(293, 5723, 10);
        }
        
        public static string String294() {
            return cache[294] ?? Decode(294, 5733, 12);
        }
        
        public static string String295() {
            return cache[295] ?? Decode(295, 5745, 13);
        }
        
        /// <summary>
        /// Reads 16 bytes from 5758 through 5773.
        /// </summary>
        public static string String296() {
            return cache[296] ?? Decode(296, 5758, 16);
        }
        
        public static string String297() {
            return cache[297] ?? Decode(297, 5774, 14);
        }
        
        public static string String298() {
            return cache[298] ?? Decode(298, 5788, 20);
        }
        
        public static string String299() {
            return cache[299] ?? Decode(299, 5808, 29);
        }
        
        public static string String300() {
            return cache[300] ?? Decode(300, 5837, 10);
        }
        
        public static string String301() {
            return cache[301] ?? Decode(301, 5847, 10);
        }
        
        public static string String302() {
            return cache[302] ?? Decode(302, 5857, 14);
        }
        
        public static string String303() {
            return cache[303] ?? Decode(303, 5871, 18);
        }
        
        public static string String304() {
            return cache[304] ?? Decode(304, 5889, 10);
        }
        
        public static string String305() {
            return cache[305] ?? Decode(305, 5899, 10);
        }
        
        /// <summary>
        /// Reads one of six consecutive ten-byte slices, String304 to String309, at 5889, 5899,
        /// 5909, 5919, 5929 and 5939.
        /// </summary>
        public static string String306() {
            return cache[306] ?? Decode(306, 5909, 10);
        }
        
        public static string String307() {
            return cache[307] ?? Decode(307, 5919, 10);
        }
        
        public static string String308() {
            return cache[308] ?? Decode(308, 5929, 10);
        }
        
        public static string String309() {
            return cache[309] ?? Decode(309, 5939, 10);
        }
        
        public static string String310() {
            return cache[310] ?? Decode(310, 5949, 8);
        }
        
        public static string String311() {
            return cache[311] ?? Decode(311, 5957, 9);
        }
        
        public static string String312() {
            return cache[312] ?? Decode(312, 5966, 6);
        }
        
        public static string String313() {
            return cache[313] ?? Decode(313, 5972, 8);
        }
        
        /// <summary>
        /// Reads ten bytes from 5980 through 5989.
        /// </summary>
        public static string String314() {
            return cache[314] ?? Decode(314, 5980, 10);
        }
        
        public static string String315() {
            return cache[315] ?? Decode(315, 5990, 12);
        }
        
        public static string String316() {
            return cache[316] ?? Decode(316, 6002, 9);
        }
        
        public static string String317() {
            return cache[317] ?? Decode(317, 6011, 12);
        }
        
        public static string String318() {
            return cache[318] ?? Decode(318, 6023, 8);
        }
        
        public static string String319() {
            return cache[319] ?? Decode(319, 6031, 9);
        }
        
        /// <summary>
        /// Reads 208 bytes from 6040 through 6247.
        /// </summary>
        public static string String320() {
            return cache[320] ?? Decode(320, 6040, 208);
        }
        
        public static string String321() {
            return cache[321] ?? Decode(321, 6248, 15);
        }
        
        public static string String322() {
            return cache[322] ?? Decode(322, 6263, 17);
        }
        
        public static string String323() {
            return cache[323] ?? Decode(323, 6280, 6);
        }
        
        public static string String324() {
            return cache[324] ?? Decode(324, 6286, 23);
        }
        
        /// <summary>
        /// Reads 229 bytes from 6309 through 6537.
        /// </summary>
        public static string String325() {
            return cache[325] ?? Decode(325, 6309, 229);
        }
        
        public static string String326() {
            return cache[326] ?? Decode(326, 6538, 21);
        }
        
        public static string String327() {
            return cache[327] ?? Decode(327, 6559, 49);
        }
        
        public static string String328() {
            return cache[328] ?? Decode(328, 6608, 13);
        }
        
        public static string String329() {
            return cache[329] ?? Decode(329, 6621, 15);
        }
        
        /// <summary>
        /// Reads 233 bytes from 6636 through 6868, the largest length among the accessors.
        /// </summary>
        public static string String330() {
            return cache[330] ?? Decode(330, 6636, 233);
        }
        
        public static string String331() {
            return cache[331] ?? Decode(331, 6869, 10);
        }
        
        public static string String332() {
            return cache[332] ?? Decode(332, 6879, 19);
        }
        
        public static string String333() {
            return cache[333] ?? Decode(333, 6898, 20);
        }
        
        /// <summary>
        /// Reads 22 bytes from 6918 through 6939.
        /// </summary>
        public static string String334() {
            return cache[334] ?? Decode(334, 6918, 22);
        }
        
        public static string String335() {
            return cache[335] ?? Decode(335, 6940, 20);
        }
        
        public static string String336() {
            return cache[336] ?? Decode(336, 6960, 22);
        }
        
        public static string String337() {
            return cache[337] ?? Decode(337, 6982, 19);
        }
        
        public static string String338() {
            return cache[338] ?? Decode(338, 7001, 3);
        }
        
        public static string String339() {
            return cache[339] ?? Decode(339, 7004, 13);
        }
        
        /// <summary>
        /// Reads 230 bytes from 7017 through 7246.
        /// </summary>
        public static string String340() {
            return cache[340] ?? Decode(340, 7017, 230);
        }
        
        public static string String341() {
            return cache[341] ?? Decode(341, 7247, 11);
        }
        
        public static string String342() {
            return cache[342] ?? Decode(342, 7258, 9);
        }
        
        public static string String343() {
            return cache[343] ?? Decode(343, 7267, 8);
        }
        
        /// <summary>
        /// Reads 184 bytes from 7275 through 7458.
        /// </summary>
        public static string String344() {
            return cache[344] ?? Decode(344, 7275, 184);
        }
        
        public static string String345() {
            return cache[345] ?? Decode(345, 7459, 4);
        }
        
        public static string String346() {
            return cache[346] ?? Decode(346, 7463, 5);
        }
        
        public static string String347() {
            return cache[347] ?? Decode(347, 7468, 8);
        }
        
        public static string String348() {
            return cache[348] ?? Decode(348, 7476, 2);
        }
        
        public static string String349() {
            return cache[349] ?? Decode(349, 7478, 2);
        }
        
        /// <summary>
        /// Reads the single byte at 7480. String351 starts at 7481.
        /// </summary>
        public static string String350() {
            return cache[350] ?? Decode(350, 7480, 1);
        }
        
        public static string String351() {
            return cache[351] ?? Decode(351, 7481, 3);
        }
        
        public static string String352() {
            return cache[352] ?? Decode(352, 7484, 4);
        }
        
        public static string String353() {
            return cache[353] ?? Decode(353, 7488, 5);
        }
        
        public static string String354() {
            return cache[354] ?? Decode(354, 7493, 2);
        }
        
        public static string String355() {
            return cache[355] ?? Decode(355, 7495, 2);
        }
        
        /// <summary>
        /// Reads twelve bytes from 7497 through 7508.
        /// </summary>
        public static string String356() {
            return cache[356] ?? Decode(356, 7497, 12);
        }
        
        public static string String357() {
            return cache[357] ?? Decode(357, 7509, 11);
        }
        
        public static string String358() {
            return cache[358] ?? Decode(358, 7520, 6);
        }
        
        public static string String359() {
            return cache[359] ?? Decode(359, 7526, 3);
        }
        
        public static string String360() {
            return cache[360] ?? Decode(360, 7529, 11);
        }
        
        public static string String361() {
            return cache[361] ?? Decode(361, 7540, 10);
        }
        
        /// <summary>
        /// Reads the last slice, 13 bytes from 7550 ending at byte 7562. Every accessor can succeed
        /// only if data holds at least 7563 bytes and cache has at least 363 slots.
        /// </summary>
        public static string String362() {
            return cache[362] ?? Decode(362, 7550, 13);
        }
    }
}
