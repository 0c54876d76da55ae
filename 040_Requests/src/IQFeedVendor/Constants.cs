/*
 * Holds 336 strings packed into one byte table and hands each one out through its own numbered
 * accessor, decoding it on the first request and caching it after that. The static constructor
 * first rewrites every byte of EncodedBytes in place by XOR with its position and a fixed mask,
 * and this must finish before any slice is read. Each accessor checks its slot in Cache; if the
 * slot is empty, it calls Decode with its slot number, a byte offset and a byte count. Decode
 * turns that UTF-8 slice into a string and stores it in the slot. The slices sit back to back, so
 * together the offsets and counts cover the table from position 0 up to 4288.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace IQFeedVendor
{
    /// <summary>
    /// Has only static members, and all of its state lives in two arrays. To add a string: append
    /// its masked bytes to EncodedBytes, raise the declared array size by the same amount, grow
    /// Cache by one, and add an accessor. That accessor passes the next free slot as its index and
    /// the old array length as its offset, with its own byte length as the count.
    /// </summary>
    [StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
    internal class Constants
    {
        /// <summary>
        /// Reads the first slice, bytes 0 to 8, and keeps it in slot 0. Every accessor follows this
        /// pattern: the null-coalescing operator returns the cached string once the slot is filled.
        /// Decode therefore runs only on a call that finds the slot still null, and from then on
        /// the same string instance comes back.
        /// </summary>
        public static string String0() => Cache[0] ?? Decode(0, 0, 9);

        /// <summary>
        /// Starts at byte 9, where String0's 9 bytes end, and takes 13 bytes, covering positions 9
        /// through 21. Every later offset follows the same rule: previous offset plus previous
        /// count. String2's offset, for example, is 22 = 9 + 13.
        /// </summary>
        public static string String1() => Cache[1] ?? Decode(1, 9, 13);

        /// <summary>
        /// Takes 25 bytes, positions 22 to 46. The first argument to Decode matches the method
        /// number. If a copied line kept the wrong first argument, this accessor would fill another
        /// accessor's slot, and that one would then return this text instead of its own.
        /// </summary>
        public static string String2() => Cache[2] ?? Decode(2, 22, 25);

        public static string String3() => Cache[3] ?? Decode(3, 47, 24);

        /// <summary>
        /// At 72 bytes (positions 71 to 142), this is one of the larger slices. The count is a byte
        /// count, not a character count. If the slice holds multi-byte UTF-8 sequences, the
        /// returned string has fewer than 72 characters.
        /// </summary>
        public static string String4() => Cache[4] ?? Decode(4, 71, 72);

        /// <summary>
        /// Takes 35 bytes, positions 143 to 177. The next slice starts at 178 because 143 + 35 =
        /// 178.
        /// </summary>
        public static string String5() => Cache[5] ?? Decode(5, 143, 35);

        public static string String6() => Cache[6] ?? Decode(6, 178, 16);

        /// <summary>
        /// A count of zero makes Decode read no bytes and return an empty string. That string is
        /// not null, so it is stored in slot 7 and the ?? check finds it on the next call. This
        /// accessor therefore decodes only once, like the others.
        /// </summary>
        public static string String7() => Cache[7] ?? Decode(7, 194, 0);

        /// <summary>
        /// Shares offset 194 with String7 without overlapping it, because String7 takes zero bytes.
        /// This slice alone owns positions 194 to 203.
        /// </summary>
        public static string String8() => Cache[8] ?? Decode(8, 194, 10);

        /// <summary>
        /// Takes 6 bytes, positions 204 to 209. The start is 194 + 10, the end of String8's slice.
        /// </summary>
        public static string String9() => Cache[9] ?? Decode(9, 204, 6);

        /// <summary>
        /// Takes a 3-byte slice, positions 210 to 212. Its 3 bytes can decode to three characters
        /// at most, and fewer if they form a multi-byte sequence.
        /// </summary>
        public static string String10() => Cache[10] ?? Decode(10, 210, 3);

        public static string String11() => Cache[11] ?? Decode(11, 213, 13);

        public static string String12() => Cache[12] ?? Decode(12, 226, 10);

        public static string String13() => Cache[13] ?? Decode(13, 236, 26);

        public static string String14() => Cache[14] ?? Decode(14, 262, 20);

        public static string String15() => Cache[15] ?? Decode(15, 282, 19);

        /// <summary>
        /// The largest slice in the table: 101 bytes from 301 to 401. It ends just before
        /// String17's offset of 402.
        /// </summary>
        public static string String16() => Cache[16] ?? Decode(16, 301, 101);

        public static string String17() => Cache[17] ?? Decode(17, 402, 15);

        public static string String18() => Cache[18] ?? Decode(18, 417, 14);

        public static string String19() => Cache[19] ?? Decode(19, 431, 17);

        public static string String20() => Cache[20] ?? Decode(20, 448, 25);

        public static string String21() => Cache[21] ?? Decode(21, 473, 21);

        public static string String22() => Cache[22] ?? Decode(22, 494, 19);

        public static string String23() => Cache[23] ?? Decode(23, 513, 26);

        public static string String24() => Cache[24] ?? Decode(24, 539, 9);

        /// <summary>
        /// Takes 32 bytes, positions 548 to 579. It is followed by a 3-byte slice at 580 and then
        /// four one-byte slices.
        /// </summary>
        public static string String25() => Cache[25] ?? Decode(25, 548, 32);

        public static string String26() => Cache[26] ?? Decode(26, 580, 3);

        /// <summary>
        /// Slots 27 to 30 each take one byte, at 583, 584, 585 and 586. A one-byte slice always
        /// decodes to a single character: UTF-8 decoding turns one byte into either that character
        /// or one replacement character.
        /// </summary>
        public static string String27() => Cache[27] ?? Decode(27, 583, 1);

        public static string String28() => Cache[28] ?? Decode(28, 584, 1);

        public static string String29() => Cache[29] ?? Decode(29, 585, 1);

        public static string String30() => Cache[30] ?? Decode(30, 586, 1);

        public static string String31() => Cache[31] ?? Decode(31, 587, 12);

        /// <summary>
        /// A one-byte slice at 599, between String31's 12 bytes (587 to 598) and String33's 24
        /// bytes starting at 600.
        /// </summary>
        public static string String32() => Cache[32] ?? Decode(32, 599, 1);

        public static string String33() => Cache[33] ?? Decode(33, 600, 24);

        public static string String34() => Cache[34] ?? Decode(34, 624, 1);

        public static string String35() => Cache[35] ?? Decode(35, 625, 3);

        public static string String36() => Cache[36] ?? Decode(36, 628, 2);

        public static string String37() => Cache[37] ?? Decode(37, 630, 2);

        public static string String38() => Cache[38] ?? Decode(38, 632, 1);

        /// <summary>
        /// Takes 32 bytes, positions 633 to 664. String40 then starts at 665.
        /// </summary>
        public static string String39() => Cache[39] ?? Decode(39, 633, 32);

        public static string String40() => Cache[40] ?? Decode(40, 665, 8);

        public static string String41() => Cache[41] ?? Decode(41, 673, 6);

        public static string String42() => Cache[42] ?? Decode(42, 679, 11);

        public static string String43() => Cache[43] ?? Decode(43, 690, 8);

        public static string String44() => Cache[44] ?? Decode(44, 698, 8);

        public static string String45() => Cache[45] ?? Decode(45, 706, 7);

        public static string String46() => Cache[46] ?? Decode(46, 713, 4);

        public static string String47() => Cache[47] ?? Decode(47, 717, 11);

        public static string String48() => Cache[48] ?? Decode(48, 728, 3);

        public static string String49() => Cache[49] ?? Decode(49, 731, 5);

        public static string String50() => Cache[50] ?? Decode(50, 736, 16);

        public static string String51() => Cache[51] ?? Decode(51, 752, 4);

        public static string String52() => Cache[52] ?? Decode(52, 756, 23);

        public static string String53() => Cache[53] ?? Decode(53, 779, 25);

        /// <summary>
        /// A two-byte slice, positions 804 and 805. Whether it yields one or two characters depends
        /// on the decoded bytes.
        /// </summary>
        public static string String54() => Cache[54] ?? Decode(54, 804, 2);

        public static string String55() => Cache[55] ?? Decode(55, 806, 20);

        public static string String56() => Cache[56] ?? Decode(56, 826, 3);

        public static string String57() => Cache[57] ?? Decode(57, 829, 13);

        public static string String58() => Cache[58] ?? Decode(58, 842, 18);

        public static string String59() => Cache[59] ?? Decode(59, 860, 12);

        public static string String60() => Cache[60] ?? Decode(60, 872, 14);

        public static string String61() => Cache[61] ?? Decode(61, 886, 16);

        public static string String62() => Cache[62] ?? Decode(62, 902, 18);

        public static string String63() => Cache[63] ?? Decode(63, 920, 13);

        public static string String64() => Cache[64] ?? Decode(64, 933, 14);

        public static string String65() => Cache[65] ?? Decode(65, 947, 18);

        public static string String66() => Cache[66] ?? Decode(66, 965, 20);

        public static string String67() => Cache[67] ?? Decode(67, 985, 25);

        /// <summary>
        /// Takes 35 bytes, positions 1010 to 1044. With 1010 + 35 = 1045, String69 begins right
        /// after it.
        /// </summary>
        public static string String68() => Cache[68] ?? Decode(68, 1010, 35);

        public static string String69() => Cache[69] ?? Decode(69, 1045, 13);

        public static string String70() => Cache[70] ?? Decode(70, 1058, 14);

        public static string String71() => Cache[71] ?? Decode(71, 1072, 14);

        public static string String72() => Cache[72] ?? Decode(72, 1086, 15);

        public static string String73() => Cache[73] ?? Decode(73, 1101, 12);

        public static string String74() => Cache[74] ?? Decode(74, 1113, 13);

        public static string String75() => Cache[75] ?? Decode(75, 1126, 7);

        public static string String76() => Cache[76] ?? Decode(76, 1133, 26);

        public static string String77() => Cache[77] ?? Decode(77, 1159, 20);

        public static string String78() => Cache[78] ?? Decode(78, 1179, 21);

        public static string String79() => Cache[79] ?? Decode(79, 1200, 10);

        public static string String80() => Cache[80] ?? Decode(80, 1210, 12);

        public static string String81() => Cache[81] ?? Decode(81, 1222, 14);

        public static string String82() => Cache[82] ?? Decode(82, 1236, 17);

        public static string String83() => Cache[83] ?? Decode(83, 1253, 9);

        public static string String84() => Cache[84] ?? Decode(84, 1262, 11);

        public static string String85() => Cache[85] ?? Decode(85, 1273, 13);

        public static string String86() => Cache[86] ?? Decode(86, 1286, 16);

        public static string String87() => Cache[87] ?? Decode(87, 1302, 9);

        public static string String88() => Cache[88] ?? Decode(88, 1311, 10);

        public static string String89() => Cache[89] ?? Decode(89, 1321, 13);

        public static string String90() => Cache[90] ?? Decode(90, 1334, 15);

        public static string String91() => Cache[91] ?? Decode(91, 1349, 8);

        public static string String92() => Cache[92] ?? Decode(92, 1357, 9);

        public static string String93() => Cache[93] ?? Decode(93, 1366, 12);

        public static string String94() => Cache[94] ?? Decode(94, 1378, 14);

        /// <summary>
        /// String95 to String98 are four 6-byte slices at 1392, 1398, 1404 and 1410, together
        /// covering 1392 to 1415.
        /// </summary>
        public static string String95() => Cache[95] ?? Decode(95, 1392, 6);

        public static string String96() => Cache[96] ?? Decode(96, 1398, 6);

        public static string String97() => Cache[97] ?? Decode(97, 1404, 6);

        public static string String98() => Cache[98] ?? Decode(98, 1410, 6);

        public static string String99() => Cache[99] ?? Decode(99, 1416, 4);

        public static string String100() => Cache[100] ?? Decode(100, 1420, 4);

        public static string String101() => Cache[101] ?? Decode(101, 1424, 9);

        public static string String102() => Cache[102] ?? Decode(102, 1433, 8);

        public static string String103() => Cache[103] ?? Decode(103, 1441, 8);

        public static string String104() => Cache[104] ?? Decode(104, 1449, 8);

        public static string String105() => Cache[105] ?? Decode(105, 1457, 8);

        public static string String106() => Cache[106] ?? Decode(106, 1465, 5);

        public static string String107() => Cache[107] ?? Decode(107, 1470, 5);

        public static string String108() => Cache[108] ?? Decode(108, 1475, 5);

        public static string String109() => Cache[109] ?? Decode(109, 1480, 5);

        public static string String110() => Cache[110] ?? Decode(110, 1485, 4);

        public static string String111() => Cache[111] ?? Decode(111, 1489, 4);

        /// <summary>
        /// Takes 22 bytes, positions 1493 to 1514. Two one-byte slices follow, at 1515 and 1516.
        /// </summary>
        public static string String112() => Cache[112] ?? Decode(112, 1493, 22);

        public static string String113() => Cache[113] ?? Decode(113, 1515, 1);

        public static string String114() => Cache[114] ?? Decode(114, 1516, 1);

        public static string String115() => Cache[115] ?? Decode(115, 1517, 7);

        public static string String116() => Cache[116] ?? Decode(116, 1524, 5);

        public static string String117() => Cache[117] ?? Decode(117, 1529, 4);

        public static string String118() => Cache[118] ?? Decode(118, 1533, 14);

        /// <summary>
        /// Takes 38 bytes, positions 1547 to 1584. It is followed by a single byte at 1585 for
        /// String120.
        /// </summary>
        public static string String119() => Cache[119] ?? Decode(119, 1547, 38);

        public static string String120() => Cache[120] ?? Decode(120, 1585, 1);

        public static string String121() => Cache[121] ?? Decode(121, 1586, 25);

        public static string String122() => Cache[122] ?? Decode(122, 1611, 35);

        public static string String123() => Cache[123] ?? Decode(123, 1646, 32);

        public static string String124() => Cache[124] ?? Decode(124, 1678, 33);

        public static string String125() => Cache[125] ?? Decode(125, 1711, 39);

        public static string String126() => Cache[126] ?? Decode(126, 1750, 39);

        public static string String127() => Cache[127] ?? Decode(127, 1789, 39);

        /// <summary>
        /// The longest of a run of long slices from String122 to String129: 40 bytes, positions
        /// 1828 to 1867. That run spans positions 1611 to 1904.
        /// </summary>
        public static string String128() => Cache[128] ?? Decode(128, 1828, 40);

        public static string String129() => Cache[129] ?? Decode(129, 1868, 37);

        public static string String130() => Cache[130] ?? Decode(130, 1905, 18);

        public static string String131() => Cache[131] ?? Decode(131, 1923, 18);

        public static string String132() => Cache[132] ?? Decode(132, 1941, 9);

        /// <summary>
        /// A two-byte slice at 1950 and 1951.
        /// </summary>
        public static string String133() => Cache[133] ?? Decode(133, 1950, 2);

        public static string String134() => Cache[134] ?? Decode(134, 1952, 25);

        public static string String135() => Cache[135] ?? Decode(135, 1977, 3);

        public static string String136() => Cache[136] ?? Decode(136, 1980, 15);

        public static string String137() => Cache[137] ?? Decode(137, 1995, 5);

        public static string String138() => Cache[138] ?? Decode(138, 2000, 21);

        public static string String139() => Cache[139] ?? Decode(139, 2021, 10);

        public static string String140() => Cache[140] ?? Decode(140, 2031, 10);

        public static string String141() => Cache[141] ?? Decode(141, 2041, 26);

        public static string String142() => Cache[142] ?? Decode(142, 2067, 19);

        public static string String143() => Cache[143] ?? Decode(143, 2086, 15);

        /// <summary>
        /// Takes 43 bytes, positions 2101 to 2143. The 85-byte slice of String145 follows.
        /// </summary>
        public static string String144() => Cache[144] ?? Decode(144, 2101, 43);

        /// <summary>
        /// Takes 85 bytes, positions 2144 to 2228. Twelve one-byte slices come next, so String146
        /// starts at 2229.
        /// </summary>
        public static string String145() => Cache[145] ?? Decode(145, 2144, 85);

        /// <summary>
        /// String146 to String157 each read one byte, at 2229 through 2240. Each is cached
        /// separately in its own slot, even though every slice is only one byte long.
        /// </summary>
        public static string String146() => Cache[146] ?? Decode(146, 2229, 1);

        public static string String147() => Cache[147] ?? Decode(147, 2230, 1);

        public static string String148() => Cache[148] ?? Decode(148, 2231, 1);

        public static string String149() => Cache[149] ?? Decode(149, 2232, 1);

        public static string String150() => Cache[150] ?? Decode(150, 2233, 1);

        public static string String151() => Cache[151] ?? Decode(151, 2234, 1);

        public static string String152() => Cache[152] ?? Decode(152, 2235, 1);

        public static string String153() => Cache[153] ?? Decode(153, 2236, 1);

        public static string String154() => Cache[154] ?? Decode(154, 2237, 1);

        public static string String155() => Cache[155] ?? Decode(155, 2238, 1);

        public static string String156() => Cache[156] ?? Decode(156, 2239, 1);

        public static string String157() => Cache[157] ?? Decode(157, 2240, 1);

        /// <summary>
        /// Takes 4 bytes, positions 2241 to 2244. It begins right after the run of twelve single
        /// bytes, at 2229 + 12.
        /// </summary>
        public static string String158() => Cache[158] ?? Decode(158, 2241, 4);

        public static string String159() => Cache[159] ?? Decode(159, 2245, 5);

        public static string String160() => Cache[160] ?? Decode(160, 2250, 1);

        public static string String161() => Cache[161] ?? Decode(161, 2251, 10);

        /// <summary>
        /// Takes 93 bytes, positions 2261 to 2353, the second largest slice after String16's 101.
        /// </summary>
        public static string String162() => Cache[162] ?? Decode(162, 2261, 93);

        public static string String163() => Cache[163] ?? Decode(163, 2354, 5);

        public static string String164() => Cache[164] ?? Decode(164, 2359, 23);

        public static string String165() => Cache[165] ?? Decode(165, 2382, 1);

        public static string String166() => Cache[166] ?? Decode(166, 2383, 1);

        /// <summary>
        /// Takes 66 bytes, positions 2384 to 2449.
        /// </summary>
        public static string String167() => Cache[167] ?? Decode(167, 2384, 66);

        /// <summary>
        /// String168 to String170 have equal counts of 11, so their offsets step by 11: 2450, 2461
        /// and 2472.
        /// </summary>
        public static string String168() => Cache[168] ?? Decode(168, 2450, 11);

        public static string String169() => Cache[169] ?? Decode(169, 2461, 11);

        public static string String170() => Cache[170] ?? Decode(170, 2472, 11);

        public static string String171() => Cache[171] ?? Decode(171, 2483, 3);

        public static string String172() => Cache[172] ?? Decode(172, 2486, 3);

        public static string String173() => Cache[173] ?? Decode(173, 2489, 3);

        public static string String174() => Cache[174] ?? Decode(174, 2492, 10);

        public static string String175() => Cache[175] ?? Decode(175, 2502, 10);

        public static string String176() => Cache[176] ?? Decode(176, 2512, 10);

        /// <summary>
        /// String177 to String181 each take 17 bytes, starting at 2522 and ending at 2606.
        /// </summary>
        public static string String177() => Cache[177] ?? Decode(177, 2522, 17);

        public static string String178() => Cache[178] ?? Decode(178, 2539, 17);

        public static string String179() => Cache[179] ?? Decode(179, 2556, 17);

        public static string String180() => Cache[180] ?? Decode(180, 2573, 17);

        public static string String181() => Cache[181] ?? Decode(181, 2590, 17);

        public static string String182() => Cache[182] ?? Decode(182, 2607, 8);

        public static string String183() => Cache[183] ?? Decode(183, 2615, 8);

        public static string String184() => Cache[184] ?? Decode(184, 2623, 8);

        public static string String185() => Cache[185] ?? Decode(185, 2631, 8);

        /// <summary>
        /// String186 to String188 each take 16 bytes: 2639, 2655 and 2671, through 2686.
        /// </summary>
        public static string String186() => Cache[186] ?? Decode(186, 2639, 16);

        public static string String187() => Cache[187] ?? Decode(187, 2655, 16);

        public static string String188() => Cache[188] ?? Decode(188, 2671, 16);

        /// <summary>
        /// String189 to String193 are five 6-byte slices from 2687 to 2716.
        /// </summary>
        public static string String189() => Cache[189] ?? Decode(189, 2687, 6);

        public static string String190() => Cache[190] ?? Decode(190, 2693, 6);

        public static string String191() => Cache[191] ?? Decode(191, 2699, 6);

        public static string String192() => Cache[192] ?? Decode(192, 2705, 6);

        public static string String193() => Cache[193] ?? Decode(193, 2711, 6);

        public static string String194() => Cache[194] ?? Decode(194, 2717, 5);

        public static string String195() => Cache[195] ?? Decode(195, 2722, 5);

        public static string String196() => Cache[196] ?? Decode(196, 2727, 5);

        /// <summary>
        /// String197 to String199 each take 13 bytes, positions 2732 to 2770.
        /// </summary>
        public static string String197() => Cache[197] ?? Decode(197, 2732, 13);

        public static string String198() => Cache[198] ?? Decode(198, 2745, 13);

        public static string String199() => Cache[199] ?? Decode(199, 2758, 13);

        public static string String200() => Cache[200] ?? Decode(200, 2771, 18);

        public static string String201() => Cache[201] ?? Decode(201, 2789, 18);

        public static string String202() => Cache[202] ?? Decode(202, 2807, 14);

        public static string String203() => Cache[203] ?? Decode(203, 2821, 14);

        public static string String204() => Cache[204] ?? Decode(204, 2835, 19);

        public static string String205() => Cache[205] ?? Decode(205, 2854, 19);

        public static string String206() => Cache[206] ?? Decode(206, 2873, 19);

        public static string String207() => Cache[207] ?? Decode(207, 2892, 19);

        /// <summary>
        /// String208 and String209 each take 28 bytes, 2911 to 2938 and 2939 to 2966.
        /// </summary>
        public static string String208() => Cache[208] ?? Decode(208, 2911, 28);

        public static string String209() => Cache[209] ?? Decode(209, 2939, 28);

        public static string String210() => Cache[210] ?? Decode(210, 2967, 23);

        public static string String211() => Cache[211] ?? Decode(211, 2990, 27);

        public static string String212() => Cache[212] ?? Decode(212, 3017, 27);

        public static string String213() => Cache[213] ?? Decode(213, 3044, 26);

        public static string String214() => Cache[214] ?? Decode(214, 3070, 26);

        public static string String215() => Cache[215] ?? Decode(215, 3096, 21);

        public static string String216() => Cache[216] ?? Decode(216, 3117, 21);

        /// <summary>
        /// String217 to String221 are five 4-byte slices, 3138 to 3157.
        /// </summary>
        public static string String217() => Cache[217] ?? Decode(217, 3138, 4);

        public static string String218() => Cache[218] ?? Decode(218, 3142, 4);

        public static string String219() => Cache[219] ?? Decode(219, 3146, 4);

        public static string String220() => Cache[220] ?? Decode(220, 3150, 4);

        public static string String221() => Cache[221] ?? Decode(221, 3154, 4);

        public static string String222() => Cache[222] ?? Decode(222, 3158, 9);

        public static string String223() => Cache[223] ?? Decode(223, 3167, 9);

        public static string String224() => Cache[224] ?? Decode(224, 3176, 9);

        /// <summary>
        /// String225 to String228 each take 22 bytes, from 3185 up to 3272.
        /// </summary>
        public static string String225() => Cache[225] ?? Decode(225, 3185, 22);

        public static string String226() => Cache[226] ?? Decode(226, 3207, 22);

        public static string String227() => Cache[227] ?? Decode(227, 3229, 22);

        public static string String228() => Cache[228] ?? Decode(228, 3251, 22);

        /// <summary>
        /// Takes 31 bytes, positions 3273 to 3303.
        /// </summary>
        public static string String229() => Cache[229] ?? Decode(229, 3273, 31);

        public static string String230() => Cache[230] ?? Decode(230, 3304, 15);

        public static string String231() => Cache[231] ?? Decode(231, 3319, 15);

        public static string String232() => Cache[232] ?? Decode(232, 3334, 15);

        public static string String233() => Cache[233] ?? Decode(233, 3349, 12);

        public static string String234() => Cache[234] ?? Decode(234, 3361, 12);

        public static string String235() => Cache[235] ?? Decode(235, 3373, 12);

        public static string String236() => Cache[236] ?? Decode(236, 3385, 20);

        /// <summary>
        /// A single byte at 3405, between String236's 20 bytes and String238's 5.
        /// </summary>
        public static string String237() => Cache[237] ?? Decode(237, 3405, 1);

        public static string String238() => Cache[238] ?? Decode(238, 3406, 5);

        public static string String239() => Cache[239] ?? Decode(239, 3411, 9);

        public static string String240() => Cache[240] ?? Decode(240, 3420, 16);

        public static string String241() => Cache[241] ?? Decode(241, 3436, 17);

        public static string String242() => Cache[242] ?? Decode(242, 3453, 15);

        /// <summary>
        /// Takes 35 bytes, positions 3468 to 3502.
        /// </summary>
        public static string String243() => Cache[243] ?? Decode(243, 3468, 35);

        public static string String244() => Cache[244] ?? Decode(244, 3503, 13);

        public static string String245() => Cache[245] ?? Decode(245, 3516, 25);

        public static string String246() => Cache[246] ?? Decode(246, 3541, 20);

        public static string String247() => Cache[247] ?? Decode(247, 3561, 4);

        public static string String248() => Cache[248] ?? Decode(248, 3565, 1);

        public static string String249() => Cache[249] ?? Decode(249, 3566, 8);

        /// <summary>
        /// String250 to String260 read eleven consecutive single bytes, 3574 through 3584.
        /// String261 therefore starts at 3585.
        /// </summary>
        public static string String250() => Cache[250] ?? Decode(250, 3574, 1);

        public static string String251() => Cache[251] ?? Decode(251, 3575, 1);

        public static string String252() => Cache[252] ?? Decode(252, 3576, 1);

        public static string String253() => Cache[253] ?? Decode(253, 3577, 1);

        public static string String254() => Cache[254] ?? Decode(254, 3578, 1);

        public static string String255() => Cache[255] ?? Decode(255, 3579, 1);

        public static string String256() => Cache[256] ?? Decode(256, 3580, 1);

        public static string String257() => Cache[257] ?? Decode(257, 3581, 1);

        public static string String258() => Cache[258] ?? Decode(258, 3582, 1);

        public static string String259() => Cache[259] ?? Decode(259, 3583, 1);

        public static string String260() => Cache[260] ?? Decode(260, 3584, 1);

        /// <summary>
        /// String261 to String265 are five 4-byte slices, 3585 to 3604.
        /// </summary>
        public static string String261() => Cache[261] ?? Decode(261, 3585, 4);

        public static string String262() => Cache[262] ?? Decode(262, 3589, 4);

        public static string String263() => Cache[263] ?? Decode(263, 3593, 4);

        public static string String264() => Cache[264] ?? Decode(264, 3597, 4);

        public static string String265() => Cache[265] ?? Decode(265, 3601, 4);

        /// <summary>
        /// String266 and String267 take one byte each, at 3605 and 3606.
        /// </summary>
        public static string String266() => Cache[266] ?? Decode(266, 3605, 1);

        public static string String267() => Cache[267] ?? Decode(267, 3606, 1);

        public static string String268() => Cache[268] ?? Decode(268, 3607, 4);

        public static string String269() => Cache[269] ?? Decode(269, 3611, 4);

        public static string String270() => Cache[270] ?? Decode(270, 3615, 4);

        public static string String271() => Cache[271] ?? Decode(271, 3619, 4);

        /// <summary>
        /// String272 to String275 alternate 8 and 9 bytes: 3623, 3631, 3640 and 3648, ending at
        /// 3656.
        /// </summary>
        public static string String272() => Cache[272] ?? Decode(272, 3623, 8);

        public static string String273() => Cache[273] ?? Decode(273, 3631, 9);

        public static string String274() => Cache[274] ?? Decode(274, 3640, 8);

        public static string String275() => Cache[275] ?? Decode(275, 3648, 9);

        /// <summary>
        /// Takes 18 bytes, positions 3657 to 3674.
        /// </summary>
        public static string String276() => Cache[276] ?? Decode(276, 3657, 18);

        public static string String277() => Cache[277] ?? Decode(277, 3675, 12);

        public static string String278() => Cache[278] ?? Decode(278, 3687, 16);

        public static string String279() => Cache[279] ?? Decode(279, 3703, 7);

        public static string String280() => Cache[280] ?? Decode(280, 3710, 7);

        public static string String281() => Cache[281] ?? Decode(281, 3717, 6);

        public static string String282() => Cache[282] ?? Decode(282, 3723, 8);

        public static string String283() => Cache[283] ?? Decode(283, 3731, 15);

        public static string String284() => Cache[284] ?? Decode(284, 3746, 15);

        public static string String285() => Cache[285] ?? Decode(285, 3761, 12);

        public static string String286() => Cache[286] ?? Decode(286, 3773, 14);

        public static string String287() => Cache[287] ?? Decode(287, 3787, 17);

        public static string String288() => Cache[288] ?? Decode(288, 3804, 11);

        public static string String289() => Cache[289] ?? Decode(289, 3815, 9);

        public static string String290() => Cache[290] ?? Decode(290, 3824, 20);

        public static string String291() => Cache[291] ?? Decode(291, 3844, 13);

        public static string String292() => Cache[292] ?? Decode(292, 3857, 12);

        public static string String293() => Cache[293] ?? Decode(293, 3869, 15);

        public static string String294() => Cache[294] ?? Decode(294, 3884, 14);

        /// <summary>
        /// Takes 17 bytes, positions 3898 to 3914.
        /// </summary>
        public static string String295() => Cache[295] ?? Decode(295, 3898, 17);

        public static string String296() => Cache[296] ?? Decode(296, 3915, 7);

        public static string String297() => Cache[297] ?? Decode(297, 3922, 14);

        public static string String298() => Cache[298] ?? Decode(298, 3936, 9);

        public static string String299() => Cache[299] ?? Decode(299, 3945, 11);

        public static string String300() => Cache[300] ?? Decode(300, 3956, 17);

        public static string String301() => Cache[301] ?? Decode(301, 3973, 7);

        public static string String302() => Cache[302] ?? Decode(302, 3980, 11);

        public static string String303() => Cache[303] ?? Decode(303, 3991, 6);

        public static string String304() => Cache[304] ?? Decode(304, 3997, 6);

        public static string String305() => Cache[305] ?? Decode(305, 4003, 8);

        /// <summary>
        /// String306 to String314 are nine 4-byte slices, from 4011 to 4046. Then String315's 8
        /// bytes start at 4047 = 4011 + 9 × 4.
        /// </summary>
        public static string String306() => Cache[306] ?? Decode(306, 4011, 4);

        public static string String307() => Cache[307] ?? Decode(307, 4015, 4);

        public static string String308() => Cache[308] ?? Decode(308, 4019, 4);

        public static string String309() => Cache[309] ?? Decode(309, 4023, 4);

        public static string String310() => Cache[310] ?? Decode(310, 4027, 4);

        public static string String311() => Cache[311] ?? Decode(311, 4031, 4);

        public static string String312() => Cache[312] ?? Decode(312, 4035, 4);

        public static string String313() => Cache[313] ?? Decode(313, 4039, 4);

        public static string String314() => Cache[314] ?? Decode(314, 4043, 4);

        public static string String315() => Cache[315] ?? Decode(315, 4047, 8);

        public static string String316() => Cache[316] ?? Decode(316, 4055, 4);

        public static string String317() => Cache[317] ?? Decode(317, 4059, 4);

        /// <summary>
        /// Takes 25 bytes, positions 4063 to 4087.
        /// </summary>
        public static string String318() => Cache[318] ?? Decode(318, 4063, 25);

        public static string String319() => Cache[319] ?? Decode(319, 4088, 4);

        public static string String320() => Cache[320] ?? Decode(320, 4092, 6);

        public static string String321() => Cache[321] ?? Decode(321, 4098, 19);

        public static string String322() => Cache[322] ?? Decode(322, 4117, 4);

        /// <summary>
        /// Takes 30 bytes, positions 4121 to 4150.
        /// </summary>
        public static string String323() => Cache[323] ?? Decode(323, 4121, 30);

        public static string String324() => Cache[324] ?? Decode(324, 4151, 26);

        public static string String325() => Cache[325] ?? Decode(325, 4177, 20);

        public static string String326() => Cache[326] ?? Decode(326, 4197, 23);

        /// <summary>
        /// String327 to String331 are five 4-byte slices, 4220 to 4239.
        /// </summary>
        public static string String327() => Cache[327] ?? Decode(327, 4220, 4);

        public static string String328() => Cache[328] ?? Decode(328, 4224, 4);

        public static string String329() => Cache[329] ?? Decode(329, 4228, 4);

        public static string String330() => Cache[330] ?? Decode(330, 4232, 4);

        public static string String331() => Cache[331] ?? Decode(331, 4236, 4);

        /// <summary>
        /// Takes 21 bytes, positions 4240 to 4260.
        /// </summary>
        public static string String332() => Cache[332] ?? Decode(332, 4240, 21);

        public static string String333() => Cache[333] ?? Decode(333, 4261, 19);

        /// <summary>
        /// Takes 4 bytes, positions 4280 to 4283.
        /// </summary>
        public static string String334() => Cache[334] ?? Decode(334, 4280, 4);

        /// <summary>
        /// The last slice, 4 bytes from 4284. It ends at 4284 + 4 = 4288, exactly the length of
        /// EncodedBytes, so no accessor reads past the table and no byte is left outside a slice.
        /// </summary>
        public static string String335() => Cache[335] ?? Decode(335, 4284, 4);

        /// <summary>
        /// Once the static constructor has run, this array holds the rewritten bytes, not the
        /// values written here. The literals serve only as input to that one-time rewrite. The
        /// declared size 4288 must equal the number of listed values, or the compiler rejects the
        /// initializer. It must also reach the end of the last slice (4284 + 4), or
        /// Encoding.UTF8.GetString throws ArgumentOutOfRangeException on that accessor's first
        /// call. The field is internal and mutable, so a write from elsewhere in the assembly
        /// changes what later first-time decodes return.
        /// </summary>
        internal static byte[] EncodedBytes = new byte[4288] { 195, 218, 203, 198, 192, 193, 201, 206, 214, 234, 241, 226, 201, 201, 202, 192, 217, 207, 150, 220, 198, 218, 238, 216, 198, 193, 217, 212, 192, 222, 218, 210, 170, 194, 216, 169, 231, 225, 234, 226, 240, 238, 225, 245, 239, 232, 234, 215, 255, 239, 234, 240, 251, 233, 249, 249, 178, 218, 192, 177, 255, 249, 242, 250, 152, 134, 137, 157, 135, 128, 130, 190, 141, 145, 146, 152, 202, 199, 157, 138, 143, 137, 216, 169, 140, 144, 152,
            136, 145, 135, 208, 144, 152, 147, 219, 154, 184, 235, 155, 172, 188, 185, 165, 174, 167, 227, 166, 174, 180, 231, 176, 173, 191, 251, 185, 173, 170, 186, 177, 173, 166, 182, 180, 241, 186, 184, 179, 188, 68, 11, 73, 91, 75, 15, 69, 67, 65, 76, 82, 83, 67, 68, 80, 112, 84, 90, 90, 85, 91, 31, 72, 82, 18, 80, 95, 95, 88, 82, 87, 65, 42, 127, 103, 41, 71, 95,
            44, 97, 107, 112, 116, 33, 117, 98, 118, 115, 127, 105, 81, 72, 62, 92, 115, 115, 124, 118, 115, 101, 54, 91, 123, 114, 3, 5, 63, 36, 49, 40, 41, 57, 54, 38, 56, 53, 47, 54, 34, 0, 31, 31, 45, 42, 58, 62, 16, 17, 29, 4, 80, 5, 4, 22, 16, 28, 36, 44, 9, 37, 34, 32, 59, 109, 44, 38, 55, 50, 2, 2, 2, 4, 15, 23, 12, 6, 13, 23, 19, 10, 13, 0, 4, 3, 31, 28, 17, 6, 245, 232,
            231, 252, 224, 251, 224, 232, 244, 230, 236, 147, 249, 238, 247, 250, 251, 252, 255, 235, 251, 248, 253, 233, 247, 247, 254, 212, 194, 192, 219, 199, 225, 171, 253, 231, 239, 249, 237, 228, 238, 226, 226, 237, 227, 196, 190, 217, 221, 242, 236, 245, 255, 253, 177, 207, 231, 253, 254, 244, 228, 203, 246, 224, 131, 135, 140, 154, 178, 221, 143, 181, 215, 161, 174, 173, 182,
            187, 212, 185, 153, 151, 145, 156, 144, 139, 160, 137, 151, 129, 157, 152, 152, 150, 152, 169, 174, 174, 190, 172, 162, 160, 188, 160, 167, 173, 180, 157, 130, 166, 176, 164, 150, 186, 161, 188, 172, 131, 149, 140, 148, 182, 181, 181, 128, 178, 186, 177, 69, 89, 116, 96, 127, 105, 73, 72, 70, 117, 69, 79, 66, 72, 86, 11, 89, 72, 123, 86, 80, 81, 89, 94, 70, 90, 95, 95, 113, 69,
            91, 64, 122, 71, 103, 110, 103, 97, 44, 100, 113, 35, 101, 108, 118, 115, 125, 85, 123, 104, 107, 110, 113, 109, 120, 61, 123, 96, 48, 116, 123, 103, 96, 108, 43, 15, 12, 0, 26, 6, 3, 3, 3, 15, 48, 0, 20, 6, 9, 0, 14, 30, 10, 10, 57, 13, 19, 8, 2, 38, 3, 20, 86, 22, 19, 18, 56, 46, 47, 40, 58, 42, 40, 109, 46, 38, 54, 36, 42, 117, 13, 20, 28, 62, 61, 61, 126,
            62, 44, 45, 62, 58, 51, 48, 34, 62, 59, 59, 138, 139, 222, 204, 220, 220, 197, 194, 204, 131, 207, 211, 134, 203, 197, 209, 223, 201, 152, 203, 219, 206, 201, 212, 192, 214, 212, 242, 217, 217, 218, 208, 233, 255, 237, 237, 229, 225, 227, 238, 233, 163, 235, 239, 233, 228, 239, 165, 244, 254, 247, 185, 243, 254, 232, 239, 251, 235, 176, 249, 247, 228, 180, 236, 133, 158, 198, 199, 192,
            191, 167, 158, 150, 195, 160, 167, 161, 175, 174, 174, 183, 181, 169, 172, 168, 167, 166, 222, 191, 189, 191, 161, 167, 165, 167, 161, 159, 157, 159, 145, 143, 141, 143, 137, 135, 133, 135, 137, 143, 141, 143, 137, 235, 245, 128, 150, 240, 135, 242, 135, 141, 154, 129, 151, 179, 178, 176, 245, 77, 78, 92, 9, 72, 90, 66, 73, 67, 78, 69, 79, 82, 70, 72, 5, 94, 90, 76, 88, 30, 89, 83, 79,
            18, 19, 68, 88, 91, 82, 91, 64, 126, 88, 88, 91, 75, 78, 72, 94, 86, 81, 65, 85, 85, 87, 86, 64, 91, 95, 81, 90, 77, 79, 78, 88, 83, 87, 89, 84, 89, 71, 64, 92, 37, 37, 46, 38, 62, 59, 37, 34, 44, 46, 1, 8, 8, 68, 85, 85, 84, 60, 29, 23, 27, 13, 29, 17, 33, 58, 51, 63, 55, 62, 55, 38, 105, 121, 120, 103, 26, 61, 45, 41, 43, 45, 39, 97, 47, 41, 34, 42, 24, 62, 44,
            56, 29, 48, 49, 48, 61, 61, 3, 57, 55, 37, 49, 38, 229, 222, 220, 218, 218, 206, 194, 201, 203, 205, 199, 226, 201, 202, 201, 202, 212, 155, 203, 209, 223, 205, 217, 206, 146, 220, 197, 197, 197, 195, 213, 219, 238, 226, 230, 238, 222, 202, 220, 255, 235, 224, 229, 174, 195, 230, 246, 235, 243, 245, 255, 234, 190, 237, 253, 233, 251, 252, 213, 193, 197, 217, 241, 237, 158, 203, 145, 140,
            143, 157, 204, 168, 178, 176, 213, 193, 159, 130, 133, 151, 137, 219, 159, 139, 145, 136, 136, 149, 210, 182, 160, 162, 186, 152, 154, 146, 158, 174, 186, 164, 138, 170, 174, 185, 142, 172, 174, 166, 235, 179, 161, 183, 183, 251, 188, 188, 188, 171, 158, 188, 190, 178, 190, 178, 179, 132, 188, 176, 79, 95, 108, 72, 90, 74, 110, 76, 78, 66, 78, 66, 67, 7, 87, 77, 95, 94, 76, 25, 90, 94, 72,
            88, 113, 70, 66, 67, 83, 89, 64, 116, 121, 120, 109, 125, 125, 76, 121, 127, 112, 102, 110, 117, 38, 102, 119, 118, 127, 111, 107, 90, 107, 109, 110, 120, 124, 103, 92, 120, 119, 117, 125, 121, 3, 31, 1, 12, 29, 44, 25, 31, 16, 6, 14, 21, 70, 71, 8, 12, 27, 25, 17, 21, 23, 11, 21, 24, 1, 35, 21, 3, 21, 18, 26, 1, 2, 46, 36, 45, 12, 54, 5, 35, 49, 55, 41, 53, 51, 51, 45, 42,
            52, 40, 8, 60, 44, 60, 57, 51, 38, 115, 35, 57, 55, 37, 49, 38, 138, 195, 205, 197, 202, 143, 206, 212, 130, 202, 206, 210, 210, 206, 208, 208, 206, 210, 215, 215, 205, 251, 213, 203, 219, 215, 213, 223, 210, 238, 221, 208, 230, 239, 204, 224, 248, 230, 232, 232, 236, 231, 160, 248, 239, 226, 232, 225, 222, 242, 238, 240, 250, 250, 242, 249, 211, 254, 255, 228, 248, 227, 208, 252, 156,
            130, 140, 140, 128, 139, 204, 140, 143, 140, 149, 143, 146, 163, 141, 147, 147, 159, 157, 151, 138, 173, 157, 137, 151, 183, 153, 135, 159, 147, 145, 155, 174, 235, 186, 168, 186, 170, 156, 172, 187, 135, 161, 181, 163, 139, 165, 182, 174, 251, 188, 176, 168, 182, 184, 184, 188, 183, 240, 161, 183, 174, 185, 176, 68, 95, 8, 77, 79, 91, 73, 101, 75, 80, 84, 78, 84, 78, 71, 68, 86, 109, 87, 85,
            95, 75, 85, 81, 91, 71, 73, 121, 95, 68, 64, 90, 120, 98, 107, 104, 98, 47, 122, 98, 110, 98, 116, 104, 106, 110, 112, 124, 47, 41, 79, 124, 123, 116, 84, 116, 117, 123, 37, 35, 54, 96, 113, 112, 1, 75, 32, 0, 9, 7, 89, 95, 53, 6, 5, 10, 46, 14, 3, 13, 62, 26, 12, 28, 75, 77, 92, 10, 23, 22, 27, 81, 62, 30, 19, 29, 106, 47, 41, 61, 43, 122, 126, 26, 39, 38, 43, 13,
            41, 48, 113, 119, 122, 44, 61, 60, 53, 127, 16, 50, 37, 102, 98, 6, 51, 50, 63, 25, 197, 220, 236, 200, 218, 202, 153, 159, 130, 212, 197, 196, 205, 135, 232, 202, 205, 155, 220, 216, 202, 218, 229, 216, 211, 193, 195, 249, 223, 208, 220, 236, 239, 234, 250, 250, 174, 199, 229, 234, 234, 218, 229, 224, 244, 244, 204, 236, 253, 243, 220, 248, 234, 250, 197, 248, 243, 225, 227, 177,
            222, 254, 243, 253, 202, 143, 137, 157, 139, 182, 137, 140, 144, 144, 172, 142, 145, 190, 129, 132, 136, 136, 216, 181, 145, 136, 165, 152, 147, 129, 131, 189, 153, 128, 176, 148, 190, 174, 145, 172, 175, 189, 191, 237, 142, 172, 183, 225, 162, 166, 176, 160, 159, 138, 141, 144, 138, 134, 154, 136, 134, 134, 130, 148, 155, 156, 128, 135, 122, 127, 101, 124, 122, 122, 109, 97, 113, 115, 111, 117,
            101, 102, 104, 102, 127, 106, 108, 96, 122, 122, 108, 105, 122, 96, 99, 119, 99, 99, 97, 103, 79, 77, 93, 93, 74, 74, 92, 89, 74, 78, 75, 85, 85, 83, 69, 81, 73, 72, 72, 75, 90, 90, 76, 73, 90, 90, 94, 85, 83, 79, 71, 65, 56, 34, 56, 47, 33, 61, 41, 53, 47, 44, 46, 36, 63, 51, 13, 6, 17, 47, 17, 20, 27, 44, 25, 9, 6, 26, 30, 22, 63, 3, 17, 24, 25, 50, 37, 43, 33, 35,
            63, 1, 43, 48, 52, 123, 76, 123, 6, 0, 29, 18, 22, 103, 98, 26, 18, 25, 108, 30, 20, 97, 103, 30, 5, 19, 207, 206, 204, 137, 221, 214, 193, 207, 205, 207, 128, 129, 200, 200, 208, 133, 201, 206, 218, 202, 221, 205, 213, 223, 215, 215, 144, 153, 197, 206, 217, 215, 229, 231, 168, 229, 231, 226, 229, 249, 162, 241, 229, 224, 229, 239, 225, 225, 179, 218, 209, 200, 216, 250, 249, 249, 178,
            224, 233, 252, 244, 248, 248, 181, 132, 132, 156, 201, 136, 128, 153, 131, 134, 217, 192, 177, 138, 130, 133, 150, 159, 215, 216, 144, 144, 140, 136, 156, 158, 159, 208, 184, 167, 177, 145, 144, 174, 235, 171, 165, 167, 170, 162, 185, 226, 165, 169, 179, 181, 179, 144, 170, 250, 182, 185, 183, 167, 255, 142, 184, 166, 161, 185, 180, 160, 178, 176, 245, 99, 123, 8, 64, 64, 73, 67, 95, 79, 66, 84,
            72, 73, 73, 109, 116, 124, 94, 93, 93, 30, 92, 80, 84, 87, 93, 68, 17, 94, 86, 66, 80, 42, 105, 109, 108, 96, 47, 127, 101, 119, 119, 32, 101, 105, 112, 106, 76, 75, 93, 125, 124, 122, 63, 112, 114, 125, 120, 101, 97, 54, 100, 123, 118, 1, 14, 28, 73, 6, 14, 26, 8, 66, 13, 15, 21, 70, 4, 11, 11, 20, 30, 27, 13, 27, 27, 53, 44, 52, 22, 21, 21, 86, 27, 17, 3, 47, 39, 121, 105,
            61, 32, 47, 38, 39, 55, 96, 41, 39, 49, 33, 101, 52, 52, 44, 121, 61, 48, 50, 51, 55, 48, 36, 52, 50, 30, 5, 19, 207, 206, 204, 137, 194, 202, 218, 200, 206, 145, 128, 210, 201, 196, 207, 192, 206, 155, 208, 216, 200, 218, 156, 211, 221, 199, 144, 210, 217, 217, 218, 208, 233, 255, 237, 237, 199, 222, 202, 232, 231, 231, 160, 233, 239, 244, 240, 234, 232, 226, 184, 234, 241, 252, 247, 248,
            230, 179, 248, 240, 224, 242, 180, 251, 133, 159, 200, 138, 129, 129, 130, 136, 129, 151, 133, 133, 175, 182, 162, 128, 159, 159, 216, 151, 155, 136, 143, 221, 129, 156, 147, 154, 147, 131, 212, 157, 171, 189, 173, 233, 160, 160, 184, 237, 161, 172, 174, 175, 163, 164, 176, 160, 190, 140, 170, 182, 176, 184, 252, 190, 189, 190, 189, 176, 184, 179, 244, 161, 83, 91, 77, 103, 65, 15, 79, 66, 79,
            83, 76, 72, 67, 67, 4, 86, 85, 88, 83, 92, 74, 14, 14, 10, 28, 3, 30, 1, 24, 6, 57, 63, 67, 90, 78, 108, 107, 107, 95, 98, 97, 104, 101, 117, 82, 126, 116, 96, 58, 114, 107, 57, 105, 109, 115, 115, 117, 37, 62, 35, 71, 66, 85, 91, 62, 36, 63, 44, 60, 48, 88, 92, 86, 83, 81, 4, 8, 74, 49, 54, 63, 26, 11, 13, 27, 13, 18, 93, 33, 7, 17, 31, 18, 22, 6, 17, 106, 31, 33, 36, 43, 2, 1, 98, 38,
            39, 111, 56, 63, 62, 61, 60, 35, 34, 33, 116, 19, 18, 113, 57, 54, 42, 41, 40, 47, 122, 25, 24, 135, 207, 204, 137, 230, 231, 150, 192, 207, 153, 211, 210, 136, 193, 194, 195, 220, 221, 222, 192, 199, 198, 197, 144, 255, 254, 157, 213, 210, 151, 252, 253, 176, 230, 229, 179, 253, 252, 223, 161, 209, 198, 212, 161, 214, 213, 203, 209, 213, 216, 215, 213, 178, 183, 163, 161, 255, 252, 254, 229, 254,
            169, 188, 206, 172, 172, 160, 163, 165, 162, 162, 188, 183, 181, 184, 187, 187, 206, 205, 205, 197, 199, 129, 156, 159, 141, 194, 213, 174, 151, 139, 195, 139, 222, 221, 209, 226, 244, 244, 164, 161, 161, 184, 165, 252, 235, 155, 135, 129, 143, 142, 142, 151, 149, 137, 140, 136, 135, 134, 128, 251, 250, 248, 238, 234, 174, 177, 180, 88, 21, 0, 117, 74, 84, 30, 80, 11, 10, 8, 30, 26, 74, 75,
            75, 78, 83, 6, 17, 101, 121, 123, 117, 120, 120, 125, 127, 103, 98, 98, 109, 80, 86, 33, 32, 38, 48, 48, 116, 103, 98, 114, 63, 46, 91, 96, 126, 40, 102, 49, 48, 58, 89, 91, 85, 88, 88, 93, 95, 71, 66, 66, 77, 48, 18, 13, 8, 28, 2, 3, 3, 22, 11, 77, 8, 23, 1, 1, 0, 30, 85, 11, 15, 25, 23, 8, 9, 2, 73, 95, 94, 1, 0, 3, 91, 35, 58, 46, 44, 43, 43, 98, 35, 39, 55,
            111, 16, 51, 40, 48, 32, 14, 41, 57, 58, 53, 58, 46, 114, 59, 61, 52, 52, 46, 121, 55, 51, 199, 148, 223, 204, 204, 146, 197, 220, 196, 198, 197, 197, 128, 195, 205, 214, 202, 215, 217, 192, 223, 220, 200, 212, 221, 221, 141, 194, 195, 199, 196, 218, 248, 255, 174, 250, 235, 236, 248, 228, 237, 237, 189, 226, 233, 233, 240, 228, 249, 239, 213, 208, 208, 208, 206, 206, 190, 192, 213, 221,
            211, 212, 192, 181, 191, 187, 172, 168, 186, 170, 204, 171, 171, 166, 172, 165, 181, 203, 200, 177, 185, 154, 150, 222, 138, 223, 142, 152, 145, 150, 153, 135, 147, 215, 167, 217, 137, 158, 154, 155, 139, 129, 152, 237, 151, 147, 132, 128, 146, 130, 228, 131, 147, 158, 148, 157, 144, 158, 145, 152, 129, 243, 189, 180, 165, 164, 181, 178, 79, 11, 65, 71, 14, 67, 73, 91, 71, 79, 17, 1, 85, 72,
            71, 78, 95, 79, 15, 25, 122, 94, 69, 29, 107, 90, 85, 93, 82, 114, 76, 86, 98, 106, 102, 110, 107, 47, 69, 73, 79, 98, 114, 106, 99, 115, 36, 74, 106, 126, 118, 88, 109, 116, 94, 116, 118, 95, 127, 102, 87, 100, 127, 53, 41, 3, 9, 7, 9, 10, 46, 4, 6, 67, 35, 9, 7, 9, 3, 0, 44, 20, 20, 24, 10, 22, 16, 20, 6, 10, 49, 2, 29, 87, 57, 20, 56, 32, 45, 61, 110, 12, 41, 35, 54, 38,
            50, 0, 48, 38, 45, 41, 59, 57, 52, 60, 126, 13, 57, 58, 59, 60, 62, 34, 20, 62, 48, 117, 231, 202, 218, 194, 203, 219, 140, 238, 199, 205, 212, 196, 212, 227, 193, 198, 211, 214, 217, 213, 158, 239, 206, 216, 209, 218, 195, 216, 217, 217, 249, 218, 249, 255, 168, 219, 235, 236, 233, 227, 246, 163, 212, 243, 231, 227, 225, 196, 233, 240, 184, 202, 247, 229, 249, 220, 225, 248, 176, 197, 255, 250,
            241, 215, 131, 143, 200, 186, 135, 149, 137, 175, 139, 135, 192, 181, 143, 138, 129, 164, 140, 158, 138, 152, 153, 154, 220, 176, 147, 135, 133, 131, 159, 131, 141, 182, 162, 170, 166, 174, 171, 239, 138, 191, 173, 174, 224, 142, 182, 162, 170, 136, 191, 168, 171, 184, 185, 186, 252, 158, 189, 189, 164, 180, 184, 163, 167, 150, 66, 74, 70, 78, 75, 124, 73, 89, 86, 79, 69, 114, 86, 85, 65, 68, 94, 104, 65, 84,
            92, 80, 80, 105, 91, 80, 91, 120, 114, 116, 88, 90, 121, 110, 76, 108, 98, 110, 117, 95, 99, 109, 103, 100, 69, 107, 107, 118, 127, 59, 74, 120, 112, 120, 121, 61, 35, 80, 124, 126, 101, 114, 52, 71, 11, 5, 15, 12, 78, 93, 35, 29, 7, 13, 64, 40, 8, 19, 1, 23, 31, 8, 12, 61, 31, 6, 15, 93, 6, 28, 80, 52, 14, 7, 29, 7, 43, 63, 33, 38, 32, 3, 45, 62, 54, 99, 13, 32, 52, 44,
            33, 49, 122, 24, 61, 55, 42, 58, 46, 24, 42, 39, 53, 63, 50, 50, 48, 117, 254, 217, 201, 205, 203, 255, 201, 223, 193, 198, 206, 213, 134, 228, 204, 196, 212, 220, 221, 252, 198, 203, 217, 211, 214, 214, 212, 145, 226, 197, 213, 209, 239, 171, 204, 232, 250, 234, 201, 245, 246, 230, 238, 229, 227, 227, 164, 209, 232, 250, 252, 252, 190, 204, 245, 231, 247, 214, 232, 229, 243, 249, 240, 240, 142,
            203, 188, 155, 143, 139, 137, 205, 182, 138, 141, 132, 182, 149, 129, 147, 147, 148, 141, 138, 222, 187, 157, 132, 210, 165, 159, 157, 131, 154, 145, 176, 178, 191, 173, 167, 170, 170, 168, 237, 150, 177, 161, 165, 163, 231, 137, 164, 168, 176, 189, 173, 254, 156, 185, 179, 166, 182, 162, 156, 185, 164, 160, 245, 120, 78, 75, 76, 64, 91, 12, 121, 80, 66, 68, 68, 6, 100, 75, 75, 94, 82, 76, 80, 81,
            81, 79, 120, 74, 71, 85, 95, 82, 82, 80, 21, 94, 121, 105, 109, 103, 97, 107, 45, 65, 107, 97, 111, 97, 98, 65, 125, 110, 126, 118, 125, 123, 123, 60, 73, 96, 114, 116, 120, 120, 112, 52, 81, 3, 13, 14, 12, 28, 10, 2, 14, 7, 46, 15, 18, 18, 71, 54, 0, 25, 30, 22, 13, 94, 43, 14, 28, 22, 22, 80, 48, 17, 16, 6, 16, 57, 56, 39, 59, 8, 38, 34, 44, 44, 32, 41, 32, 42, 103, 23, 49,
            59, 47, 45, 42, 126, 22, 50, 57, 59, 48, 49, 37, 57, 37, 4, 48, 216, 200, 205, 199, 218, 143, 227, 203, 196, 131, 225, 215, 195, 213, 197, 194, 223, 155, 238, 214, 210, 202, 209, 216, 244, 193, 209, 210, 194, 222, 219, 219, 170, 207, 225, 250, 254, 227, 237, 244, 162, 192, 239, 229, 227, 202, 229, 247, 241, 254, 236, 185, 221, 254, 236, 244, 230, 242, 252, 248, 236, 246, 224, 252, 133, 133, 160, 128,
            137, 135, 160, 140, 145, 151, 175, 145, 131, 137, 176, 156, 138, 158, 174, 174, 191, 175, 176, 156, 129, 135, 208, 181, 151, 131, 145, 185, 171, 184, 188, 233, 157, 166, 182, 168, 142, 162, 179, 181, 230, 147, 173, 168, 191, 150, 183, 170, 170, 255, 142, 184, 177, 182, 190, 165, 246, 131, 166, 180, 78, 78, 8, 109, 79, 91, 73, 96, 77, 80, 84, 1, 116, 66, 71, 64, 84, 79, 24, 109, 76, 94, 88, 88,
            18, 96, 89, 75, 83, 122, 91, 70, 126, 43, 90, 108, 109, 106, 98, 121, 34, 87, 114, 96, 98, 98, 36, 81, 115, 118, 125, 87, 107, 114, 126, 120, 96, 51, 127, 119, 54, 67, 102, 116, 14, 14, 27, 73, 58, 0, 8, 12, 27, 46, 15, 18, 18, 71, 54, 0, 25, 30, 22, 13, 94, 43, 14, 28, 22, 22, 80, 60, 23, 5, 31, 16, 62, 107, 11, 44, 32, 59, 41, 63, 12, 38, 52, 97, 7, 52, 55, 32, 46, 123, 14, 56,
            50, 42, 57, 15, 55, 32, 36, 35, 63, 52, 32, 48, 206, 139, 235, 198, 202, 202, 255, 200, 214, 215, 204, 196, 203, 194, 202, 209, 154, 255, 217, 205, 219, 240, 204, 216, 220, 147, 226, 208, 216, 208, 209, 149, 187, 196, 248, 236, 224, 175, 222, 236, 236, 228, 229, 161, 180, 211, 235, 241, 251, 247, 184, 207, 241, 243, 233, 240, 247, 195, 226, 248, 245, 242, 185, 208, 139, 153, 134, 128, 128, 136, 159, 205,
            176, 130, 148, 136, 137, 180, 183, 177, 187, 175, 171, 170, 210, 188, 179, 179, 188, 182, 179, 165, 165, 219, 183, 185, 131, 142, 134, 157, 157, 155, 141, 153, 145, 227, 143, 143, 149, 235, 135, 137, 147, 158, 150, 141, 141, 139, 157, 137, 129, 243, 159, 151, 144, 132, 248, 129, 99, 102, 109, 122, 122, 110, 97, 125, 113, 108, 102, 103, 117, 11, 118, 96, 107, 110, 125, 106, 106, 31, 127, 104, 96,
            97, 117, 127, 98, 23, 97, 101, 78, 74, 92, 76, 46, 73, 69, 72, 78, 71, 78, 64, 75, 66, 87, 86, 54, 78, 86, 78, 95, 75, 95, 85, 50, 82, 92, 93, 85, 66, 70, 71, 47, 37, 60, 73, 59, 63, 40, 44, 54, 38, 64, 39, 47, 34, 40, 33, 52, 58, 53, 60, 45, 44, 37, 48, 48, 60, 60, 81, 58, 62, 57, 60, 30, 107, 26, 12, 15, 12, 4, 8, 6, 0, 21, 18, 18, 23, 101, 0, 20, 31, 21, 10, 25, 126,
            50, 18, 97, 103, 101, 103, 97, 111, 109, 36, 239, 248, 228, 228, 130, 252, 255, 249, 142, 240, 244, 226, 138, 244, 247, 230, 150, 232, 246, 250, 146, 200, 206, 234, 253, 225, 156, 227, 249, 229, 152, 226, 218, 199, 164, 219, 222, 195, 160, 222, 174, 205, 197, 214, 213, 200, 202, 214, 182, 213, 221, 206, 205, 208, 218, 219, 193, 191, 194, 212, 209, 216, 218, 185, 185, 199, 186, 172, 169, 160, 170, 171, 206,
            176, 153, 140, 132, 136, 136, 197, 147, 136, 216, 139, 155, 142, 137, 148, 128, 150, 148, 209, 164, 146, 133, 128, 175, 184, 188, 128, 170, 245, 236, 237, 134, 162, 180, 164, 146, 174, 169, 160, 137, 175, 185, 180, 174, 229, 252, 253, 157, 163, 181, 191, 236, 247, 244, 157, 67, 76, 64, 19, 14, 15, 96, 66, 85, 25, 0, 1, 101, 75, 75, 86, 95, 1, 24, 25, 110, 90, 78, 84, 93, 87, 102, 94, 90, 66, 89, 80, 48, 43, 40, 70,
            126, 106, 98, 68, 108, 119, 101, 115, 99, 116, 112, 63, 58, 59, 93, 107, 108, 112, 110, 73, 119, 107, 100, 43, 54, 55, 64, 122, 30, 10, 4, 63, 1, 3, 25, 0, 7, 89, 64, 65, 40, 18, 9, 7, 31, 9, 55, 31, 42, 13, 29, 25, 23, 0, 74, 81, 86, 58, 21, 7, 33, 46, 60, 0, 42, 117, 108, 109, 15, 34, 50, 42, 35, 51, 126, 101, 122, 22, 57, 43, 53, 58, 40, 25, 55, 32, 51, 35, 63, 39, 32, 60, 197, 197,
            146, 137, 142, 234, 212, 206, 202, 194, 206, 198, 195, 238, 224, 159, 154, 155, 152, 252, 198, 220, 212, 220, 220, 212, 213, 139, 150, 206, 205, 204, 243, 198, 197, 237, 234, 175, 196, 197, 239, 238, 243, 242, 255, 254, 253, 252, 215, 214, 252, 253, 214, 215, 241, 240, 225, 224, 176, 194, 243, 244, 225, 231, 131, 159, 145, 189, 151, 159, 137, 164, 166, 217, 192, 193, 168, 134, 137, 128, 192, 219,
            216, 189, 155, 140, 159, 143, 155, 131, 132, 152, 153, 153, 206, 213, 234, 152, 177, 164, 172, 160, 160, 247, 226, 227, 141, 160, 180, 172, 161, 177, 147, 159, 226, 249, 254, 140, 185, 190, 167, 161, 185, 165, 175, 131, 173, 165, 79, 98, 76, 19, 14, 15, 96, 76, 81, 87, 26, 1, 6, 107, 69, 86, 78, 104, 81, 67, 91, 5, 28, 29, 112, 90, 84, 11, 22, 23, 117, 70, 97, 49, 40, 41, 90, 102, 111, 102,
            75, 103, 58, 66, 64, 82, 40, 70, 92, 72, 52, 90, 88, 80, 48, 94, 87, 92, 60, 66, 84, 81, 56, 70, 40, 37, 68, 58, 44, 60, 64, 35, 33, 36, 76, 47, 46, 43, 72, 28, 3, 2, 1, 52, 51, 27, 24, 51, 33, 42, 92, 57, 34, 47, 88, 56, 43, 51, 12, 40, 58, 46, 60, 34, 43, 45, 52, 50, 102, 46, 55, 101, 40, 62, 41, 44, 55, 45, 57, 57, 26, 7, 20, 125, 30, 31, 57, 56, 217, 216, 229, 200, 214, 235,
            205, 212, 209, 131, 201, 210, 134, 213, 193, 212, 207, 210, 202, 220, 218, 247, 232, 233, 158, 241, 213, 214, 223, 217, 240, 212, 254, 238, 202, 236, 233, 230, 226, 217, 235, 238, 229, 161, 239, 244, 164, 247, 255, 234, 237, 240, 236, 250, 248, 216, 252, 247, 212, 240, 226, 242, 209, 251, 142, 191, 129, 132, 139, 207, 133, 158, 194, 145, 133, 144, 147, 142, 150, 128, 158, 178, 150, 141, 155, 141, 138,
            156, 158, 211, 153, 130, 214, 133, 145, 132, 191, 162, 186, 172, 170, 134, 162, 185, 167, 177, 182, 160, 170, 231, 183, 173, 181, 174, 180, 189, 254, 189, 185, 253, 190, 182, 163, 162, 158, 158, 140, 249, 98, 98, 108, 5, 102, 102, 120, 1, 106, 103, 120, 13, 110, 99, 112, 9, 120, 94, 95, 80, 80, 123, 93, 73, 87, 19, 89, 66, 22, 69, 81, 68, 127, 98, 122, 108, 106, 74, 98, 105, 70, 98, 116,
            100, 38, 110, 119, 37, 104, 126, 105, 108, 119, 109, 121, 121, 90, 68, 72, 61, 94, 90, 76, 57
        };

        /// <summary>
        /// One slot per accessor, 336 slots for String0 to String335, and slot n belongs to Stringn
        /// alone. A null slot means that string has not been decoded yet. Reads and writes are
        /// plain array accesses without locking. Two threads calling the same accessor for the
        /// first time may both decode; each writes an equal string, and the later write replaces
        /// the earlier one.
        /// </summary>
        internal static string[] Cache = new string[336];

        /// <summary>
        /// Decodes bytes offset through offset + count - 1 as UTF-8, stores the result in
        /// Cache[index] and returns it. The caller thus gets the same instance that later calls
        /// read from the cache. It relies on EncodedBytes already being rewritten, which the
        /// runtime ensures: calling this static method triggers the type's static constructor
        /// first. Every call shown comes from an accessor, and Decode does no range checks of its
        /// own.
        /// </summary>
        private static string Decode(int index, int offset, int count)
        {
            // Invalid UTF-8 sequences in the slice do not throw; Encoding.UTF8 replaces them with
            // U+FFFD. An offset or count outside the array does throw here, before anything is
            // written to Cache, so the slot stays null.
            var text = Encoding.UTF8.GetString(EncodedBytes, offset, count);
            // Storing before returning is what lets the ?? in the accessor skip Decode next time.
            // The slot is overwritten without a check, so a repeated decode of the same slot
            // replaces the earlier string with an equal one.
            Cache[index] = text;
            return text;
        }

        /// <summary>
        /// Runs once, after the field initializers have built EncodedBytes and Cache and before the
        /// first access to any member of Constants. Because the class declares this constructor
        /// explicitly, the runtime runs it at that first access rather than at an earlier point of
        /// its own choosing. The rewrite must happen exactly once: XOR with the same mask undoes
        /// itself, so a second pass would restore the literal values and every later decode would
        /// yield different text.
        /// </summary>
        static Constants()
        {
            // Walks every position from 0 to 4287. The position is part of the mask, so stored
            // values cannot be moved within the initializer without being recomputed for their new
            // positions.
            for (var i = 0; i < EncodedBytes.Length; i++)
            {
                // The byte is widened to int, XORed with i and 170 in 32 bits, and the cast back
                // to byte keeps only the low 8 bits. As a result, position 256 uses the same mask
                // as position 0, and position 300 the same as position 44 (300 - 256). For a byte
                // meant to read as v at position p, the stored literal must be v ^ (p & 255) ^
                // 170.
                EncodedBytes[i] = (byte)(EncodedBytes[i] ^ i ^ 170);
            }
        }
    }
}
