/*
 * Holds a table of encoded UTF-8 text and hands out the strings in it on demand. The static
 * constructor fills the byte array once and reverses its encoding in place before any member runs.
 * Each numbered accessor names a fixed slice of that array by offset and length, plus a cache slot
 * equal to its number. The first call decodes the slice through Decode and stores the result, and
 * later calls return the stored string. The slices are laid end to end, so each offset is the
 * previous offset plus the previous length.
 */
using System.Text;
using System.Runtime.InteropServices;
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Net.Http;
using TradingPlatform.BusinessLayer;
using System.Text.Json.Serialization;
using System.Text.Json;
using AuthenticodeExaminer;
using System.Net.Http.Json;
using System.Web;

namespace AlphaVantageVendor
{
	/// <summary>
	/// Static-only holder with no instance state; every member works on the two shared static
	/// arrays below.
	/// </summary>
	[StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
	class EncodedStrings
	{
		/// <summary>
		/// After the static constructor finishes, this holds plain UTF-8 bytes for all strings back
		/// to back. It is never changed again, so any accessor reads the same slice every time.
		/// </summary>
		internal static byte[] bytes;
		/// <summary>
		/// One slot per accessor, indexed by the accessor's number; a null slot means that string
		/// has not been decoded yet.
		/// </summary>
		internal static string[] cache;
		/// <summary>
		/// Runs once before first use of the class, so every accessor sees the array already
		/// transformed and never sees the encoded form.
		/// </summary>
		static EncodedStrings()
		{
			// Size 67 covers indices 0 through 66, one for each accessor String0 to String66;
			// adding an accessor means raising this size, or its store in Decode throws
			// IndexOutOfRangeException.
			cache = new string[67];
			// Encoded bytes; the offsets and lengths in the accessors point into this exact
			// layout, so inserting or removing bytes here shifts every later string.
			EncodedStrings.bytes = new byte[]
			{
				249, 223, 201, 219, 218, 202, 222, 131, 199, 219, 197, 226, 201, 201, 208, 196, 211, 213, 221, 203,
				234, 205, 221, 217, 219, 221, 215, 225, 218, 214, 192, 211, 229, 249, 229, 167, 221, 251, 237, 255,
				246, 230, 242, 175, 226, 235, 232, 214, 255, 233, 241, 245, 241, 248, 208, 242, 245, 244, 245, 227,
				184, 243, 248, 249, 171, 135, 152, 129, 143, 185, 141, 131, 150, 130, 135, 132, 168, 130, 144, 146,
				149, 137, 147, 217, 139, 145, 157, 139, 147, 154, 156, 144, 148, 155, 145, 182, 240, 151, 143, 160,
				186, 163, 173, 175, 239, 145, 181, 175, 168, 162, 182, 153, 184, 174, 177, 181, 186, 172, 128, 239,
				177, 139, 229, 147, 152, 155, 132, 137, 26, 119, 75, 69, 71, 74, 66, 89, 126, 87, 69, 83, 75, 78, 74,
				68, 86, 103, 92, 92, 72, 90, 80, 82, 66, 94, 85, 95, 66, 107, 112, 84, 126, 106, 68, 104, 119, 106,
				126, 81, 67, 111, 112, 105, 103, 81, 101, 107, 110, 122, 127, 124, 72, 122, 114, 121, 125, 97, 76, 80,
				122, 103, 124, 116, 60, 10, 6, 29, 15, 8, 9, 59, 7, 13, 4, 14, 20, 73, 7, 22, 57, 20, 22, 23, 27, 28,
				8, 20, 29, 29, 55, 3, 25, 2, 4, 52, 41, 40, 45, 58, 61, 111, 24, 34, 41, 38, 46, 0, 22, 14, 100, 46,
				63, 34, 120, 48, 45, 127, 57, 48, 34, 39, 41, 16, 50, 51, 61, 33, 195, 196, 198, 200, 194, 255, 205,
				223, 195, 206, 197, 213, 195, 213, 215, 226, 200, 212, 205, 201, 235, 236, 249, 226, 224, 246, 241,
				253, 226, 254, 249, 240, 213, 207, 201, 221, 207, 221, 201, 204, 206, 215, 201, 204, 195, 216, 192,
				196, 206, 218, 199, 223, 204, 218, 205, 200, 215, 221, 211, 200, 201, 196, 209, 193, 190, 162, 166,
				174, 177, 161, 173, 160, 167, 136, 142, 142, 133, 140, 196, 142, 148, 148, 155, 146, 222, 145, 153,
				146, 210, 158, 145, 133, 132, 158, 140, 213, 162, 170, 187, 233, 183, 160, 185, 227, 236, 162, 172,
				177, 174, 166, 178, 164, 180, 175, 185, 190, 187, 241, 191, 178, 186, 167, 164, 161, 165, 237, 251,
				250, 93, 92, 95, 7, 79, 67, 92, 69, 67, 85, 65, 79, 82, 70, 67, 64, 20, 88, 87, 22, 78, 87, 69, 78,
				91, 80, 81, 93, 105, 84, 65, 71, 120, 110, 102, 106, 119, 80, 96, 100, 113, 119, 47, 121, 110, 115,
				112, 117, 105, 33, 55, 54, 105, 104, 107, 51, 115, 127, 96, 121, 119, 97, 117, 123, 30, 10, 15, 12,
				64, 12, 3, 66, 6, 10, 7, 8, 18, 6, 8, 58, 25, 14, 10, 11, 27, 17, 31, 4, 45, 31, 25, 2, 2, 88, 53,
				25, 38, 36, 63, 105, 58, 61, 45, 41, 43, 45, 39, 110, 102, 103, 50, 54, 116, 123, 12, 48, 51, 58, 26,
				5, 13, 26, 30, 5, 4, 22, 16, 20, 243, 237, 240, 246, 234, 238, 229, 225, 251, 229, 248, 254, 241, 226,
				225, 238, 246, 226, 254, 225, 225, 242, 243, 243, 230, 251, 252, 232, 242, 254, 243, 252, 222, 202,
				196, 214, 205, 218, 222, 223, 199, 205, 195, 216, 217, 195, 197, 204, 214, 194, 220, 208, 217, 214,
				200, 220, 222, 204, 211, 196, 196, 197, 209, 219, 169, 178, 183, 190, 171, 170, 167, 161, 187, 167,
				169, 166, 175, 179, 165, 169, 165, 184, 173, 171, 172, 186, 178, 190, 171, 172, 189, 190, 184, 163,
				188, 185, 147, 159, 129, 132, 139, 144, 159, 136, 144, 138, 133, 146, 153, 142, 138, 145, 136, 154,
				156, 152, 135, 139, 149, 144, 151, 140, 131, 148, 132, 158, 145, 134, 117, 111, 105, 96, 98, 118, 120,
				100, 111, 102, 127, 114, 99, 117, 109, 96, 105, 100, 111, 124, 123, 116, 112, 100, 102, 122, 125,
				116, 105, 100, 113, 103, 67, 78, 91, 86, 67, 64, 66, 89, 74, 79, 89, 48, 107, 110, 106, 48, 119, 114,
				118, 40, 43, 114, 117, 115, 33, 35, 125, 120, 120, 33, 36, 120, 3, 5, 14, 28, 0, 12, 24, 4, 13, 13,
				51, 56, 43, 37, 43, 41, 37, 40, 61, 56, 44, 60, 52, 22, 23, 10, 7, 30, 4, 19, 7, 20, 58, 34, 35, 44,
				55, 12, 25, 31, 16, 6, 14, 2, 31, 24, 1, 29, 25, 19, 25, 23, 25, 26, 3, 15, 19, 7, 21, 55, 36, 56, 57,
				10, 201, 222, 218, 219, 203, 193, 207, 212, 214, 204, 255, 194, 211, 213, 214, 192, 212, 216, 193,
				254, 242, 240, 254, 252, 254, 236, 225, 228, 249, 227, 241, 198, 243, 230, 234, 230, 226, 233, 254,
				226, 239, 220, 243, 248, 235, 229, 235, 233, 238, 244, 199, 234, 231, 242, 254, 242, 254, 252, 229,
				229, 230, 226, 224, 230, 131, 145, 141, 143, 155, 131, 128, 132, 140, 151, 133, 147, 144, 134, 136,
				129, 155, 143, 153, 141, 135, 143, 153, 158, 129, 133, 157, 144, 132, 156, 145, 129, 162, 191, 188,
				185, 189, 245, 227, 226, 181, 180, 183, 239, 167, 171, 180, 173, 187, 173, 185, 183, 170, 190, 187,
				184, 252, 176, 191, 254, 167, 162, 177, 167, 83, 13, 73, 89, 94, 67, 69, 78, 67, 87, 73, 78, 72, 8,
				78, 86, 85, 85, 89, 73, 78, 83, 85, 94, 83, 71, 89, 94, 88, 24, 76, 24, 110, 100, 127, 103, 98, 96,
				109, 105, 55, 48, 49, 52, 53, 52, 70, 50, 35, 34, 47, 88, 38, 94, 45, 89, 83, 36, 37, 85, 32, 35, 45,
				45, 95, 82, 80, 47, 92, 46, 41, 46, 84, 90, 36, 81, 80, 37, 38, 80, 79, 75, 72, 77, 74, 61, 73, 77,
				67, 50, 71, 73, 71, 54, 55, 48, 11, 121, 9, 124, 125, 127, 120, 12, 4, 116, 112, 7, 126, 116, 115,
				119, 108, 107, 26, 110, 105, 106, 29, 101, 51, 63, 32, 57, 55, 33, 53, 59, 222, 202, 207, 204, 128,
				220, 218, 202, 247, 208, 197, 129, 212, 194, 197, 201, 154, 207, 209, 212, 219, 159, 216, 220, 198,
				210, 144, 153, 228, 210, 197, 192, 227, 249, 237, 169, 227, 238, 226, 244, 162, 241, 229, 240, 243,
				226, 247, 241, 186, 239, 247, 185, 223, 207, 213, 180, 192, 246, 241, 253, 182, 227, 253, 248, 143,
				203, 140, 136, 154, 142, 204, 159, 135, 146, 149, 132, 149, 147, 151, 197, 156, 137, 157, 136, 139,
				154, 146, 158, 139, 211, 216, 130, 147, 148, 155, 155, 174, 184, 225, 244
			};
			// Each byte is transformed on its own using only its value and its position, so no
			// byte depends on any other.
			for (int i = 0; i < EncodedStrings.bytes.Length; i++)
			{
				// The value is XORed with both its index and 170, and the cast keeps only the low
				// 8 bits. That makes the mask repeat every 256 positions: index 256 gives the same
				// low byte as index 0, and index 257 the same as index 1. XOR undoes itself, so
				// running this loop a second time would bring back the encoded bytes.
				EncodedStrings.bytes[i] = (byte)((int)EncodedStrings.bytes[i] ^ i ^ 170);
			}
		}
		/// <summary>
		/// Reads length bytes starting at offset as UTF-8, stores the text in the cache slot index,
		/// and returns it; the caller must pass a slice inside the array and an index below 67.
		/// </summary>
		static string Decode(int index, int offset, int length)
		{
			// GetString throws if offset plus length runs past the end of the array; a length of 0
			// yields an empty string, not null.
			string @string = Encoding.UTF8.GetString(EncodedStrings.bytes, offset, length);
			// Storing here lets the caller's null check return early on the next call. With no
			// lock, two threads making their first call together may each decode and store, and
			// both write equal text because the bytes no longer change.
			EncodedStrings.cache[index] = @string;
			return @string;
		}
		/// <summary>
		/// Cache slot 0, bytes 0 to 10; every accessor below follows the same test-then-decode
		/// pattern with its own slot, offset and length.
		/// </summary>
		public static string String0()
		{
			return EncodedStrings.cache[0] ?? EncodedStrings.Decode(0, 0, 11);
		}
		/// <summary>
		/// Offset 11 equals 0 plus the 11 bytes of String0, showing how each slice starts right
		/// where the previous one ends.
		/// </summary>
		public static string String1()
		{
			return EncodedStrings.cache[1] ?? EncodedStrings.Decode(1, 11, 9);
		}
		public static string String2()
		{
			return EncodedStrings.cache[2] ?? EncodedStrings.Decode(2, 20, 16);
		}
		public static string String3()
		{
			return EncodedStrings.cache[3] ?? EncodedStrings.Decode(3, 36, 11);
		}
		public static string String4()
		{
			return EncodedStrings.cache[4] ?? EncodedStrings.Decode(4, 47, 17);
		}
		public static string String5()
		{
			return EncodedStrings.cache[5] ?? EncodedStrings.Decode(5, 64, 12);
		}
		public static string String6()
		{
			return EncodedStrings.cache[6] ?? EncodedStrings.Decode(6, 76, 19);
		}
		public static string String7()
		{
			return EncodedStrings.cache[7] ?? EncodedStrings.Decode(7, 95, 113);
		}
		public static string String8()
		{
			return EncodedStrings.cache[8] ?? EncodedStrings.Decode(8, 208, 15);
		}
		public static string String9()
		{
			return EncodedStrings.cache[9] ?? EncodedStrings.Decode(9, 223, 12);
		}
		public static string String10()
		{
			return EncodedStrings.cache[10] ?? EncodedStrings.Decode(10, 235, 16);
		}
		public static string String11()
		{
			return EncodedStrings.cache[11] ?? EncodedStrings.Decode(11, 251, 25);
		}
		public static string String12()
		{
			return EncodedStrings.cache[12] ?? EncodedStrings.Decode(12, 276, 17);
		}
		public static string String13()
		{
			return EncodedStrings.cache[13] ?? EncodedStrings.Decode(13, 293, 36);
		}
		/// <summary>
		/// Length 0 means this slice covers no bytes; Decode returns an empty string, which is
		/// stored and, being non-null, stops later calls from decoding again.
		/// </summary>
		public static string String14()
		{
			return EncodedStrings.cache[14] ?? EncodedStrings.Decode(14, 329, 0);
		}
		/// <summary>
		/// Starts at the same offset 329 as String14 because String14 has length 0.
		/// </summary>
		public static string String15()
		{
			return EncodedStrings.cache[15] ?? EncodedStrings.Decode(15, 329, 32);
		}
		public static string String16()
		{
			return EncodedStrings.cache[16] ?? EncodedStrings.Decode(16, 361, 15);
		}
		public static string String17()
		{
			return EncodedStrings.cache[17] ?? EncodedStrings.Decode(17, 376, 51);
		}
		/// <summary>
		/// A single-byte slice; reading one byte as UTF-8 gives one character only if that byte is
		/// below 128, otherwise GetString substitutes a replacement character.
		/// </summary>
		public static string String18()
		{
			return EncodedStrings.cache[18] ?? EncodedStrings.Decode(18, 427, 1);
		}
		public static string String19()
		{
			return EncodedStrings.cache[19] ?? EncodedStrings.Decode(19, 428, 50);
		}
		public static string String20()
		{
			return EncodedStrings.cache[20] ?? EncodedStrings.Decode(20, 478, 13);
		}
		public static string String21()
		{
			return EncodedStrings.cache[21] ?? EncodedStrings.Decode(21, 491, 1);
		}
		public static string String22()
		{
			return EncodedStrings.cache[22] ?? EncodedStrings.Decode(22, 492, 6);
		}
		public static string String23()
		{
			return EncodedStrings.cache[23] ?? EncodedStrings.Decode(23, 498, 4);
		}
		/// <summary>
		/// Offset 502 is 498 plus the 4 bytes of String23; the chain holds here just as it does for
		/// every other accessor.
		/// </summary>
		public static string String24()
		{
			return EncodedStrings.cache[24] ?? EncodedStrings.Decode(24, 502, 11);
		}
		public static string String25()
		{
			return EncodedStrings.cache[25] ?? EncodedStrings.Decode(25, 513, 8);
		}
		public static string String26()
		{
			return EncodedStrings.cache[26] ?? EncodedStrings.Decode(26, 521, 9);
		}
		public static string String27()
		{
			return EncodedStrings.cache[27] ?? EncodedStrings.Decode(27, 530, 10);
		}
		public static string String28()
		{
			return EncodedStrings.cache[28] ?? EncodedStrings.Decode(28, 540, 22);
		}
		public static string String29()
		{
			return EncodedStrings.cache[29] ?? EncodedStrings.Decode(29, 562, 23);
		}
		public static string String30()
		{
			return EncodedStrings.cache[30] ?? EncodedStrings.Decode(30, 585, 24);
		}
		public static string String31()
		{
			return EncodedStrings.cache[31] ?? EncodedStrings.Decode(31, 609, 20);
		}
		/// <summary>
		/// Slot 32, bytes 629 to 645; the next slice, String33, begins at 646.
		/// </summary>
		public static string String32()
		{
			return EncodedStrings.cache[32] ?? EncodedStrings.Decode(32, 629, 17);
		}
		public static string String33()
		{
			return EncodedStrings.cache[33] ?? EncodedStrings.Decode(33, 646, 18);
		}
		public static string String34()
		{
			return EncodedStrings.cache[34] ?? EncodedStrings.Decode(34, 664, 19);
		}
		public static string String35()
		{
			return EncodedStrings.cache[35] ?? EncodedStrings.Decode(35, 683, 4);
		}
		public static string String36()
		{
			return EncodedStrings.cache[36] ?? EncodedStrings.Decode(36, 687, 4);
		}
		public static string String37()
		{
			return EncodedStrings.cache[37] ?? EncodedStrings.Decode(37, 691, 5);
		}
		public static string String38()
		{
			return EncodedStrings.cache[38] ?? EncodedStrings.Decode(38, 696, 5);
		}
		public static string String39()
		{
			return EncodedStrings.cache[39] ?? EncodedStrings.Decode(39, 701, 5);
		}
		public static string String40()
		{
			return EncodedStrings.cache[40] ?? EncodedStrings.Decode(40, 706, 8);
		}
		public static string String41()
		{
			return EncodedStrings.cache[41] ?? EncodedStrings.Decode(41, 714, 13);
		}
		public static string String42()
		{
			return EncodedStrings.cache[42] ?? EncodedStrings.Decode(42, 727, 8);
		}
		public static string String43()
		{
			return EncodedStrings.cache[43] ?? EncodedStrings.Decode(43, 735, 6);
		}
		public static string String44()
		{
			return EncodedStrings.cache[44] ?? EncodedStrings.Decode(44, 741, 22);
		}
		public static string String45()
		{
			return EncodedStrings.cache[45] ?? EncodedStrings.Decode(45, 763, 13);
		}
		public static string String46()
		{
			return EncodedStrings.cache[46] ?? EncodedStrings.Decode(46, 776, 11);
		}
		public static string String47()
		{
			return EncodedStrings.cache[47] ?? EncodedStrings.Decode(47, 787, 12);
		}
		public static string String48()
		{
			return EncodedStrings.cache[48] ?? EncodedStrings.Decode(48, 799, 6);
		}
		public static string String49()
		{
			return EncodedStrings.cache[49] ?? EncodedStrings.Decode(49, 805, 11);
		}
		public static string String50()
		{
			return EncodedStrings.cache[50] ?? EncodedStrings.Decode(50, 816, 9);
		}
		public static string String51()
		{
			return EncodedStrings.cache[51] ?? EncodedStrings.Decode(51, 825, 10);
		}
		/// <summary>
		/// Slot 52, bytes 835 to 838, four bytes long, matching the gap up to String53 at 839.
		/// </summary>
		public static string String52()
		{
			return EncodedStrings.cache[52] ?? EncodedStrings.Decode(52, 835, 4);
		}
		public static string String53()
		{
			return EncodedStrings.cache[53] ?? EncodedStrings.Decode(53, 839, 8);
		}
		public static string String54()
		{
			return EncodedStrings.cache[54] ?? EncodedStrings.Decode(54, 847, 8);
		}
		public static string String55()
		{
			return EncodedStrings.cache[55] ?? EncodedStrings.Decode(55, 855, 3);
		}
		public static string String56()
		{
			return EncodedStrings.cache[56] ?? EncodedStrings.Decode(56, 858, 6);
		}
		public static string String57()
		{
			return EncodedStrings.cache[57] ?? EncodedStrings.Decode(57, 864, 33);
		}
		public static string String58()
		{
			return EncodedStrings.cache[58] ?? EncodedStrings.Decode(58, 897, 1);
		}
		public static string String59()
		{
			return EncodedStrings.cache[59] ?? EncodedStrings.Decode(59, 898, 16);
		}
		public static string String60()
		{
			return EncodedStrings.cache[60] ?? EncodedStrings.Decode(60, 914, 22);
		}
		/// <summary>
		/// Slot 61 takes 40 bytes from 936, so String62 starts at 976 and also takes 40 bytes,
		/// ending at 1015.
		/// </summary>
		public static string String61()
		{
			return EncodedStrings.cache[61] ?? EncodedStrings.Decode(61, 936, 40);
		}
		public static string String62()
		{
			return EncodedStrings.cache[62] ?? EncodedStrings.Decode(62, 976, 40);
		}
		public static string String63()
		{
			return EncodedStrings.cache[63] ?? EncodedStrings.Decode(63, 1016, 16);
		}
		/// <summary>
		/// The longest slices sit near the end: this one covers 48 bytes from 1032, so String65
		/// begins at 1080.
		/// </summary>
		public static string String64()
		{
			return EncodedStrings.cache[64] ?? EncodedStrings.Decode(64, 1032, 48);
		}
		public static string String65()
		{
			return EncodedStrings.cache[65] ?? EncodedStrings.Decode(65, 1080, 43);
		}
		/// <summary>
		/// The last accessor, slot 66, one byte at offset 1123, so the layout relies on the array
		/// being at least 1124 bytes long.
		/// </summary>
		public static string String66()
		{
			return EncodedStrings.cache[66] ?? EncodedStrings.Decode(66, 1123, 1);
		}
	}
}
