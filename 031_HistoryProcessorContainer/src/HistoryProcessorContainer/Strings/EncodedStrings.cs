/*
 * Serves a fixed set of 87 text values held in one scrambled UTF-8 byte table. The static
 * constructor allocates an 87-slot cache, fills the 2141-byte table and unscrambles it in place by
 * XOR with each byte's position and 170, so every accessor reads plain UTF-8. Each StringN
 * accessor returns its cached slot when that slot is set. Otherwise it calls Decode with its own
 * index, byte offset and byte length, and Decode turns that slice into a string and stores it. The
 * slices lie end to end, from offset 0 up to 2133 plus 8, which is exactly the table length.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace HistoryProcessorContainer.Strings;

[StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
internal class EncodedStrings
{
    /// <summary>
    /// Holds the scrambled bytes until the static constructor's loop ends, and the plain UTF-8
    /// bytes from then on. Every offset and length in the accessors is a byte position in this
    /// array, so it must keep its 2141 bytes and its unscrambled content for any slice to decode as
    /// expected.
    /// </summary>
    internal static byte[] data;

    /// <summary>
    /// Has one slot per accessor, indexed 0 to 86. A null slot means that string has not been
    /// decoded yet; once Decode fills it, the accessor returns it without reading the bytes again.
    /// </summary>
    internal static string[] cache;

    /// <summary>
    /// Turns length bytes starting at offset into a string and stores it at index before returning
    /// it, so each accessor's ?? decodes only on its first call. Length counts bytes, not
    /// characters, so a slice holding multi-byte UTF-8 sequences yields a shorter string. A slice
    /// running past the array makes GetString throw, and then nothing is cached.
    /// </summary>
    private static string Decode(int index, int offset, int length)
    {
        string text = Encoding.UTF8.GetString(EncodedStrings.data, offset, length);
        // Storing the string before returning it is what lets later calls for the same index skip
        // decoding.
        EncodedStrings.cache[index] = text;
        return text;
    }

	/// <summary>
	/// Slot 0 covers bytes 0 to 10. Each later accessor begins where the one before it ends, so the
	/// offsets are running sums of the lengths.
	/// </summary>
	public static string String0()
	{
		// The right side of ?? runs only while slot 0 is still null.
		return EncodedStrings.cache[0] ?? Decode(0, 0, 11);
	}

	/// <summary>
	/// Starts at 11, right after slot 0's 11 bytes, and takes 9, ending just before 20, where slot
	/// 2 begins.
	/// </summary>
	public static string String1()
	{
		return EncodedStrings.cache[1] ?? Decode(1, 11, 9);
	}

	public static string String2()
	{
		return EncodedStrings.cache[2] ?? Decode(2, 20, 16);
	}

	public static string String3()
	{
		return EncodedStrings.cache[3] ?? Decode(3, 36, 11);
	}

	public static string String4()
	{
		return EncodedStrings.cache[4] ?? Decode(4, 47, 17);
	}

	public static string String5()
	{
		return EncodedStrings.cache[5] ?? Decode(5, 64, 22);
	}

	public static string String6()
	{
		return EncodedStrings.cache[6] ?? Decode(6, 86, 13);
	}

	public static string String7()
	{
		return EncodedStrings.cache[7] ?? Decode(7, 99, 7);
	}

	/// <summary>
	/// Takes 49 bytes from 106, so its string has at most 49 characters, and fewer if it holds
	/// multi-byte sequences.
	/// </summary>
	public static string String8()
	{
		return EncodedStrings.cache[8] ?? Decode(8, 106, 49);
	}

	public static string String9()
	{
		return EncodedStrings.cache[9] ?? Decode(9, 155, 54);
	}

	/// <summary>
	/// A one-byte slice at 209. UTF-8 turns a single byte into exactly one character.
	/// </summary>
	public static string String10()
	{
		return EncodedStrings.cache[10] ?? Decode(10, 209, 1);
	}

	public static string String11()
	{
		return EncodedStrings.cache[11] ?? Decode(11, 210, 38);
	}

	public static string String12()
	{
		return EncodedStrings.cache[12] ?? Decode(12, 248, 31);
	}

	public static string String13()
	{
		return EncodedStrings.cache[13] ?? Decode(13, 279, 26);
	}

	public static string String14()
	{
		return EncodedStrings.cache[14] ?? Decode(14, 305, 16);
	}

	public static string String15()
	{
		return EncodedStrings.cache[15] ?? Decode(15, 321, 33);
	}

	public static string String16()
	{
		return EncodedStrings.cache[16] ?? Decode(16, 354, 15);
	}

	public static string String17()
	{
		return EncodedStrings.cache[17] ?? Decode(17, 369, 14);
	}

	/// <summary>
	/// Nineteen bytes from 383, ending just before 402, the start of slot 19.
	/// </summary>
	public static string String18()
	{
		return EncodedStrings.cache[18] ?? Decode(18, 383, 19);
	}

	public static string String19()
	{
		return EncodedStrings.cache[19] ?? Decode(19, 402, 16);
	}

	public static string String20()
	{
		return EncodedStrings.cache[20] ?? Decode(20, 418, 27);
	}

	public static string String21()
	{
		return EncodedStrings.cache[21] ?? Decode(21, 445, 12);
	}

	public static string String22()
	{
		// Fifty-three bytes from 457 to 509; slot 23 picks up at 510.
		return EncodedStrings.cache[22] ?? Decode(22, 457, 53);
	}

	public static string String23()
	{
		return EncodedStrings.cache[23] ?? Decode(23, 510, 34);
	}

	public static string String24()
	{
		return EncodedStrings.cache[24] ?? Decode(24, 544, 15);
	}

	public static string String25()
	{
		return EncodedStrings.cache[25] ?? Decode(25, 559, 17);
	}

	public static string String26()
	{
		return EncodedStrings.cache[26] ?? Decode(26, 576, 40);
	}

	public static string String27()
	{
		return EncodedStrings.cache[27] ?? Decode(27, 616, 8);
	}

	/// <summary>
	/// Three bytes, 624 to 626; the next slot starts at 627.
	/// </summary>
	public static string String28()
	{
		return EncodedStrings.cache[28] ?? Decode(28, 624, 3);
	}

	public static string String29()
	{
		return EncodedStrings.cache[29] ?? Decode(29, 627, 12);
	}

	public static string String30()
	{
		return EncodedStrings.cache[30] ?? Decode(30, 639, 15);
	}

	public static string String31()
	{
		return EncodedStrings.cache[31] ?? Decode(31, 654, 10);
	}

	public static string String32()
	{
		return EncodedStrings.cache[32] ?? Decode(32, 664, 11);
	}

	public static string String33()
	{
		// Twenty-one bytes from 675, so this slice ends at 695 and slot 34 opens at 696.
		return EncodedStrings.cache[33] ?? Decode(33, 675, 21);
	}

	public static string String34()
	{
		return EncodedStrings.cache[34] ?? Decode(34, 696, 10);
	}

	public static string String35()
	{
		return EncodedStrings.cache[35] ?? Decode(35, 706, 17);
	}

	public static string String36()
	{
		return EncodedStrings.cache[36] ?? Decode(36, 723, 16);
	}

	public static string String37()
	{
		// Forty-seven bytes from 739 reach 785; slot 38 begins at 786.
		return EncodedStrings.cache[37] ?? Decode(37, 739, 47);
	}

	public static string String38()
	{
		return EncodedStrings.cache[38] ?? Decode(38, 786, 5);
	}

	public static string String39()
	{
		return EncodedStrings.cache[39] ?? Decode(39, 791, 4);
	}

	/// <summary>
	/// Two bytes, at 795 and 796.
	/// </summary>
	public static string String40()
	{
		return EncodedStrings.cache[40] ?? Decode(40, 795, 2);
	}

	public static string String41()
	{
		return EncodedStrings.cache[41] ?? Decode(41, 797, 11);
	}

	public static string String42()
	{
		return EncodedStrings.cache[42] ?? Decode(42, 808, 19);
	}

	public static string String43()
	{
		return EncodedStrings.cache[43] ?? Decode(43, 827, 51);
	}

	public static string String44()
	{
		return EncodedStrings.cache[44] ?? Decode(44, 878, 56);
	}

	public static string String45()
	{
		return EncodedStrings.cache[45] ?? Decode(45, 934, 28);
	}

	public static string String46()
	{
		return EncodedStrings.cache[46] ?? Decode(46, 962, 8);
	}

	public static string String47()
	{
		// Sixty-three bytes from 970 to 1032, one of the longer slices; slot 48 starts at 1033.
		return EncodedStrings.cache[47] ?? Decode(47, 970, 63);
	}

	public static string String48()
	{
		return EncodedStrings.cache[48] ?? Decode(48, 1033, 24);
	}

	public static string String49()
	{
		return EncodedStrings.cache[49] ?? Decode(49, 1057, 12);
	}

	public static string String50()
	{
		return EncodedStrings.cache[50] ?? Decode(50, 1069, 2);
	}

	public static string String51()
	{
		return EncodedStrings.cache[51] ?? Decode(51, 1071, 49);
	}

	public static string String52()
	{
		// The second one-byte slice, at 1120, between slot 51's end and slot 53's start at 1121.
		return EncodedStrings.cache[52] ?? Decode(52, 1120, 1);
	}

	public static string String53()
	{
		return EncodedStrings.cache[53] ?? Decode(53, 1121, 14);
	}

	public static string String54()
	{
		return EncodedStrings.cache[54] ?? Decode(54, 1135, 5);
	}

	public static string String55()
	{
		// Forty-three bytes from 1140, ending just before 1183, where slot 56 starts.
		return EncodedStrings.cache[55] ?? Decode(55, 1140, 43);
	}

	public static string String56()
	{
		return EncodedStrings.cache[56] ?? Decode(56, 1183, 48);
	}

	public static string String57()
	{
		return EncodedStrings.cache[57] ?? Decode(57, 1231, 20);
	}

	public static string String58()
	{
		return EncodedStrings.cache[58] ?? Decode(58, 1251, 21);
	}

	public static string String59()
	{
		return EncodedStrings.cache[59] ?? Decode(59, 1272, 53);
	}

	public static string String60()
	{
		// Fifty-eight bytes from 1325 end at 1382; slot 61 begins at 1383.
		return EncodedStrings.cache[60] ?? Decode(60, 1325, 58);
	}

	public static string String61()
	{
		return EncodedStrings.cache[61] ?? Decode(61, 1383, 9);
	}

	public static string String62()
	{
		return EncodedStrings.cache[62] ?? Decode(62, 1392, 48);
	}

	public static string String63()
	{
		return EncodedStrings.cache[63] ?? Decode(63, 1440, 16);
	}

	public static string String64()
	{
		return EncodedStrings.cache[64] ?? Decode(64, 1456, 51);
	}

	public static string String65()
	{
		// The longest slice of all: 68 bytes from 1507 to 1574.
		return EncodedStrings.cache[65] ?? Decode(65, 1507, 68);
	}

	public static string String66()
	{
		return EncodedStrings.cache[66] ?? Decode(66, 1575, 67);
	}

	public static string String67()
	{
		return EncodedStrings.cache[67] ?? Decode(67, 1642, 62);
	}

	public static string String68()
	{
		return EncodedStrings.cache[68] ?? Decode(68, 1704, 19);
	}

	public static string String69()
	{
		return EncodedStrings.cache[69] ?? Decode(69, 1723, 11);
	}

	public static string String70()
	{
		// Thirty-six bytes from 1734; the next offset is 1734 plus 36, which is 1770.
		return EncodedStrings.cache[70] ?? Decode(70, 1734, 36);
	}

	public static string String71()
	{
		return EncodedStrings.cache[71] ?? Decode(71, 1770, 18);
	}

	public static string String72()
	{
		return EncodedStrings.cache[72] ?? Decode(72, 1788, 29);
	}

	public static string String73()
	{
		return EncodedStrings.cache[73] ?? Decode(73, 1817, 6);
	}

	public static string String74()
	{
		return EncodedStrings.cache[74] ?? Decode(74, 1823, 45);
	}

	public static string String75()
	{
		// Fifty bytes from 1868 run to 1917, and slot 76 begins at 1918.
		return EncodedStrings.cache[75] ?? Decode(75, 1868, 50);
	}

	public static string String76()
	{
		return EncodedStrings.cache[76] ?? Decode(76, 1918, 32);
	}

	public static string String77()
	{
		return EncodedStrings.cache[77] ?? Decode(77, 1950, 20);
	}

	public static string String78()
	{
		return EncodedStrings.cache[78] ?? Decode(78, 1970, 22);
	}

	public static string String79()
	{
		return EncodedStrings.cache[79] ?? Decode(79, 1992, 42);
	}

	public static string String80()
	{
		// Three bytes, 2034 to 2036.
		return EncodedStrings.cache[80] ?? Decode(80, 2034, 3);
	}

	public static string String81()
	{
		return EncodedStrings.cache[81] ?? Decode(81, 2037, 40);
	}

	public static string String82()
	{
		// Forty bytes from 2077, the same length as slot 81, which ends right at 2077.
		return EncodedStrings.cache[82] ?? Decode(82, 2077, 40);
	}

	public static string String83()
	{
		return EncodedStrings.cache[83] ?? Decode(83, 2117, 7);
	}

	public static string String84()
	{
		return EncodedStrings.cache[84] ?? Decode(84, 2124, 2);
	}

	public static string String85()
	{
		return EncodedStrings.cache[85] ?? Decode(85, 2126, 7);
	}

	public static string String86()
	{
		// The last slice: 8 bytes from 2133 end at 2141, the table's length, so every byte of data
		// belongs to exactly one slot.
		return EncodedStrings.cache[86] ?? Decode(86, 2133, 8);
	}

	/// <summary>
	/// Runs once, before any member of the class is first used, so Decode never reads the table
	/// while it is still scrambled.
	/// </summary>
	static EncodedStrings()
	{
		// The size 87 must match the number of accessors, since String86 writes slot 86. Every
		// slot starts as null, which marks each string as not yet decoded.
		cache = new string[87];
		// The declared size 2141 must equal the initializer's element count or the code does not
		// compile, and it must reach the last slice's end at 2133 plus 8.
		data = new byte[2141]
		{
			249, 223, 201, 219, 218, 202, 222, 131, 199, 219, 197, 226, 201, 201, 208, 196, 211, 213, 221, 203, 234, 205, 221, 217, 219, 221,
			215, 225, 218, 214, 192, 211, 229, 249, 229, 167, 221, 251, 237, 255, 246, 230, 242, 175, 226, 235, 232, 214, 255, 233, 241, 245,
			241, 248, 208, 242, 245, 244, 245, 227, 184, 243, 248, 249, 163, 133, 158, 136, 130, 134, 136, 205, 131, 132, 135, 147, 131, 128,
			133, 145, 147, 148, 150, 217, 211, 223, 148, 148, 129, 135, 159, 131, 143, 191, 155, 153, 174, 174, 186, 129, 167, 188, 184, 162,
			176, 186, 132, 164, 170, 179, 165, 229, 184, 186, 170, 170, 254, 190, 187, 186, 160, 182, 183, 176, 162, 184, 166, 245, 73, 74,
			70, 73, 90, 15, 77, 74, 69, 81, 69, 70, 71, 83, 65, 5, 88, 90, 74, 25, 86, 86, 79, 73, 93, 65, 73, 117, 83, 91, 64, 84, 42,
			105, 105, 123, 125, 47, 109, 106, 101, 113, 101, 102, 103, 115, 107, 119, 58, 120, 121, 119, 62, 126, 123, 122, 96, 118, 119, 112, 98, 114, 52,
			122, 4, 7, 17, 73, 2, 14, 31, 25, 17, 67, 8, 8, 21, 19, 11, 23, 3, 53, 40, 11, 23, 28, 25, 49, 23, 5, 21, 29, 5, 59, 29, 24, 35,
			63, 104, 42, 33, 58, 32, 41, 98, 45, 47, 53, 102, 37, 33, 101, 52, 62, 63, 56, 42, 54, 42, 56, 17, 60, 37, 61, 50, 119, 58, 58, 222,
			139, 203, 219, 203, 206, 216, 200, 130, 193, 193, 210, 195, 135, 212, 215, 213, 216, 221, 202, 205, 208, 206, 232, 220, 192, 197, 193, 198,
			216, 198, 193, 239, 239, 168, 225, 231, 252, 248, 226, 240, 250, 160, 245, 255, 247, 225, 191, 186, 204, 234, 246, 240, 248, 188, 201, 251,
			240, 251, 226, 213, 248, 225, 251, 158, 190, 134, 154, 155, 159, 156, 130, 144, 151, 133, 133, 198, 143, 141, 150, 142, 148, 138, 128, 222,
			158, 155, 154, 128, 150, 151, 144, 130, 158, 155, 155, 240, 235, 152, 155, 139, 130, 133, 152, 143, 156, 144, 128, 133, 140, 133, 130, 159,
			152, 138, 128, 142, 139, 147, 130, 130, 146, 147, 154, 151, 144, 145, 152, 127, 103, 124, 96, 113, 110, 127, 126, 103, 119, 127, 113, 103,
			100, 111, 100, 125, 126, 121, 117, 114, 118, 114, 114, 124, 118, 111, 97, 119, 116, 127, 116, 77, 78, 81, 102, 123, 125, 44, 97, 107,
			96, 101, 111, 117, 98, 36, 97, 117, 126, 107, 119, 57, 107, 60, 124, 126, 127, 127, 102, 54, 55, 117, 114, 13, 25, 13, 14, 15,
			27, 5, 2, 12, 58, 15, 20, 20, 71, 8, 12, 25, 30, 22, 10, 27, 95, 24, 18, 23, 0, 80, 31, 25, 3, 84, 20, 38, 39, 39,
			62, 110, 59, 35, 109, 32, 54, 41, 45, 34, 103, 55, 48, 57, 51, 120, 56, 57, 56, 46, 56, 53, 50, 36, 56, 57, 57, 23, 58, 223,
			199, 204, 137, 192, 192, 216, 141, 193, 209, 197, 192, 210, 194, 132, 199, 219, 200, 221, 153, 223, 216, 219, 207, 215, 212, 209, 197, 217, 197, 142,
			149, 217, 230, 231, 230, 250, 231, 229, 227, 229, 163, 244, 248, 246, 226, 164, 165, 243, 232, 184, 247, 241, 235, 188, 238, 231, 227, 224, 254, 228,
			227, 241, 241, 169, 138, 134, 137, 154, 207, 143, 159, 135, 130, 148, 132, 198, 133, 133, 150, 159, 219, 153, 158, 153, 141, 153, 154, 147, 135, 159,
			131, 214, 145, 155, 135, 234, 187, 173, 187, 167, 160, 168, 237, 134, 162, 180, 160, 143, 179, 161, 168, 250, 160, 248, 141, 183, 188, 183, 174, 158,
			182, 182, 165, 246, 234, 244, 249, 10, 127, 65, 74, 69, 92, 126, 68, 69, 75, 84, 1, 27, 7, 8, 5, 106, 73, 81, 90, 91, 31, 1,
			29, 30, 19, 102, 94, 90, 66, 89, 80, 42, 54, 40, 37, 46, 94, 121, 98, 118, 102, 65, 114, 117, 98, 112, 83, 117, 119, 109, 116, 123, 63, 33,
			61, 62, 51, 68, 120, 117, 124, 103, 53, 87, 75, 68, 73, 33, 31, 9, 3, 43, 13, 20, 4, 20, 2, 23, 17, 90, 70, 88, 85, 94, 57, 9,
			19, 22, 26, 30, 22, 36, 22, 0, 16, 106, 118, 104, 10, 47, 33, 44, 57, 98, 32, 50, 36, 39, 51, 33, 101, 56, 58, 43, 60, 126, 55, 53,
			46, 38, 60, 34, 40, 118, 39, 38, 58, 201, 206, 219, 218, 193, 221, 140, 203, 205, 209, 128, 209, 195, 213, 205, 202, 222, 155, 204, 203, 219, 209, 216,
			217, 221, 196, 222, 196, 198, 248, 218, 208, 217, 255, 237, 249, 204, 238, 239, 230, 210, 204, 215, 196, 212, 211, 214, 196, 222, 222, 203, 198, 206,
			222, 223, 214, 211, 212, 213, 193, 249, 224, 241, 231, 202, 191, 154, 136, 138, 138, 159, 205, 131, 132, 135, 147, 131, 128, 133, 145, 149, 137, 216,
			154, 159, 145, 156, 137, 210, 146, 151, 150, 132, 146, 147, 148, 190, 174, 232, 171, 175, 189, 236, 165, 171, 176, 180, 174, 180, 190, 148, 170, 173,
			190, 170, 249, 138, 173, 189, 185, 183, 160, 240, 176, 177, 176, 166, 176, 77, 74, 92, 70, 92, 15, 79, 76, 76, 3, 65, 70, 65, 85, 65,
			66, 91, 79, 93, 25, 81, 81, 80, 68, 18, 95, 81, 66, 66, 68, 20, 93, 99, 120, 124, 102, 124, 118, 44, 108, 101, 100, 114, 100, 97,
			102, 112, 106, 104, 59, 123, 120, 112, 127, 104, 61, 115, 116, 119, 99, 115, 112, 117, 97, 15, 75, 72, 1, 7, 28, 24, 2, 16, 26, 48,
			19, 15, 4, 1, 69, 25, 19, 25, 23, 25, 26, 15, 93, 17, 28, 5, 31, 2, 87, 22, 20, 56, 56, 104, 40, 41, 40, 62, 40, 37, 34, 52,
			46, 52, 103, 39, 36, 52, 59, 44, 121, 63, 56, 59, 47, 55, 52, 49, 37, 51, 119, 54, 52, 216, 139, 192, 192, 221, 219, 195, 223, 219,
			243, 210, 200, 197, 194, 132, 198, 210, 218, 214, 222, 219, 204, 156, 222, 221, 198, 222, 197, 150, 213, 213, 199, 249, 230, 237, 250, 253, 238, 235,
			232, 211, 246, 239, 245, 227, 201, 180, 215, 251, 245, 255, 252, 190, 253, 253, 239, 225, 179, 241, 246, 241, 229, 241, 242, 139, 159, 135, 155, 206,
			140, 141, 131, 130, 151, 192, 128, 129, 128, 150, 128, 157, 154, 140, 156, 222, 157, 157, 143, 210, 155, 153, 130, 130, 152, 134, 140, 190, 162, 187,
			157, 171, 162, 188, 162, 176, 162, 178, 184, 132, 166, 182, 150, 174, 162, 180, 188, 138, 182, 191, 182, 242, 178, 183, 182, 164, 178, 179, 180, 94,
			68, 90, 9, 77, 78, 66, 77, 86, 3, 65, 70, 65, 85, 65, 66, 91, 79, 93, 25, 92, 94, 78, 29, 90, 90, 67, 69, 89, 69, 77,
			97, 99, 104, 99, 41, 111, 104, 107, 127, 103, 100, 97, 117, 105, 117, 36, 102, 123, 117, 56, 120, 121, 120, 110, 120, 117, 114, 100, 116, 54, 120, 122,
			121, 19, 75, 4, 8, 29, 27, 31, 77, 10, 10, 19, 21, 9, 21, 29, 54, 42, 34, 53, 54, 48, 58, 37, 63, 51, 33, 35, 46, 38, 54, 55,
			62, 11, 12, 13, 33, 39, 60, 56, 34, 48, 58, 8, 46, 42, 35, 33, 55, 116, 19, 49, 42, 42, 48, 46, 36, 1, 35, 41, 113, 59, 56, 58,
			48, 211, 139, 202, 200, 220, 220, 140, 204, 197, 196, 210, 196, 193, 198, 208, 202, 200, 155, 219, 216, 208, 223, 200, 157, 211, 212, 215, 195, 211, 208, 213,
			193, 239, 171, 234, 232, 252, 175, 228, 228, 241, 247, 239, 243, 255, 212, 244, 252, 186, 246, 247, 247, 251, 230, 188, 255, 243, 225, 227, 177, 247, 240, 243,
			231, 143, 140, 137, 157, 129, 157, 204, 142, 131, 141, 192, 128, 129, 128, 150, 128, 157, 154, 140, 156, 222, 144, 146, 145, 139, 211, 156, 144, 133, 131, 135,
			213, 162, 162, 187, 189, 161, 189, 181, 153, 171, 160, 171, 225, 164, 166, 182, 182, 250, 186, 191, 190, 172, 186, 187, 188, 166, 188, 162, 241, 181, 182, 186,
			181, 94, 11, 73, 78, 73, 93, 73, 74, 67, 87, 69, 1, 85, 72, 81, 87, 89, 94, 24, 81, 87, 76, 72, 82, 64, 74, 16, 70, 95, 67, 92,
			21, 42, 127, 97, 106, 101, 124, 44, 108, 118, 35, 105, 117, 99, 106, 119, 43, 58, 122, 127, 126, 108, 122, 123, 124, 102, 122, 127, 127, 54, 126, 103, 53, 4,
			4, 28, 73, 29, 26, 28, 29, 13, 17, 20, 4, 2, 71, 5, 22, 90, 8, 23, 12, 12, 28, 25, 93, 19, 20, 23, 3, 19, 16, 21, 1, 35,
			36, 38, 8, 41, 40, 62, 40, 37, 34, 52, 36, 34, 103, 48, 44, 57, 48, 43, 121, 118, 19, 61, 46, 38, 122, 112, 48, 49, 48, 38, 48, 205,
			202, 220, 198, 220, 143, 207, 204, 204, 131, 193, 198, 193, 213, 193, 194, 219, 207, 221, 153, 209, 209, 208, 196, 146, 130, 144, 197, 223, 212, 223, 149, 226,
			226, 251, 253, 225, 253, 245, 204, 229, 228, 242, 228, 225, 230, 240, 224, 254, 187, 236, 240, 253, 244, 239, 189, 186, 223, 241, 226, 226, 190, 180, 244, 141,
			140, 154, 140, 137, 142, 152, 130, 144, 195, 131, 128, 136, 199, 133, 130, 157, 137, 157, 158, 159, 139, 153, 221, 157, 157, 156, 136, 214, 155, 149, 134, 190,
			184, 232, 161, 167, 188, 184, 162, 176, 186, 137, 175, 165, 168, 182, 183, 191, 184, 172, 249, 174, 186, 174, 180, 189, 183, 254, 241, 130, 190, 185, 176, 10,
			74, 79, 78, 92, 74, 75, 76, 86, 76, 82, 1, 69, 70, 74, 69, 78, 27, 89, 94, 89, 77, 89, 90, 83, 71, 85, 17, 66, 94, 87, 94, 42,
			99, 97, 122, 122, 96, 126, 116, 65, 108, 117, 109, 98, 39, 106, 106, 110, 59, 121, 126, 108, 122, 123, 124, 102, 118, 48, 49, 116, 118, 102, 102, 74, 13, 26,
			6, 3, 79, 37, 3, 20, 2, 12, 8, 2, 71, 23, 10, 15, 9, 27, 28, 94, 23, 21, 14, 6, 28, 2, 8, 86, 22, 19, 18, 56, 46, 47,
			40, 58, 38, 35, 35, 120, 99, 9, 47, 37, 40, 54, 55, 63, 56, 44, 121, 46, 58, 46, 52, 61, 55, 126, 113, 118, 52, 53, 59, 202,
			223, 136, 200, 201, 200, 222, 200, 197, 194, 212, 196, 134, 211, 205, 198, 209, 155, 208, 208, 205, 203, 211, 207, 203, 147, 214, 195, 217, 218, 148, 227, 229,
			231, 253, 228, 235, 175, 237, 234, 229, 241, 229, 230, 231, 243, 235, 247, 186, 248, 249, 247, 254, 235, 188, 252, 245, 244, 226, 244, 241, 246, 224, 240, 202,
			137, 137, 155, 206, 135, 133, 158, 150, 140, 146, 152, 176, 136, 136, 144, 151, 158, 216, 152, 153, 152, 142, 152, 149, 146, 132, 158, 132, 215, 151, 148, 164,
			235, 169, 174, 169, 189, 169, 170, 163, 183, 165, 225, 169, 169, 168, 188, 250, 183, 185, 170, 170, 172, 252, 181, 187, 160, 164, 190, 164, 174, 130, 130, 107,
			123, 8, 89, 92, 64, 79, 72, 81, 80, 79, 83, 28, 7, 71, 68, 86, 88, 77, 85, 95, 75, 89, 29, 64, 82, 94, 86, 83, 68, 125,
			91, 124, 106, 100, 96, 106, 47, 90, 122, 99, 115, 68, 96, 114, 102, 80, 124, 106, 126, 78, 86, 82, 74, 81, 88, 83, 93, 81, 93, 79,
			68, 93, 70, 53, 59, 41, 42, 37, 46, 43, 40, 59, 12, 21, 19, 70, 11, 13, 6, 31, 21, 27, 28, 94, 27, 19, 24, 1, 29, 87,
			5, 86, 22, 24, 25, 37, 60, 104, 31, 33, 35, 57, 32, 39, 99, 1, 47, 39, 43, 61, 54, 51, 40, 120, 99, 126, 106, 111, 108, 103,
			96, 99, 19, 97, 110, 109, 98, 235, 147, 233, 152, 234, 238, 155, 152, 230, 149, 148, 152, 158, 146, 157, 157, 252, 137, 249, 252, 253, 137, 133,
			249, 130, 133, 242, 243, 131, 130, 132, 133, 190, 191, 202, 188, 190, 190, 205, 186, 186, 178, 193, 194, 195, 198, 182, 196, 175, 168, 168, 173,
			223, 217, 171, 173, 212, 171, 163, 166, 164, 161, 164, 215, 221, 220, 221, 168, 214, 173, 141, 159, 166, 130, 148, 128, 202, 199, 172, 140,
			157, 147, 216, 196, 222, 211, 220, 177, 157, 132, 208, 204, 214
		};
		// Unscrambles the table in place. This must happen exactly once, because applying the same
		// XOR a second time would restore the scrambled bytes.
		for (int i = 0; i < data.Length; i++)
		{
            // The int result of data[i] ^ i ^ 170 is cut to its low 8 bits by the byte cast, so
            // only the index's low byte counts. For example, position 300 is XORed as 300 mod 256,
            // which is 44, along with 170.
            data[i] = (byte)(data[i] ^ i ^ 170);
		}
	}
}
