/*
 * Holds a fixed table of text as one byte array and hands out each entry through a numbered static
 * accessor, which turns a fixed byte range of the array into a string on first use and reuses that
 * string afterwards. The static constructor fills the array with masked bytes and then reverses
 * the mask in place by XOR-ing each byte with its index and 0xAA, so by the time any accessor runs
 * the array holds plain UTF-8. Each accessor checks its own slot in a 273-entry cache. On a miss
 * it calls Decode with a hard-coded offset and length, and Decode decodes that range and stores
 * the result in the slot. The 273 ranges lie back to back in accessor order from offset 0 up to
 * 3988, with no gaps or overlaps, so changing one entry's length means shifting the offset of
 * every later accessor.
 */
using System.Net.NetworkInformation;
using TradingPlatform.BusinessLayer;
using System.Security.Cryptography;
using System.Net.Http.Headers;
using System.Text.Json.Serialization;
using Newtonsoft.Json;
using System.Runtime.InteropServices;
using System.Text;
using StreamConnectionManager;
using Newtonsoft.Json.Linq;
using System.Runtime.CompilerServices;
using System.Text.Json;
using System.Net.Http;
using System.Collections.Concurrent;

namespace WooXVendor
{
	/// <summary>
	/// The class has only static members, so this layout and character-set setting affects no
	/// instance data; Data and Cache are shared by the whole process.
	/// </summary>
	[StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
	internal class EncryptedStrings
	{
		/// <summary>
		/// Holds the byte ranges of all entries back to back. Once the static constructor finishes
		/// it contains the unmasked UTF-8 bytes, and Decode reads from it directly, so anything
		/// that writes to it afterwards changes what later first-time lookups return.
		/// </summary>
		internal static byte[] Data;

		/// <summary>
		/// One slot per accessor, indexed by the number in the accessor's name. A slot stays null
		/// until that accessor's first call, and a non-null slot is returned as it is, so a string
		/// stored here by other code replaces the decoded text for that index.
		/// </summary>
		internal static string[] Cache;

		/// <summary>
		/// Turns length bytes of Data, starting at offset, into a string and caches it under index.
		/// The length counts bytes, not characters, so an entry holding multi-byte UTF-8 characters
		/// yields a string shorter than its length. Each caller passes its own range, and the index
		/// only picks the cache slot; it is not checked against the range.
		/// </summary>
		private static string Decode(int index, int offset, int length)
		{
			// Encoding.UTF8 replaces a malformed byte sequence with U+FFFD rather than throwing.
			// An offset plus length past the end of Data throws ArgumentOutOfRangeException before
			// anything is cached.
			string text = Encoding.UTF8.GetString(Data, offset, length);
			// Storing the string before returning it is what lets every later call of the same
			// accessor skip decoding. A zero-length range still stores an empty, non-null string,
			// so it is cached as well.
			Cache[index] = text;
			// The instance returned here is the one kept in the cache, so later calls of the same
			// accessor return this same reference.
			return text;
		}

		/// <summary>
		/// The first range, bytes 0 through 39. Get1 begins at 40, where these 40 bytes end, and
		/// every later offset is built the same way from the entry before it.
		/// </summary>
		public static string Get0()
		{
			return Cache[0] ?? Decode(0, 0, 40);
		}

		/// <summary>
		/// Covers bytes 40 to 44; the constructor unmasked its first byte with (40 ^ 0xAA) &amp;
		/// 0xFF, which is 0x82.
		/// </summary>
		public static string Get1()
		{
			return Cache[1] ?? Decode(1, 40, 5);
		}

		/// <summary>
		/// On a cache hit the right-hand side of ?? is never evaluated, so offset 45 and length 19
		/// are used only on the first call.
		/// </summary>
		public static string Get2()
		{
			return Cache[2] ?? Decode(2, 45, 19);
		}

		/// <summary>
		/// 97 bytes, offsets 64 through 160, the third-longest entry after Get81 and Get119; the
		/// constructor's mask at byte 64 was 0x40 ^ 0xAA = 0xEA.
		/// </summary>
		public static string Get3()
		{
			return Cache[3] ?? Decode(3, 64, 97);
		}

		/// <summary>
		/// Starts at 161, which is 64 + 97 from Get3; byte 161 is 0xA1, so its mask was 0xA1 ^ 0xAA
		/// = 0x0B.
		/// </summary>
		public static string Get4()
		{
			return Cache[4] ?? Decode(4, 161, 15);
		}

		public static string Get5()
		{
			return Cache[5] ?? Decode(5, 176, 13);
		}

		/// <summary>
		/// 23 bytes ending at offset 211, one before Get7's start at 212.
		/// </summary>
		public static string Get6()
		{
			return Cache[6] ?? Decode(6, 189, 23);
		}

		public static string Get7()
		{
			return Cache[7] ?? Decode(7, 212, 6);
		}

		public static string Get8()
		{
			return Cache[8] ?? Decode(8, 218, 15);
		}

		public static string Get9()
		{
			return Cache[9] ?? Decode(9, 233, 9);
		}

		/// <summary>
		/// Its 18 bytes run from 242 to 259 and cross the 256 boundary, so within this one entry
		/// the constructor's mask went from 0x55 at byte 255 to 0xAA at byte 256.
		/// </summary>
		public static string Get10()
		{
			return Cache[10] ?? Decode(10, 242, 18);
		}

		/// <summary>
		/// Offset 260 is 0x104. XOR-ing it with 0xAA gives 0x1AE, and the byte cast in the
		/// constructor kept only 0xAE as this byte's mask.
		/// </summary>
		public static string Get11()
		{
			return Cache[11] ?? Decode(11, 260, 25);
		}

		public static string Get12()
		{
			return Cache[12] ?? Decode(12, 285, 20);
		}

		public static string Get13()
		{
			return Cache[13] ?? Decode(13, 305, 19);
		}

		public static string Get14()
		{
			return Cache[14] ?? Decode(14, 324, 4);
		}

		public static string Get15()
		{
			return Cache[15] ?? Decode(15, 328, 16);
		}

		public static string Get16()
		{
			return Cache[16] ?? Decode(16, 344, 26);
		}

		public static string Get17()
		{
			return Cache[17] ?? Decode(17, 370, 21);
		}

		public static string Get18()
		{
			return Cache[18] ?? Decode(18, 391, 19);
		}

		public static string Get19()
		{
			return Cache[19] ?? Decode(19, 410, 18);
		}

		public static string Get20()
		{
			return Cache[20] ?? Decode(20, 428, 27);
		}

		public static string Get21()
		{
			return Cache[21] ?? Decode(21, 455, 5);
		}

		public static string Get22()
		{
			return Cache[22] ?? Decode(22, 460, 6);
		}

		public static string Get23()
		{
			return Cache[23] ?? Decode(23, 466, 25);
		}

		public static string Get24()
		{
			return Cache[24] ?? Decode(24, 491, 9);
		}

		public static string Get25()
		{
			return Cache[25] ?? Decode(25, 500, 7);
		}

		public static string Get26()
		{
			return Cache[26] ?? Decode(26, 507, 4);
		}

		/// <summary>
		/// Two bytes, 511 and 512, straddling a multiple of 256. The string has one or two
		/// characters, depending on whether the two bytes form a single UTF-8 sequence.
		/// </summary>
		public static string Get27()
		{
			return Cache[27] ?? Decode(27, 511, 2);
		}

		/// <summary>
		/// One byte at 513 yields one character: the byte itself if it is below 0x80, otherwise
		/// U+FFFD from the replacement fallback of Encoding.UTF8.
		/// </summary>
		public static string Get28()
		{
			return Cache[28] ?? Decode(28, 513, 1);
		}

		/// <summary>
		/// Same length as Get30, 28 bytes, but a separate range, 514 through 541. Because each
		/// range starts where the previous one ends, equal lengths never mean shared bytes.
		/// </summary>
		public static string Get29()
		{
			return Cache[29] ?? Decode(29, 514, 28);
		}

		public static string Get30()
		{
			return Cache[30] ?? Decode(30, 542, 28);
		}

		/// <summary>
		/// 39 bytes, 570 through 608, which ends one byte before Get32's start.
		/// </summary>
		public static string Get31()
		{
			return Cache[31] ?? Decode(31, 570, 39);
		}

		public static string Get32()
		{
			return Cache[32] ?? Decode(32, 609, 19);
		}

		public static string Get33()
		{
			return Cache[33] ?? Decode(33, 628, 23);
		}

		public static string Get34()
		{
			return Cache[34] ?? Decode(34, 651, 21);
		}

		/// <summary>
		/// Length 0 makes Decode return an empty string without reading any byte. That string is
		/// non-null, so it is cached like any other. Offset 672 is shared with Get36, the only
		/// offset in the table used twice.
		/// </summary>
		public static string Get35()
		{
			return Cache[35] ?? Decode(35, 672, 0);
		}

		/// <summary>
		/// Starts at 672, the same offset as Get35, and reads 13 bytes up to 684; byte 672 is
		/// 0x2A0, so its first byte's mask was 0xA0 ^ 0xAA = 0x0A.
		/// </summary>
		public static string Get36()
		{
			return Cache[36] ?? Decode(36, 672, 13);
		}

		public static string Get37()
		{
			return Cache[37] ?? Decode(37, 685, 1);
		}

		public static string Get38()
		{
			return Cache[38] ?? Decode(38, 686, 8);
		}

		/// <summary>
		/// Get39, Get40 and Get41 are three 4-byte ranges in a row, covering 694 to 705.
		/// </summary>
		public static string Get39()
		{
			return Cache[39] ?? Decode(39, 694, 4);
		}

		public static string Get40()
		{
			return Cache[40] ?? Decode(40, 698, 4);
		}

		public static string Get41()
		{
			return Cache[41] ?? Decode(41, 702, 4);
		}

		public static string Get42()
		{
			return Cache[42] ?? Decode(42, 706, 1);
		}

		/// <summary>
		/// One byte at 706, between the 4-byte run that ends at 705 and Get43's 3 bytes starting at
		/// 707.
		/// </summary>
		public static string Get43()
		{
			return Cache[43] ?? Decode(43, 707, 3);
		}

		public static string Get44()
		{
			return Cache[44] ?? Decode(44, 710, 3);
		}

		public static string Get45()
		{
			return Cache[45] ?? Decode(45, 713, 14);
		}

		/// <summary>
		/// 34 bytes, 727 through 760, followed by a one-byte entry at 761.
		/// </summary>
		public static string Get46()
		{
			return Cache[46] ?? Decode(46, 727, 34);
		}

		public static string Get47()
		{
			return Cache[47] ?? Decode(47, 761, 1);
		}

		/// <summary>
		/// Covers 762 to 772, so it spans offset 768 = 3 × 256, where the mask returns to 0xAA
		/// partway through the entry.
		/// </summary>
		public static string Get48()
		{
			return Cache[48] ?? Decode(48, 762, 11);
		}

		public static string Get49()
		{
			return Cache[49] ?? Decode(49, 773, 8);
		}

		/// <summary>
		/// Offset 781 is 0x30D, so its first byte's mask was 0x0D ^ 0xAA = 0xA7.
		/// </summary>
		public static string Get50()
		{
			return Cache[50] ?? Decode(50, 781, 15);
		}

		public static string Get51()
		{
			return Cache[51] ?? Decode(51, 796, 9);
		}

		public static string Get52()
		{
			return Cache[52] ?? Decode(52, 805, 11);
		}

		public static string Get53()
		{
			return Cache[53] ?? Decode(53, 816, 5);
		}

		/// <summary>
		/// Starts a run of three 4-byte entries at 821, 825 and 829, each beginning four bytes
		/// after the one before it.
		/// </summary>
		public static string Get54()
		{
			return Cache[54] ?? Decode(54, 821, 4);
		}

		public static string Get55()
		{
			return Cache[55] ?? Decode(55, 825, 4);
		}

		public static string Get56()
		{
			return Cache[56] ?? Decode(56, 829, 4);
		}

		/// <summary>
		/// The cache slot and the Decode index are both 57. If they differed, the first call would
		/// fill another accessor's slot and this one would decode again on every call.
		/// </summary>
		public static string Get57()
		{
			return Cache[57] ?? Decode(57, 833, 9);
		}

		public static string Get58()
		{
			return Cache[58] ?? Decode(58, 842, 11);
		}

		public static string Get59()
		{
			return Cache[59] ?? Decode(59, 853, 7);
		}

		public static string Get60()
		{
			return Cache[60] ?? Decode(60, 860, 4);
		}

		public static string Get61()
		{
			return Cache[61] ?? Decode(61, 864, 2);
		}

		public static string Get62()
		{
			return Cache[62] ?? Decode(62, 866, 5);
		}

		public static string Get63()
		{
			return Cache[63] ?? Decode(63, 871, 2);
		}

		public static string Get64()
		{
			return Cache[64] ?? Decode(64, 873, 4);
		}

		public static string Get65()
		{
			return Cache[65] ?? Decode(65, 877, 7);
		}

		public static string Get66()
		{
			return Cache[66] ?? Decode(66, 884, 5);
		}

		public static string Get67()
		{
			return Cache[67] ?? Decode(67, 889, 3);
		}

		public static string Get68()
		{
			return Cache[68] ?? Decode(68, 892, 15);
		}

		public static string Get69()
		{
			return Cache[69] ?? Decode(69, 907, 15);
		}

		public static string Get70()
		{
			return Cache[70] ?? Decode(70, 922, 6);
		}

		public static string Get71()
		{
			return Cache[71] ?? Decode(71, 928, 9);
		}

		public static string Get72()
		{
			return Cache[72] ?? Decode(72, 937, 12);
		}

		public static string Get73()
		{
			return Cache[73] ?? Decode(73, 949, 12);
		}

		public static string Get74()
		{
			return Cache[74] ?? Decode(74, 961, 14);
		}

		public static string Get75()
		{
			return Cache[75] ?? Decode(75, 975, 8);
		}

		public static string Get76()
		{
			return Cache[76] ?? Decode(76, 983, 21);
		}

		/// <summary>
		/// 33 bytes from 1004 to 1036, crossing 1024 = 4 × 256; it is followed by a one-byte entry
		/// at 1037.
		/// </summary>
		public static string Get77()
		{
			return Cache[77] ?? Decode(77, 1004, 33);
		}

		public static string Get78()
		{
			return Cache[78] ?? Decode(78, 1037, 1);
		}

		public static string Get79()
		{
			return Cache[79] ?? Decode(79, 1038, 11);
		}

		public static string Get80()
		{
			return Cache[80] ?? Decode(80, 1049, 11);
		}

		/// <summary>
		/// The longest range in the table, 121 bytes from 1060 through 1180; Get82 starts at 1181.
		/// </summary>
		public static string Get81()
		{
			return Cache[81] ?? Decode(81, 1060, 121);
		}

		public static string Get82()
		{
			return Cache[82] ?? Decode(82, 1181, 17);
		}

		public static string Get83()
		{
			return Cache[83] ?? Decode(83, 1198, 12);
		}

		public static string Get84()
		{
			return Cache[84] ?? Decode(84, 1210, 13);
		}

		public static string Get85()
		{
			return Cache[85] ?? Decode(85, 1223, 9);
		}

		public static string Get86()
		{
			return Cache[86] ?? Decode(86, 1232, 9);
		}

		public static string Get87()
		{
			return Cache[87] ?? Decode(87, 1241, 6);
		}

		public static string Get88()
		{
			return Cache[88] ?? Decode(88, 1247, 11);
		}

		public static string Get89()
		{
			return Cache[89] ?? Decode(89, 1258, 7);
		}

		public static string Get90()
		{
			return Cache[90] ?? Decode(90, 1265, 5);
		}

		public static string Get91()
		{
			return Cache[91] ?? Decode(91, 1270, 6);
		}

		public static string Get92()
		{
			return Cache[92] ?? Decode(92, 1276, 4);
		}

		/// <summary>
		/// Offset 1280 is 5 × 256, so its first byte had the same 0xAA mask as byte 0 of the table.
		/// </summary>
		public static string Get93()
		{
			return Cache[93] ?? Decode(93, 1280, 4);
		}

		public static string Get94()
		{
			return Cache[94] ?? Decode(94, 1284, 1);
		}

		public static string Get95()
		{
			return Cache[95] ?? Decode(95, 1285, 10);
		}

		public static string Get96()
		{
			return Cache[96] ?? Decode(96, 1295, 9);
		}

		public static string Get97()
		{
			return Cache[97] ?? Decode(97, 1304, 16);
		}

		/// <summary>
		/// 42 bytes, 1320 through 1361, the same length as Get108.
		/// </summary>
		public static string Get98()
		{
			return Cache[98] ?? Decode(98, 1320, 42);
		}

		public static string Get99()
		{
			return Cache[99] ?? Decode(99, 1362, 14);
		}

		public static string Get100()
		{
			return Cache[100] ?? Decode(100, 1376, 7);
		}

		public static string Get101()
		{
			return Cache[101] ?? Decode(101, 1383, 10);
		}

		public static string Get102()
		{
			return Cache[102] ?? Decode(102, 1393, 15);
		}

		public static string Get103()
		{
			return Cache[103] ?? Decode(103, 1408, 8);
		}

		public static string Get104()
		{
			return Cache[104] ?? Decode(104, 1416, 8);
		}

		public static string Get105()
		{
			return Cache[105] ?? Decode(105, 1424, 17);
		}

		public static string Get106()
		{
			return Cache[106] ?? Decode(106, 1441, 17);
		}

		public static string Get107()
		{
			return Cache[107] ?? Decode(107, 1458, 28);
		}

		/// <summary>
		/// Also 42 bytes, 1486 to 1527; its last byte sits just before Get109 starts at 1528.
		/// </summary>
		public static string Get108()
		{
			return Cache[108] ?? Decode(108, 1486, 42);
		}

		/// <summary>
		/// Runs from 1528 to 1545 and spans 1536 = 6 × 256.
		/// </summary>
		public static string Get109()
		{
			return Cache[109] ?? Decode(109, 1528, 18);
		}

		public static string Get110()
		{
			return Cache[110] ?? Decode(110, 1546, 16);
		}

		public static string Get111()
		{
			return Cache[111] ?? Decode(111, 1562, 23);
		}

		public static string Get112()
		{
			return Cache[112] ?? Decode(112, 1585, 33);
		}

		/// <summary>
		/// 43 bytes, 1618 through 1660, the same length as Get148.
		/// </summary>
		public static string Get113()
		{
			return Cache[113] ?? Decode(113, 1618, 43);
		}

		public static string Get114()
		{
			return Cache[114] ?? Decode(114, 1661, 23);
		}

		public static string Get115()
		{
			return Cache[115] ?? Decode(115, 1684, 32);
		}

		public static string Get116()
		{
			return Cache[116] ?? Decode(116, 1716, 11);
		}

		/// <summary>
		/// 45 bytes, 1727 through 1771. It is one of eight entries longer than 40 bytes; the others
		/// are Get3, Get81, Get98, Get108, Get113, Get119 and Get148.
		/// </summary>
		public static string Get117()
		{
			return Cache[117] ?? Decode(117, 1727, 45);
		}

		/// <summary>
		/// Runs from 1772 to 1799, crossing 1792 = 7 × 256.
		/// </summary>
		public static string Get118()
		{
			return Cache[118] ?? Decode(118, 1772, 28);
		}

		/// <summary>
		/// The second-longest entry, 112 bytes from 1800 to 1911; its mask started at 0x08 ^ 0xAA =
		/// 0xA2, since 1800 is 0x708.
		/// </summary>
		public static string Get119()
		{
			return Cache[119] ?? Decode(119, 1800, 112);
		}

		public static string Get120()
		{
			return Cache[120] ?? Decode(120, 1912, 16);
		}

		public static string Get121()
		{
			return Cache[121] ?? Decode(121, 1928, 4);
		}

		public static string Get122()
		{
			return Cache[122] ?? Decode(122, 1932, 2);
		}

		public static string Get123()
		{
			return Cache[123] ?? Decode(123, 1934, 13);
		}

		public static string Get124()
		{
			return Cache[124] ?? Decode(124, 1947, 12);
		}

		public static string Get125()
		{
			return Cache[125] ?? Decode(125, 1959, 13);
		}

		public static string Get126()
		{
			return Cache[126] ?? Decode(126, 1972, 4);
		}

		public static string Get127()
		{
			return Cache[127] ?? Decode(127, 1976, 9);
		}

		public static string Get128()
		{
			return Cache[128] ?? Decode(128, 1985, 10);
		}

		public static string Get129()
		{
			return Cache[129] ?? Decode(129, 1995, 6);
		}

		public static string Get130()
		{
			return Cache[130] ?? Decode(130, 2001, 2);
		}

		public static string Get131()
		{
			return Cache[131] ?? Decode(131, 2003, 11);
		}

		public static string Get132()
		{
			return Cache[132] ?? Decode(132, 2014, 14);
		}

		public static string Get133()
		{
			return Cache[133] ?? Decode(133, 2028, 5);
		}

		public static string Get134()
		{
			return Cache[134] ?? Decode(134, 2033, 5);
		}

		public static string Get135()
		{
			return Cache[135] ?? Decode(135, 2038, 6);
		}

		/// <summary>
		/// 6 bytes from 2044 to 2049, crossing 2048 = 8 × 256. Get135, Get136 and Get137 are three
		/// consecutive 6-byte entries.
		/// </summary>
		public static string Get136()
		{
			return Cache[136] ?? Decode(136, 2044, 6);
		}

		public static string Get137()
		{
			return Cache[137] ?? Decode(137, 2050, 6);
		}

		public static string Get138()
		{
			return Cache[138] ?? Decode(138, 2056, 9);
		}

		public static string Get139()
		{
			return Cache[139] ?? Decode(139, 2065, 10);
		}

		public static string Get140()
		{
			return Cache[140] ?? Decode(140, 2075, 12);
		}

		public static string Get141()
		{
			return Cache[141] ?? Decode(141, 2087, 12);
		}

		public static string Get142()
		{
			return Cache[142] ?? Decode(142, 2099, 17);
		}

		public static string Get143()
		{
			return Cache[143] ?? Decode(143, 2116, 11);
		}

		public static string Get144()
		{
			return Cache[144] ?? Decode(144, 2127, 9);
		}

		public static string Get145()
		{
			return Cache[145] ?? Decode(145, 2136, 9);
		}

		public static string Get146()
		{
			return Cache[146] ?? Decode(146, 2145, 7);
		}

		public static string Get147()
		{
			return Cache[147] ?? Decode(147, 2152, 20);
		}

		/// <summary>
		/// 43 bytes, 2172 to 2214, matching Get113's length.
		/// </summary>
		public static string Get148()
		{
			return Cache[148] ?? Decode(148, 2172, 43);
		}

		public static string Get149()
		{
			return Cache[149] ?? Decode(149, 2215, 12);
		}

		public static string Get150()
		{
			return Cache[150] ?? Decode(150, 2227, 36);
		}

		public static string Get151()
		{
			return Cache[151] ?? Decode(151, 2263, 13);
		}

		/// <summary>
		/// Runs from 2276 through 2312, spanning 2304 = 9 × 256.
		/// </summary>
		public static string Get152()
		{
			return Cache[152] ?? Decode(152, 2276, 37);
		}

		public static string Get153()
		{
			return Cache[153] ?? Decode(153, 2313, 16);
		}

		/// <summary>
		/// 40 bytes, the same length as Get0, covering 2329 through 2368.
		/// </summary>
		public static string Get154()
		{
			return Cache[154] ?? Decode(154, 2329, 40);
		}

		public static string Get155()
		{
			return Cache[155] ?? Decode(155, 2369, 13);
		}

		public static string Get156()
		{
			return Cache[156] ?? Decode(156, 2382, 37);
		}

		public static string Get157()
		{
			return Cache[157] ?? Decode(157, 2419, 13);
		}

		public static string Get158()
		{
			return Cache[158] ?? Decode(158, 2432, 39);
		}

		public static string Get159()
		{
			return Cache[159] ?? Decode(159, 2471, 38);
		}

		public static string Get160()
		{
			return Cache[160] ?? Decode(160, 2509, 16);
		}

		public static string Get161()
		{
			return Cache[161] ?? Decode(161, 2525, 23);
		}

		public static string Get162()
		{
			return Cache[162] ?? Decode(162, 2548, 4);
		}

		/// <summary>
		/// Runs from 2552 to 2562, crossing 2560 = 10 × 256.
		/// </summary>
		public static string Get163()
		{
			return Cache[163] ?? Decode(163, 2552, 11);
		}

		public static string Get164()
		{
			return Cache[164] ?? Decode(164, 2563, 8);
		}

		public static string Get165()
		{
			return Cache[165] ?? Decode(165, 2571, 12);
		}

		public static string Get166()
		{
			return Cache[166] ?? Decode(166, 2583, 11);
		}

		public static string Get167()
		{
			return Cache[167] ?? Decode(167, 2594, 15);
		}

		public static string Get168()
		{
			return Cache[168] ?? Decode(168, 2609, 13);
		}

		public static string Get169()
		{
			return Cache[169] ?? Decode(169, 2622, 12);
		}

		/// <summary>
		/// Offset 2634 is 0xA4A, so the byte-cast mask at its start was 0x4A ^ 0xAA = 0xE0.
		/// </summary>
		public static string Get170()
		{
			return Cache[170] ?? Decode(170, 2634, 12);
		}

		public static string Get171()
		{
			return Cache[171] ?? Decode(171, 2646, 21);
		}

		public static string Get172()
		{
			return Cache[172] ?? Decode(172, 2667, 8);
		}

		public static string Get173()
		{
			return Cache[173] ?? Decode(173, 2675, 12);
		}

		public static string Get174()
		{
			return Cache[174] ?? Decode(174, 2687, 16);
		}

		public static string Get175()
		{
			return Cache[175] ?? Decode(175, 2703, 17);
		}

		public static string Get176()
		{
			return Cache[176] ?? Decode(176, 2720, 16);
		}

		public static string Get177()
		{
			return Cache[177] ?? Decode(177, 2736, 17);
		}

		public static string Get178()
		{
			return Cache[178] ?? Decode(178, 2753, 15);
		}

		public static string Get179()
		{
			return Cache[179] ?? Decode(179, 2768, 24);
		}

		public static string Get180()
		{
			return Cache[180] ?? Decode(180, 2792, 15);
		}

		/// <summary>
		/// Runs from 2807 through 2825, crossing 2816 = 11 × 256.
		/// </summary>
		public static string Get181()
		{
			return Cache[181] ?? Decode(181, 2807, 19);
		}

		public static string Get182()
		{
			return Cache[182] ?? Decode(182, 2826, 19);
		}

		public static string Get183()
		{
			return Cache[183] ?? Decode(183, 2845, 5);
		}

		public static string Get184()
		{
			return Cache[184] ?? Decode(184, 2850, 13);
		}

		public static string Get185()
		{
			return Cache[185] ?? Decode(185, 2863, 9);
		}

		public static string Get186()
		{
			return Cache[186] ?? Decode(186, 2872, 7);
		}

		public static string Get187()
		{
			return Cache[187] ?? Decode(187, 2879, 3);
		}

		public static string Get188()
		{
			return Cache[188] ?? Decode(188, 2882, 11);
		}

		public static string Get189()
		{
			return Cache[189] ?? Decode(189, 2893, 7);
		}

		public static string Get190()
		{
			return Cache[190] ?? Decode(190, 2900, 15);
		}

		public static string Get191()
		{
			return Cache[191] ?? Decode(191, 2915, 16);
		}

		public static string Get192()
		{
			return Cache[192] ?? Decode(192, 2931, 6);
		}

		public static string Get193()
		{
			return Cache[193] ?? Decode(193, 2937, 5);
		}

		public static string Get194()
		{
			return Cache[194] ?? Decode(194, 2942, 24);
		}

		public static string Get195()
		{
			return Cache[195] ?? Decode(195, 2966, 18);
		}

		public static string Get196()
		{
			return Cache[196] ?? Decode(196, 2984, 33);
		}

		/// <summary>
		/// One byte at 3017, between Get196's 33 bytes and Get198's 10.
		/// </summary>
		public static string Get197()
		{
			return Cache[197] ?? Decode(197, 3017, 1);
		}

		public static string Get198()
		{
			return Cache[198] ?? Decode(198, 3018, 10);
		}

		public static string Get199()
		{
			return Cache[199] ?? Decode(199, 3028, 37);
		}

		/// <summary>
		/// Runs from 3065 to 3077, crossing 3072 = 12 × 256. Offset 3065 is 0xBF9, so the first
		/// byte's mask was 0xF9 ^ 0xAA = 0x53.
		/// </summary>
		public static string Get200()
		{
			return Cache[200] ?? Decode(200, 3065, 13);
		}

		public static string Get201()
		{
			return Cache[201] ?? Decode(201, 3078, 1);
		}

		public static string Get202()
		{
			return Cache[202] ?? Decode(202, 3079, 4);
		}

		public static string Get203()
		{
			return Cache[203] ?? Decode(203, 3083, 9);
		}

		public static string Get204()
		{
			return Cache[204] ?? Decode(204, 3092, 32);
		}

		public static string Get205()
		{
			return Cache[205] ?? Decode(205, 3124, 8);
		}

		public static string Get206()
		{
			return Cache[206] ?? Decode(206, 3132, 6);
		}

		public static string Get207()
		{
			return Cache[207] ?? Decode(207, 3138, 4);
		}

		public static string Get208()
		{
			return Cache[208] ?? Decode(208, 3142, 9);
		}

		public static string Get209()
		{
			return Cache[209] ?? Decode(209, 3151, 38);
		}

		public static string Get210()
		{
			return Cache[210] ?? Decode(210, 3189, 13);
		}

		public static string Get211()
		{
			return Cache[211] ?? Decode(211, 3202, 15);
		}

		public static string Get212()
		{
			return Cache[212] ?? Decode(212, 3217, 12);
		}

		public static string Get213()
		{
			return Cache[213] ?? Decode(213, 3229, 16);
		}

		public static string Get214()
		{
			return Cache[214] ?? Decode(214, 3245, 23);
		}

		public static string Get215()
		{
			return Cache[215] ?? Decode(215, 3268, 12);
		}

		public static string Get216()
		{
			return Cache[216] ?? Decode(216, 3280, 24);
		}

		public static string Get217()
		{
			return Cache[217] ?? Decode(217, 3304, 13);
		}

		/// <summary>
		/// Runs from 3317 to 3335, crossing 3328 = 13 × 256.
		/// </summary>
		public static string Get218()
		{
			return Cache[218] ?? Decode(218, 3317, 19);
		}

		public static string Get219()
		{
			return Cache[219] ?? Decode(219, 3336, 8);
		}

		public static string Get220()
		{
			return Cache[220] ?? Decode(220, 3344, 9);
		}

		public static string Get221()
		{
			return Cache[221] ?? Decode(221, 3353, 4);
		}

		public static string Get222()
		{
			return Cache[222] ?? Decode(222, 3357, 10);
		}

		public static string Get223()
		{
			return Cache[223] ?? Decode(223, 3367, 9);
		}

		public static string Get224()
		{
			return Cache[224] ?? Decode(224, 3376, 36);
		}

		public static string Get225()
		{
			return Cache[225] ?? Decode(225, 3412, 11);
		}

		public static string Get226()
		{
			return Cache[226] ?? Decode(226, 3423, 14);
		}

		public static string Get227()
		{
			return Cache[227] ?? Decode(227, 3437, 12);
		}

		public static string Get228()
		{
			return Cache[228] ?? Decode(228, 3449, 16);
		}

		public static string Get229()
		{
			return Cache[229] ?? Decode(229, 3465, 11);
		}

		public static string Get230()
		{
			return Cache[230] ?? Decode(230, 3476, 9);
		}

		public static string Get231()
		{
			return Cache[231] ?? Decode(231, 3485, 13);
		}

		public static string Get232()
		{
			return Cache[232] ?? Decode(232, 3498, 14);
		}

		public static string Get233()
		{
			return Cache[233] ?? Decode(233, 3512, 8);
		}

		public static string Get234()
		{
			return Cache[234] ?? Decode(234, 3520, 12);
		}

		public static string Get235()
		{
			return Cache[235] ?? Decode(235, 3532, 20);
		}

		public static string Get236()
		{
			return Cache[236] ?? Decode(236, 3552, 8);
		}

		public static string Get237()
		{
			return Cache[237] ?? Decode(237, 3560, 8);
		}

		public static string Get238()
		{
			return Cache[238] ?? Decode(238, 3568, 6);
		}

		public static string Get239()
		{
			return Cache[239] ?? Decode(239, 3574, 10);
		}

		/// <summary>
		/// Offset 3584 is 14 × 256, so its first byte had the same 0xAA mask as byte 0.
		/// </summary>
		public static string Get240()
		{
			return Cache[240] ?? Decode(240, 3584, 5);
		}

		public static string Get241()
		{
			return Cache[241] ?? Decode(241, 3589, 8);
		}

		public static string Get242()
		{
			return Cache[242] ?? Decode(242, 3597, 15);
		}

		public static string Get243()
		{
			return Cache[243] ?? Decode(243, 3612, 13);
		}

		public static string Get244()
		{
			return Cache[244] ?? Decode(244, 3625, 14);
		}

		public static string Get245()
		{
			return Cache[245] ?? Decode(245, 3639, 12);
		}

		public static string Get246()
		{
			return Cache[246] ?? Decode(246, 3651, 14);
		}

		public static string Get247()
		{
			return Cache[247] ?? Decode(247, 3665, 11);
		}

		public static string Get248()
		{
			return Cache[248] ?? Decode(248, 3676, 8);
		}

		public static string Get249()
		{
			return Cache[249] ?? Decode(249, 3684, 15);
		}

		public static string Get250()
		{
			return Cache[250] ?? Decode(250, 3699, 10);
		}

		public static string Get251()
		{
			return Cache[251] ?? Decode(251, 3709, 25);
		}

		public static string Get252()
		{
			return Cache[252] ?? Decode(252, 3734, 25);
		}

		public static string Get253()
		{
			return Cache[253] ?? Decode(253, 3759, 9);
		}

		public static string Get254()
		{
			return Cache[254] ?? Decode(254, 3768, 15);
		}

		public static string Get255()
		{
			return Cache[255] ?? Decode(255, 3783, 15);
		}

		/// <summary>
		/// Offset 3798 is 0xED6, so the mask at its start was 0xD6 ^ 0xAA = 0x7C.
		/// </summary>
		public static string Get256()
		{
			return Cache[256] ?? Decode(256, 3798, 16);
		}

		public static string Get257()
		{
			return Cache[257] ?? Decode(257, 3814, 10);
		}

		public static string Get258()
		{
			return Cache[258] ?? Decode(258, 3824, 8);
		}

		public static string Get259()
		{
			return Cache[259] ?? Decode(259, 3832, 4);
		}

		public static string Get260()
		{
			return Cache[260] ?? Decode(260, 3836, 4);
		}

		/// <summary>
		/// Offset 3840 is 15 × 256. It is the last entry that starts on a 256 boundary; the others
		/// are Get0, Get93 and Get240.
		/// </summary>
		public static string Get261()
		{
			return Cache[261] ?? Decode(261, 3840, 14);
		}

		public static string Get262()
		{
			return Cache[262] ?? Decode(262, 3854, 14);
		}

		public static string Get263()
		{
			return Cache[263] ?? Decode(263, 3868, 6);
		}

		public static string Get264()
		{
			return Cache[264] ?? Decode(264, 3874, 7);
		}

		public static string Get265()
		{
			return Cache[265] ?? Decode(265, 3881, 5);
		}

		public static string Get266()
		{
			return Cache[266] ?? Decode(266, 3886, 15);
		}

		public static string Get267()
		{
			return Cache[267] ?? Decode(267, 3901, 16);
		}

		public static string Get268()
		{
			return Cache[268] ?? Decode(268, 3917, 14);
		}

		public static string Get269()
		{
			return Cache[269] ?? Decode(269, 3931, 17);
		}

		public static string Get270()
		{
			return Cache[270] ?? Decode(270, 3948, 17);
		}

		public static string Get271()
		{
			return Cache[271] ?? Decode(271, 3965, 13);
		}

		/// <summary>
		/// The last accessor and the highest cache index, 272, which is why Cache is sized 273. Its
		/// range, 3978 to 3987, ends the table at 3988 bytes.
		/// </summary>
		public static string Get272()
		{
			return Cache[272] ?? Decode(272, 3978, 10);
		}

		/// <summary>
		/// Runs once, before the first access to any member of the class, so every accessor and
		/// Decode see Cache already allocated and Data already unmasked.
		/// </summary>
		static EncryptedStrings()
		{
			// One slot for each accessor from Get0 to Get272. An accessor with a higher number
			// would need this size raised, or its Cache lookup would throw
			// IndexOutOfRangeException.
			Cache = new string[273];
			// These bytes are stored masked: stored byte i is the plain byte XOR (i ^ 0xAA), cut
			// to 8 bits. Replacing or inserting an entry means masking its new bytes by their
			// absolute positions, and re-masking every later byte whose position changes.
			Data = new byte[]
			{
				209, 208, 136, 192, 202, 143, 145, 141, 217, 147,
				221, 141, 134, 194, 210, 192, 212, 207, 152, 132,
				158, 196, 141, 192, 158, 147, 196, 222, 198, 222,
				215, 149, 183, 171, 243, 187, 243, 175, 241, 240,
				213, 204, 207, 161, 222, 201, 225, 241, 237, 244,
				234, 242, 190, 234, 242, 252, 228, 242, 249, 253,
				247, 245, 248, 240, 169, 209, 180, 174, 135, 155,
				128, 140, 128, 206, 178, 148, 136, 137, 129, 151,
				166, 153, 141, 144, 146, 155, 143, 161, 192, 144,
				168, 196, 180, 185, 184, 165, 150, 251, 148, 170,
				162, 166, 169, 163, 182, 159, 180, 164, 180, 170,
				173, 171, 187, 183, 132, 189, 187, 169, 185, 177,
				189, 163, 189, 180, 184, 163, 136, 145, 75, 95,
				73, 101, 79, 86, 73, 95, 126, 116, 79, 78,
				126, 113, 65, 75, 94, 84, 74, 101, 105, 80,
				83, 101, 100, 86, 94, 85, 89, 69, 26, 86,
				121, 72, 103, 103, 96, 106, 111, 121, 107, 108,
				110, 70, 116, 104, 113, 117, 91, 107, 104, 117,
				119, 124, 125, 105, 123, 124, 126, 88, 114, 86,
				100, 101, 6, 2, 11, 8, 26, 6, 3, 3,
				66, 42, 36, 65, 15, 20, 68, 0, 23, 11,
				12, 0, 63, 15, 21, 54, 23, 10, 49, 1,
				31, 60, 17, 12, 106, 34, 59, 105, 43, 34,
				60, 57, 59, 16, 37, 34, 52, 34, 48, 14,
				63, 34, 11, 60, 61, 45, 57, 41, 114, 58,
				52, 113, 63, 36, 116, 48, 199, 219, 220, 208,
				239, 203, 200, 196, 214, 202, 207, 207, 199, 203,
				244, 196, 200, 218, 213, 220, 202, 218, 206, 206,
				245, 193, 223, 196, 198, 231, 218, 217, 170, 233,
				233, 250, 231, 252, 172, 253, 240, 234, 227, 228,
				166, 243, 253, 245, 255, 203, 246, 245, 190, 239,
				249, 239, 241, 246, 254, 229, 182, 241, 251, 231,
				135, 158, 132, 136, 160, 142, 129, 136, 163, 175,
				172, 168, 168, 168, 170, 160, 165, 171, 185, 186,
				181, 190, 187, 184, 167, 157, 131, 132, 134, 135,
				155, 135, 190, 174, 172, 233, 189, 182, 161, 175,
				173, 175, 224, 181, 191, 183, 161, 229, 247, 251,
				141, 183, 173, 170, 172, 173, 189, 161, 164, 180,
				178, 247, 164, 176, 88, 66, 71, 77, 14, 2,
				12, 120, 76, 80, 85, 81, 86, 72, 86, 81,
				95, 95, 24, 74, 87, 91, 89, 29, 31, 19,
				101, 95, 69, 66, 68, 69, 101, 121, 124, 108,
				106, 47, 120, 100, 100, 35, 45, 33, 83, 105,
				119, 112, 106, 107, 119, 107, 106, 122, 120, 61,
				125, 97, 116, 116, 100, 55, 103, 97, 11, 31,
				29, 26, 78, 66, 76, 33, 11, 14, 9, 21,
				43, 6, 22, 14, 31, 15, 45, 23, 13, 10,
				12, 13, 29, 1, 4, 20, 18, 87, 27, 7,
				46, 46, 58, 105, 58, 54, 60, 40, 98, 110,
				96, 18, 50, 40, 52, 9, 51, 54, 49, 45,
				10, 45, 114, 46, 38, 60, 32, 2, 34, 56,
				36, 19, 154, 211, 250, 204, 216, 202, 222, 222,
				199, 141, 128, 244, 200, 212, 209, 213, 202, 212,
				202, 205, 219, 219, 156, 206, 219, 215, 213, 145,
				155, 151, 195, 198, 249, 177, 167, 166, 249, 252,
				255, 163, 245, 236, 239, 249, 168, 238, 235, 170,
				237, 232, 183, 234, 234, 237, 249, 252, 255, 188,
				231, 226, 229, 173, 187, 186, 157, 152, 155, 199,
				153, 128, 131, 149, 204, 138, 143, 206, 144, 213,
				203, 146, 137, 212, 136, 139, 151, 137, 157, 137,
				151, 220, 131, 133, 132, 146, 149, 152, 229, 163,
				188, 189, 190, 188, 246, 226, 237, 162, 176, 168,
				232, 176, 171, 170, 162, 245, 177, 182, 182, 171,
				168, 173, 161, 233, 255, 254, 183, 167, 189, 248,
				90, 94, 74, 7, 89, 64, 67, 3, 77, 81,
				71, 1, 114, 85, 93, 97, 95, 72, 91, 75,
				87, 79, 72, 84, 93, 93, 67, 125, 95, 68,
				64, 21, 75, 103, 100, 102, 121, 47, 120, 127,
				99, 103, 105, 111, 97, 54, 65, 125, 121, 115,
				121, 119, 121, 122, 72, 116, 113, 120, 68, 120,
				123, 114, 52, 99, 25, 75, 55, 11, 7, 11,
				13, 30, 9, 44, 14, 53, 15, 10, 1, 23,
				50, 26, 22, 29, 18, 26, 14, 62, 19, 29,
				87, 5, 86, 24, 4, 16, 36, 107, 63, 44,
				44, 60, 35, 46, 41, 38, 52, 97, 110, 19,
				45, 40, 63, 123, 55, 44, 42, 118, 124, 112,
				114, 116, 119, 113, 63, 36, 116, 54, 198, 196,
				219, 204, 202, 136, 140, 217, 202, 209, 207, 214,
				134, 234, 193, 214, 201, 218, 223, 220, 236, 218,
				223, 216, 219, 197, 213, 213, 253, 194, 247, 218,
				227, 229, 178, 169, 169, 168, 172, 228, 241, 163,
				239, 241, 227, 233, 225, 225, 255, 237, 253, 247,
				234, 239, 245, 243, 245, 227, 255, 255, 241, 227,
				241, 230, 158, 152, 157, 139, 157, 140, 158, 132,
				128, 134, 149, 143, 149, 146, 134, 150, 153, 137,
				145, 155, 155, 141, 153, 140, 135, 150, 131, 133,
				151, 130, 128, 157, 163, 175, 188, 166, 190, 166,
				175, 185, 177, 167, 161, 181, 167, 165, 165, 169,
				187, 181, 187, 188, 170, 173, 189, 185, 183, 177,
				178, 190, 185, 165, 176, 176, 88, 73, 71, 70,
				69, 90, 92, 73, 67, 87, 69, 68, 94, 66,
				71, 80, 78, 82, 87, 87, 76, 90, 76, 82,
				64, 71, 68, 88, 85, 92, 81, 71, 103, 106,
				122, 98, 126, 125, 101, 110, 103, 108, 112, 100,
				104, 110, 106, 113, 127, 105, 125, 106, 106, 111,
				115, 110, 123, 103, 121, 126, 120, 126, 122, 115,
				5, 14, 27, 29, 8, 26, 2, 9, 11, 13,
				7, 19, 7, 19, 1, 21, 21, 8, 17, 13,
				23, 16, 18, 28, 30, 20, 31, 20, 14, 18,
				23, 0, 62, 34, 39, 39, 60, 42, 60, 34,
				48, 55, 54, 115, 19, 41, 55, 48, 42, 43,
				55, 43, 42, 58, 56, 125, 48, 50, 60, 48,
				56, 52, 49, 117, 201, 202, 196, 202, 219, 195,
				205, 217, 205, 209, 128, 140, 134, 138, 246, 192,
				222, 206, 219, 220, 147, 240, 210, 209, 203, 225,
				213, 213, 195, 212, 209, 149, 197, 229, 228, 240,
				205, 181, 208, 202, 235, 247, 236, 224, 228, 170,
				214, 240, 244, 245, 253, 235, 194, 253, 233, 244,
				254, 247, 227, 205, 164, 244, 204, 160, 168, 165,
				164, 185, 178, 223, 176, 142, 142, 138, 133, 143,
				146, 187, 144, 128, 136, 150, 145, 151, 159, 147,
				160, 153, 151, 133, 149, 157, 153, 135, 153, 144,
				164, 191, 148, 141, 175, 187, 173, 129, 163, 186,
				165, 179, 154, 144, 171, 170, 130, 141, 189, 183,
				186, 176, 174, 129, 147, 131, 153, 141, 153, 165,
				176, 176, 88, 127, 81, 89, 75, 92, 112, 122,
				77, 76, 120, 110, 84, 67, 65, 87, 110, 66,
				72, 92, 118, 90, 80, 77, 87, 65, 30, 82,
				69, 100, 81, 65, 42, 127, 122, 96, 105, 104,
				105, 127, 34, 115, 114, 104, 101, 98, 80, 119,
				115, 124, 127, 124, 108, 79, 110, 116, 113, 118,
				68, 99, 127, 112, 115, 112, 24, 75, 24, 27,
				7, 12, 9, 61, 13, 16, 20, 76, 41, 9,
				8, 28, 42, 20, 11, 13, 94, 48, 18, 17,
				11, 59, 25, 21, 18, 18, 26, 35, 35, 56,
				33, 43, 34, 42, 108, 60, 54, 58, 3, 46,
				43, 42, 33, 43, 46, 4, 52, 54, 48, 56,
				3, 46, 58, 60, 34, 37, 5, 7, 27, 1,
				250, 238, 250, 249, 129, 143, 252, 200, 208, 211,
				197, 213, 211, 198, 200, 210, 213, 212, 231, 193,
				144, 204, 202, 218, 224, 214, 215, 216, 197, 195,
				209, 199, 170, 234, 235, 234, 225, 250, 226, 249,
				234, 247, 244, 241, 245, 189, 171, 170, 232, 254,
				254, 252, 236, 237, 253, 241, 188, 228, 255, 254,
				184, 248, 230, 242, 197, 174, 129, 188, 166, 159,
				187, 155, 160, 187, 134, 130, 135, 169, 213, 144,
				151, 205, 185, 137, 142, 147, 149, 158, 147, 135,
				153, 158, 152, 215, 189, 177, 139, 155, 129, 233,
				165, 170, 181, 158, 167, 160, 178, 164, 178, 231,
				175, 160, 163, 139, 182, 181, 254, 175, 174, 180,
				177, 182, 240, 179, 183, 164, 189, 166, 107, 71,
				68, 70, 89, 15, 127, 97, 99, 79, 76, 78,
				81, 7, 112, 117, 123, 87, 84, 86, 73, 31,
				111, 113, 18, 103, 66, 80, 95, 91, 93, 91,
				109, 74, 100, 101, 97, 120, 44, 127, 103, 103,
				117, 98, 99, 42, 107, 107, 118, 98, 89, 117,
				114, 112, 107, 61, 98, 114, 98, 101, 127, 118,
				120, 53, 9, 7, 7, 26, 11, 79, 28, 2,
				17, 10, 20, 8, 9, 9, 52, 41, 59, 56,
				61, 38, 49, 45, 56, 56, 32, 44, 36, 35,
				55, 51, 61, 59, 13, 20, 7, 25, 11, 29,
				13, 25, 11, 12, 14, 30, 14, 6, 23, 26,
				21, 9, 28, 28, 12, 0, 21, 25, 19, 63,
				60, 62, 33, 119, 57, 58, 206, 194, 206, 208,
				142, 192, 222, 201, 199, 209, 225, 205, 202, 200,
				211, 133, 215, 212, 220, 208, 216, 198, 156, 201,
				219, 213, 241, 221, 218, 216, 195, 149, 231, 228,
				236, 224, 232, 246, 172, 226, 240, 231, 229, 243,
				166, 243, 253, 245, 255, 218, 244, 245, 241, 232,
				188, 222, 243, 253, 243, 244, 250, 214, 248, 249,
				165, 155, 141, 135, 161, 157, 136, 136, 144, 144,
				175, 143, 181, 158, 137, 135, 149, 151, 185, 149,
				146, 144, 139, 221, 177, 146, 158, 146, 147, 155,
				181, 153, 166, 132, 184, 172, 160, 128, 190, 169,
				167, 177, 179, 142, 168, 148, 189, 168, 184, 180,
				180, 152, 176, 187, 157, 190, 177, 188, 165, 191,
				162, 150, 184, 185, 69, 92, 8, 69, 71, 94,
				89, 68, 70, 66, 84, 72, 73, 73, 4, 85,
				72, 82, 91, 92, 125, 94, 82, 26, 70, 19,
				86, 88, 88, 83, 20, 70, 115, 102, 106, 102,
				98, 47, 110, 116, 34, 112, 121, 108, 100, 104,
				104, 76, 126, 59, 53, 57, 76, 112, 115, 105,
				93, 97, 116, 116, 100, 94, 112, 86, 11, 5,
				79, 29, 78, 8, 9, 25, 66, 15, 1, 18,
				18, 71, 21, 16, 21, 15, 29, 89, 10, 16,
				92, 30, 29, 29, 6, 20, 4, 3, 84, 4,
				62, 50, 104, 61, 33, 111, 45, 32, 45, 54,
				46, 53, 19, 41, 55, 48, 42, 43, 55, 43,
				42, 58, 56, 125, 61, 33, 52, 52, 36, 119,
				32, 44, 218, 206, 136, 132, 142, 212, 156, 208,
				225, 153, 252, 230, 207, 211, 200, 196, 216, 150,
				234, 204, 208, 209, 217, 207, 238, 209, 197, 216,
				218, 211, 199, 233, 184, 232, 208, 188, 204, 193,
				192, 221, 222, 179, 220, 226, 234, 238, 225, 235,
				238, 199, 236, 252, 236, 242, 245, 243, 243, 255,
				204, 245, 243, 225, 241, 249, 133, 155, 133, 140,
				128, 155, 176, 169, 131, 151, 129, 173, 135, 158,
				129, 151, 166, 172, 151, 150, 166, 169, 153, 147,
				150, 156, 130, 173, 162, 133, 149, 145, 163, 165,
				175, 149, 153, 160, 163, 149, 150, 177, 161, 165,
				175, 169, 163, 147, 191, 181, 188, 182, 172, 241,
				191, 174, 134, 161, 177, 191, 165, 177, 177, 167,
				10, 67, 65, 90, 90, 64, 94, 84, 100, 81,
				79, 76, 114, 72, 101, 86, 73, 94, 76, 25,
				86, 86, 79, 73, 93, 65, 73, 115, 87, 91,
				85, 91, 105, 110, 92, 102, 101, 106, 98, 79,
				99, 111, 97, 111, 101, 98, 36, 113, 117, 112,
				125, 119, 74, 102, 108, 120, 70, 124, 123, 116,
				120, 68, 125, 113, 15, 63, 7, 2, 11, 1,
				76, 30, 11, 7, 5, 50, 18, 6, 16, 16,
				9, 50, 28, 60, 6, 11, 25, 15, 28, 18,
				28, 81, 31, 19, 53, 5, 58, 39, 33, 42,
				47, 59, 37, 34, 44, 99, 41, 37, 18, 63,
				100, 44, 62, 15, 55, 50, 59, 49, 8, 60,
				32, 52, 53, 37, 5, 56, 33, 39, 201, 206,
				233, 196, 193, 218, 194, 217, 228, 198, 197, 129,
				210, 200, 207, 192, 212, 253, 221, 220, 158, 222,
				209, 210, 199, 221, 196, 242, 196, 210, 213, 193,
				239, 239, 168, 253, 231, 226, 233, 216, 242, 231,
				225, 245, 227, 227, 164, 241, 243, 246, 253, 222,
				251, 235, 188, 252, 225, 224, 245, 229, 182, 255,
				253, 230, 158, 132, 154, 144, 168, 157, 131, 128,
				194, 130, 144, 145, 198, 142, 128, 177, 149, 219,
				153, 137, 142, 223, 149, 153, 180, 129, 159, 156,
				214, 130, 135, 144, 184, 159, 167, 233, 187, 188,
				169, 191, 133, 166, 180, 225, 178, 181, 165, 171,
				169, 189, 189, 171, 254, 183, 181, 174, 166, 188,
				162, 168, 131, 185, 167, 160, 90, 91, 71, 91,
				90, 74, 72, 13, 77, 81, 68, 68, 84, 7,
				80, 92, 74, 94, 24, 17, 113, 81, 115, 79,
				86, 86, 66, 99, 83, 84, 81, 92, 124, 110,
				108, 32, 46, 34, 44, 89, 112, 98, 100, 104,
				104, 96, 36, 72, 117, 127, 125, 77, 108, 126,
				120, 116, 124, 116, 48, 124, 121, 115, 113, 53,
				2, 10, 27, 73, 12, 10, 9, 3, 66, 0,
				8, 0, 8, 0, 1, 1, 90, 15, 23, 89,
				83, 95, 91, 45, 29, 0, 25, 5, 31, 24,
				26, 85, 7, 36, 44, 44, 30, 32, 63, 36,
				54, 42, 47, 47, 102, 42, 43, 33, 63, 123,
				48, 56, 45, 127, 62, 56, 55, 61, 112, 50,
				62, 54, 58, 50, 207, 207, 136, 221, 193, 143,
				129, 141, 133, 229, 213, 213, 211, 213, 193, 214,
				154, 215, 221, 207, 219, 205, 221, 218, 215, 245,
				197, 197, 195, 197, 209, 198, 170, 231, 237, 255,
				235, 253, 237, 234, 231, 163, 232, 224, 245, 167,
				230, 224, 255, 245, 184, 250, 246, 254, 242, 250,
				247, 247, 176, 229, 249, 183, 185, 181, 205, 184,
				152, 134, 154, 207, 128, 136, 148, 134, 146, 128,
				129, 130, 183, 149, 149, 143, 216, 149, 155, 137,
				153, 143, 147, 148, 149, 209, 158, 150, 135, 213,
				168, 174, 173, 167, 238, 172, 164, 172, 172, 164,
				165, 165, 230, 179, 171, 229, 247, 251, 255, 138,
				174, 176, 168, 253, 180, 182, 181, 241, 164, 182,
				160, 176, 103, 74, 90, 66, 75, 93, 12, 75,
				71, 70, 0, 83, 71, 83, 65, 5, 82, 90,
				75, 25, 92, 90, 89, 83, 18, 80, 88, 80,
				88, 80, 81, 81, 42, 127, 103, 41, 35, 47,
				43, 89, 99, 104, 101, 115, 38, 97, 97, 96,
				58, 105, 121, 109, 123, 63, 116, 124, 97, 51,
				114, 116, 115, 121, 52, 118, 2, 10, 6, 14,
				11, 11, 76, 25, 13, 67, 77, 65, 65, 33,
				17, 17, 15, 9, 29, 10, 94, 25, 25, 24,
				82, 1, 17, 5, 19, 34, 4, 17, 43, 63,
				45, 10, 60, 32, 63, 62, 16, 34, 52, 36,
				14, 38, 42, 33, 54, 62, 42, 121, 11, 12,
				24, 9, 51, 48, 51, 62, 35, 57, 32, 24,
				197, 207, 205, 138, 150, 159, 130, 228, 204, 197,
				207, 224, 197, 196, 203, 208, 212, 207, 152, 212,
				209, 219, 217, 252, 209, 208, 223, 196, 216, 195,
				249, 218, 238, 238, 233, 234, 237, 223, 227, 254,
				235, 247, 233, 238, 232, 202, 235, 225, 255, 203,
				247, 234, 247, 235, 245, 242, 252, 179, 253, 254,
				242, 242, 196, 250, 153, 130, 156, 128, 129, 129,
				161, 130, 134, 134, 147, 145, 137, 147, 168, 128,
				140, 158, 138, 152, 153, 154, 223, 196, 194, 221,
				163, 129, 153, 131, 212, 129, 184, 170, 172, 160,
				160, 168, 236, 164, 172, 165, 175, 141, 163, 177,
				161, 183, 187, 188, 189, 138, 174, 176, 168, 145,
				183, 165, 181, 163, 183, 176, 177, 166, 90, 68,
				92, 100, 79, 68, 73, 95, 100, 70, 69, 115,
				71, 83, 65, 104, 91, 80, 93, 75, 30, 89,
				89, 88, 18, 65, 81, 69, 83, 27, 20, 16,
				121, 123, 103, 125, 90, 110, 103, 104, 112, 69,
				101, 100, 84, 102, 112, 96, 78, 122, 115, 124,
				108, 63, 122, 120, 119, 51, 98, 112, 98, 114,
				56, 53, 79, 13, 29, 29, 27, 29, 9, 30,
				46, 6, 22, 4, 20, 6, 3, 0, 89, 66,
				77, 87, 56, 10, 8, 8, 0, 22, 3, 81,
				2, 5, 21, 17, 35, 37, 47, 105, 39, 33,
				42, 34, 4, 54, 52, 52, 52, 34, 55, 9,
				63, 45, 61, 43, 63, 56, 57, 59, 39, 39,
				37, 35, 51, 36, 25, 52, 193, 206, 218, 239,
				203, 202, 254, 204, 214, 198, 198, 212, 210, 210,
				214, 192, 201, 239, 217, 210, 219, 205, 250, 216,
				215, 225, 209, 197, 211, 228, 192, 212, 254, 238,
				198, 230, 250, 175, 237, 238, 246, 234, 246, 224,
				242, 226, 224, 196, 249, 239, 241, 239, 255, 235,
				249, 249, 246, 246, 246, 240, 227, 251, 224, 215,
				190, 168, 169, 156, 154, 128, 193, 174, 131, 141,
				131, 132, 138, 184, 137, 132, 136, 144, 157, 141,
				209, 137, 205, 210, 130, 134, 146, 157, 159, 148,
				219, 156, 164, 173, 167, 230, 184, 254, 227, 189,
				183, 161, 172, 168, 165, 232, 176, 170, 177, 190,
				182, 170, 167, 178, 190, 178, 190, 191, 185, 188,
				191, 163, 251, 163, 27, 4, 88, 92, 76, 67,
				69, 78, 13, 78, 65, 83, 77, 66, 80, 122,
				78, 73, 89, 93, 91, 76, 19, 75, 3, 28,
				64, 68, 84, 91, 93, 86, 37, 109, 125, 125,
				123, 125, 105, 126, 87, 109, 107, 111, 105, 112,
				106, 37, 105, 111, 106, 124, 127, 114, 60, 126,
				125, 125, 126, 116, 117, 99, 125, 122, 4, 75,
				13, 27, 28, 0, 30, 77, 74, 74, 59, 34,
				20, 14, 16, 12, 25, 26, 20, 36, 41, 26,
				30, 46, 29, 16, 27, 20, 2, 87, 23, 25,
				37, 56, 45, 45, 110, 56, 37, 57, 42, 99,
				53, 47, 45, 41, 43, 50, 52, 123, 61, 43,
				44, 48, 46, 125, 122, 122, 126, 113, 18, 62,
				39, 54, 197, 197, 198, 204, 205, 219, 236, 217,
				219, 211, 197, 206, 212, 195, 193, 215, 216, 212,
				215, 210, 253, 222, 210, 154, 198, 147, 215, 212,
				194, 151, 219, 199, 238, 238, 250, 169, 236, 224,
				227, 230, 162, 240, 238, 224, 246, 244, 236, 234,
				238, 187, 181, 185, 193, 235, 238, 252, 246, 250,
				254, 246, 247, 231, 253, 254, 143, 146, 155, 128,
				137, 129, 152, 132, 143, 134, 147, 149, 135, 138,
				148, 160, 136, 137, 151, 139, 222, 136, 148, 148,
				158, 150, 208, 134, 147, 149, 135, 154, 169, 160,
				173, 189, 238, 174, 185, 185, 170, 166, 174, 181,
				175, 161, 173, 166, 187, 175, 177, 182, 176, 240,
				170, 238, 253, 163, 191, 162, 191, 163, 189, 186,
				68, 88, 7, 95, 29, 0, 77, 78, 65, 76,
				85, 79, 82, 78, 74, 67, 85, 20, 78, 10,
				17, 93, 93, 81, 83, 93, 83, 84, 69, 24,
				66, 4, 37, 104, 100, 96, 107, 97, 120, 34,
				118, 108, 107, 100, 104, 40, 114, 52, 53, 120,
				116, 112, 123, 113, 104, 50, 115, 112, 115, 126,
				99, 121, 96, 74, 7, 4, 12, 12, 15, 12,
				15, 2, 23, 13, 20, 62, 11, 8, 0, 0,
				85, 13, 73, 86, 29, 19, 21, 24, 28, 7,
				95, 1, 25, 4, 29, 1, 35, 36, 38, 22,
				35, 32, 40, 40, 50, 44, 51, 40, 50, 46,
				43, 43, 5, 54, 55, 61, 59, 112, 42, 108,
				125, 48, 60, 56, 51, 57, 32, 122, 198, 206,
				222, 204, 220, 206, 203, 200, 206, 198, 214, 196,
				212, 198, 195, 192, 149, 205, 137, 150, 209, 205,
				216, 216, 192, 192, 217, 213, 211, 216, 198, 209,
				239, 249, 215, 253, 247, 255, 233, 239, 240, 236,
				235, 228, 244, 216, 237, 225, 162, 249, 160, 251,
				172, 168, 253, 248, 191, 245, 242, 244, 164, 186,
				160, 243, 136, 219, 197, 136, 141, 138, 222, 192,
				134, 211, 211, 128, 133, 212, 129, 213, 202, 203,
				202, 192, 145, 141, 152, 152, 128, 172, 128, 131,
				159, 148, 145, 154, 184, 175, 173, 187, 145, 190,
				185, 172, 172, 183, 169, 181, 191, 168, 182, 161,
				191, 169, 135, 184, 179, 176, 169, 179, 166, 165,
				185, 162, 191, 181, 184, 176, 117, 90, 93, 72,
				64, 91, 69, 89, 91, 81, 69, 69, 83, 68,
				65, 122, 85, 85, 84, 64, 81, 77, 88, 88,
				64, 108, 68, 80, 81, 71, 91, 70, 99, 127,
				97, 102, 96, 80, 127, 100, 102, 102, 47, 119,
				53, 40, 101, 105, 125, 116, 55, 118, 108, 123,
				121, 111, 112, 97, 127, 122, 115, 101, 93, 113,
				30, 25, 1, 14, 9, 10, 30, 61, 16, 10,
				3, 4, 9, 21, 0, 0, 8, 56, 23, 20,
				28, 22, 18, 28, 6, 26, 31, 31, 34, 14,
				4, 16, 43, 39, 47, 38, 26, 54, 60, 40,
				51, 54, 33, 47, 50, 46, 48, 60, 59, 54,
				55, 44, 48, 43, 46, 56, 54, 38, 51, 52,
				25, 57, 56, 44, 218, 217, 193, 202, 203, 192,
				222, 201, 199, 209, 244, 192, 193, 209, 205, 214,
				211, 217, 212, 220, 239, 202, 221, 211, 198, 218,
				196, 200, 213, 214, 216, 217, 232, 234, 235, 226,
				216, 238, 224, 248, 231, 226, 227, 245, 239, 241,
				229, 241, 255, 255, 200, 235, 247, 252, 249, 237,
				253, 224, 249, 229, 255, 248, 250, 198, 131, 143,
				141, 170, 162, 160, 191, 168, 189, 179, 175, 178,
				175, 179, 173, 170, 180, 152, 144, 144, 146, 155,
				179, 143, 150, 150, 130, 130, 153, 133, 144, 144,
				184, 148, 161, 173, 225, 185, 255, 226, 163, 175,
				167, 174, 233, 168, 182, 161, 191, 169, 247, 246,
				168, 238, 243, 178, 160, 183, 181, 163, 165, 248,
				162, 230, 5, 70, 77, 91, 73, 74, 3, 66,
				80, 71, 69, 83, 85, 8, 84, 64, 84, 95,
				81, 87, 89, 16, 104, 79, 83, 87, 89, 95,
				81, 116, 91, 91, 100, 110, 107, 125, 97, 125,
				83, 64, 103, 112, 115, 96, 97, 98, 42, 125,
				55, 122, 104, 112, 51, 116, 121, 100, 106, 62,
				113, 97, 127, 58, 103, 124, 13, 5, 9, 29,
				27, 29, 9, 21, 79, 2, 16, 8, 75, 19,
				13, 8, 31, 8, 12, 24, 19, 15, 29, 13,
				2, 31, 25, 18, 23, 3, 29, 26, 36, 100,
				34, 58, 33, 33, 63, 57, 35, 49, 52, 30,
				50, 46, 41, 32, 63, 53, 60, 6, 42, 54,
				49, 56, 34, 50, 55, 52, 37, 62, 46, 48,
				133, 221, 153, 134, 198, 198, 223, 217, 141, 200,
				204, 200, 200, 194, 139, 211, 139, 148, 208, 208,
				205, 203, 147, 201, 192, 210, 212, 212, 197, 195,
				213, 193, 255, 248, 251, 253, 239, 253, 248, 210,
				246, 230, 238, 229, 217, 243, 171, 243, 169, 180,
				249, 245, 249, 240, 179, 242, 224, 247, 245, 227,
				229, 244, 230, 240, 139, 159, 141, 141, 186, 134,
				129, 136, 177, 151, 129, 147, 146, 132, 150, 128,
				155, 143, 157, 157, 170, 150, 145, 152, 183, 157,
				148, 222, 128, 198, 219, 150, 166, 162, 173, 167,
				186, 224, 184, 191, 163, 167, 165, 178, 233, 177,
				245, 234, 187, 168, 171, 188, 170, 240, 180, 180,
				161, 167, 191, 163, 175, 181, 181, 185, 75, 69,
				75, 76, 113, 91, 67, 70, 71, 77, 84, 78,
				77, 66, 74, 122, 73, 82, 92, 92
			};
			// Removes the mask in place exactly once. Running it a second time would restore the
			// masked bytes, because XOR with the same value undoes itself.
			for (int i = 0; i < Data.Length; i++)
			{
				// i ^ 0xAA is an int, and the byte cast keeps only its low 8 bits, so the
				// effective mask is (i & 0xFF) ^ 0xAA. That gives 0xAA at i = 0, 0xAB at i = 1,
				// and 0x86 at i = 300 (0x12C, whose low byte is 0x2C).
				Data[i] = (byte)(Data[i] ^ (i ^ 0xAA));
			}
		}
	}
}
