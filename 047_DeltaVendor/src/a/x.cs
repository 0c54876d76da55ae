using System.Runtime.InteropServices;
using System.Text;

namespace a
{
	/// <summary>
	/// The class declares only static fields, so this layout attribute does not change how they are
	/// stored.
	/// </summary>
	[StructLayout(LayoutKind.Auto, CharSet = CharSet.Auto)]
	internal class x
	{
		/// <summary>
		/// After the static constructor this holds plain UTF-8 bytes. It is internal and mutable:
		/// code elsewhere in the assembly that writes to it changes what later uncached accessors
		/// return. Cached results do not change.
		/// </summary>
		internal static byte[] encodedData;

		/// <summary>
		/// Each slot, once filled, is returned without reading the byte table again. Null means
		/// "not yet decoded", so every text, including an empty one, is decoded at most once per
		/// slot under single-threaded use.
		/// </summary>
		internal static string[] cache;

		/// <summary>
		/// Decodes bytes 0 to 10 (start 0, length 11). The next text begins at 11.
		/// </summary>
		public static string 낿()
		{
			string value;
			// The assignment inside the condition reads the slot once. A value another thread
			// stores between the check and the return is not mixed in.
			if ((value = x.cache[0]) == null)
			{
				// If two threads both see null, both decode and both store. The strings have equal
				// content, and reference writes are atomic, so the last store wins harmlessly. The
				// results may be distinct instances, so compare them by value, not by reference.
				value = (x.cache[0] = Encoding.UTF8.GetString(x.encodedData, 0, 11));
			}
			return value;
		}

		/// <summary>
		/// Slice 11 to 19 (11 + 9 = 20, where the next text starts).
		/// </summary>
		public static string 낒()
		{
			string value;
			if ((value = x.cache[1]) == null)
			{
				value = (x.cache[1] = Encoding.UTF8.GetString(x.encodedData, 11, 9));
			}
			return value;
		}

		/// <summary>
		/// Slice 20 to 35. The length is a byte count; multi-byte UTF-8 characters make the string
		/// shorter than 16.
		/// </summary>
		public static string 낭()
		{
			string value;
			if ((value = x.cache[2]) == null)
			{
				value = (x.cache[2] = Encoding.UTF8.GetString(x.encodedData, 20, 16));
			}
			return value;
		}

		/// <summary>
		/// Slice 36 to 46.
		/// </summary>
		public static string 넌()
		{
			string value;
			if ((value = x.cache[3]) == null)
			{
				value = (x.cache[3] = Encoding.UTF8.GetString(x.encodedData, 36, 11));
			}
			return value;
		}

		/// <summary>
		/// Slice 47 to 63.
		/// </summary>
		public static string 냶()
		{
			string value;
			if ((value = x.cache[4]) == null)
			{
				value = (x.cache[4] = Encoding.UTF8.GetString(x.encodedData, 47, 17));
			}
			return value;
		}

		/// <summary>
		/// Slice 64 to 77.
		/// </summary>
		public static string 냎()
		{
			string value;
			if ((value = x.cache[5]) == null)
			{
				value = (x.cache[5] = Encoding.UTF8.GetString(x.encodedData, 64, 14));
			}
			return value;
		}

		/// <summary>
		/// Slice 78 to 96.
		/// </summary>
		public static string 낰()
		{
			string value;
			if ((value = x.cache[6]) == null)
			{
				value = (x.cache[6] = Encoding.UTF8.GetString(x.encodedData, 78, 19));
			}
			return value;
		}

		/// <summary>
		/// At 99 bytes, one of the longer slices, covering bytes 97 to 195.
		/// </summary>
		public static string 낣()
		{
			string value;
			if ((value = x.cache[7]) == null)
			{
				// GetString does not check character boundaries. If a slice started or ended
				// inside a multi-byte sequence, the partial bytes would decode as U+FFFD instead
				// of throwing.
				value = (x.cache[7] = Encoding.UTF8.GetString(x.encodedData, 97, 99));
			}
			return value;
		}

		/// <summary>
		/// Slice 196 to 199.
		/// </summary>
		public static string 냯()
		{
			string value;
			if ((value = x.cache[8]) == null)
			{
				value = (x.cache[8] = Encoding.UTF8.GetString(x.encodedData, 196, 4));
			}
			return value;
		}

		/// <summary>
		/// Slice 200 to 214.
		/// </summary>
		public static string 냬()
		{
			string value;
			if ((value = x.cache[9]) == null)
			{
				value = (x.cache[9] = Encoding.UTF8.GetString(x.encodedData, 200, 15));
			}
			return value;
		}

		/// <summary>
		/// Slice 215 to 247.
		/// </summary>
		public static string 납()
		{
			string value;
			if ((value = x.cache[10]) == null)
			{
				value = (x.cache[10] = Encoding.UTF8.GetString(x.encodedData, 215, 33));
			}
			return value;
		}

		/// <summary>
		/// Slice 248 to 251.
		/// </summary>
		public static string 낷()
		{
			string value;
			if ((value = x.cache[11]) == null)
			{
				value = (x.cache[11] = Encoding.UTF8.GetString(x.encodedData, 248, 4));
			}
			return value;
		}

		/// <summary>
		/// Slice 252 to 258. This slice crosses index 256, where the XOR key's low byte wraps back
		/// to 0.
		/// </summary>
		public static string 냂()
		{
			string value;
			if ((value = x.cache[12]) == null)
			{
				value = (x.cache[12] = Encoding.UTF8.GetString(x.encodedData, 252, 7));
			}
			return value;
		}

		/// <summary>
		/// Slice 259 to 264.
		/// </summary>
		public static string 낤()
		{
			string value;
			if ((value = x.cache[13]) == null)
			{
				value = (x.cache[13] = Encoding.UTF8.GetString(x.encodedData, 259, 6));
			}
			return value;
		}

		/// <summary>
		/// Slice 265 to 281.
		/// </summary>
		public static string 냭()
		{
			string value;
			if ((value = x.cache[14]) == null)
			{
				value = (x.cache[14] = Encoding.UTF8.GetString(x.encodedData, 265, 17));
			}
			return value;
		}

		/// <summary>
		/// Slice 282 to 290.
		/// </summary>
		public static string 너()
		{
			string value;
			if ((value = x.cache[15]) == null)
			{
				value = (x.cache[15] = Encoding.UTF8.GetString(x.encodedData, 282, 9));
			}
			return value;
		}

		/// <summary>
		/// Slice 291 to 310.
		/// </summary>
		public static string 난()
		{
			string value;
			if ((value = x.cache[16]) == null)
			{
				value = (x.cache[16] = Encoding.UTF8.GetString(x.encodedData, 291, 20));
			}
			return value;
		}

		/// <summary>
		/// Slice 311 to 325.
		/// </summary>
		public static string 냣()
		{
			string value;
			if ((value = x.cache[17]) == null)
			{
				value = (x.cache[17] = Encoding.UTF8.GetString(x.encodedData, 311, 15));
			}
			return value;
		}

		/// <summary>
		/// Slice 326 to 352.
		/// </summary>
		public static string 넎()
		{
			string value;
			if ((value = x.cache[18]) == null)
			{
				value = (x.cache[18] = Encoding.UTF8.GetString(x.encodedData, 326, 27));
			}
			return value;
		}

		/// <summary>
		/// Slice 353 to 379.
		/// </summary>
		public static string 냤()
		{
			string value;
			if ((value = x.cache[19]) == null)
			{
				value = (x.cache[19] = Encoding.UTF8.GetString(x.encodedData, 353, 27));
			}
			return value;
		}

		/// <summary>
		/// Slice 380 to 406.
		/// </summary>
		public static string 냡()
		{
			string value;
			if ((value = x.cache[20]) == null)
			{
				value = (x.cache[20] = Encoding.UTF8.GetString(x.encodedData, 380, 27));
			}
			return value;
		}

		/// <summary>
		/// Slice 407 to 413.
		/// </summary>
		public static string 낙()
		{
			string value;
			if ((value = x.cache[21]) == null)
			{
				value = (x.cache[21] = Encoding.UTF8.GetString(x.encodedData, 407, 7));
			}
			return value;
		}

		/// <summary>
		/// Slice 414 to 430.
		/// </summary>
		public static string 낗()
		{
			string value;
			if ((value = x.cache[22]) == null)
			{
				value = (x.cache[22] = Encoding.UTF8.GetString(x.encodedData, 414, 17));
			}
			return value;
		}

		/// <summary>
		/// Slice 431 to 448.
		/// </summary>
		public static string 냕()
		{
			string value;
			if ((value = x.cache[23]) == null)
			{
				value = (x.cache[23] = Encoding.UTF8.GetString(x.encodedData, 431, 18));
			}
			return value;
		}

		/// <summary>
		/// Slice 449 to 463.
		/// </summary>
		public static string 냀()
		{
			string value;
			if ((value = x.cache[24]) == null)
			{
				value = (x.cache[24] = Encoding.UTF8.GetString(x.encodedData, 449, 15));
			}
			return value;
		}

		/// <summary>
		/// Slice 464 to 479.
		/// </summary>
		public static string 냞()
		{
			string value;
			if ((value = x.cache[25]) == null)
			{
				value = (x.cache[25] = Encoding.UTF8.GetString(x.encodedData, 464, 16));
			}
			return value;
		}

		/// <summary>
		/// Slice 480 to 483.
		/// </summary>
		public static string 냼()
		{
			string value;
			if ((value = x.cache[26]) == null)
			{
				value = (x.cache[26] = Encoding.UTF8.GetString(x.encodedData, 480, 4));
			}
			return value;
		}

		/// <summary>
		/// Slice 484 to 492.
		/// </summary>
		public static string 넄()
		{
			string value;
			if ((value = x.cache[27]) == null)
			{
				value = (x.cache[27] = Encoding.UTF8.GetString(x.encodedData, 484, 9));
			}
			return value;
		}

		/// <summary>
		/// Slice 493 to 498.
		/// </summary>
		public static string 냮()
		{
			string value;
			if ((value = x.cache[28]) == null)
			{
				value = (x.cache[28] = Encoding.UTF8.GetString(x.encodedData, 493, 6));
			}
			return value;
		}

		/// <summary>
		/// Slice 499 to 503.
		/// </summary>
		public static string 냴()
		{
			string value;
			if ((value = x.cache[29]) == null)
			{
				value = (x.cache[29] = Encoding.UTF8.GetString(x.encodedData, 499, 5));
			}
			return value;
		}

		/// <summary>
		/// Slice 504 to 529.
		/// </summary>
		public static string 냖()
		{
			string value;
			if ((value = x.cache[30]) == null)
			{
				value = (x.cache[30] = Encoding.UTF8.GetString(x.encodedData, 504, 26));
			}
			return value;
		}

		/// <summary>
		/// A one-byte slice at 530. It holds exactly one character only if that byte is below 0x80
		/// after unscrambling.
		/// </summary>
		public static string 냄()
		{
			string value;
			if ((value = x.cache[31]) == null)
			{
				value = (x.cache[31] = Encoding.UTF8.GetString(x.encodedData, 530, 1));
			}
			return value;
		}

		/// <summary>
		/// Slice 531 to 539.
		/// </summary>
		public static string 냋()
		{
			string value;
			if ((value = x.cache[32]) == null)
			{
				value = (x.cache[32] = Encoding.UTF8.GetString(x.encodedData, 531, 9));
			}
			return value;
		}

		/// <summary>
		/// A one-byte slice at 540.
		/// </summary>
		public static string 낟()
		{
			string value;
			if ((value = x.cache[33]) == null)
			{
				value = (x.cache[33] = Encoding.UTF8.GetString(x.encodedData, 540, 1));
			}
			return value;
		}

		/// <summary>
		/// Slice 541 to 567.
		/// </summary>
		public static string 냆()
		{
			string value;
			if ((value = x.cache[34]) == null)
			{
				value = (x.cache[34] = Encoding.UTF8.GetString(x.encodedData, 541, 27));
			}
			return value;
		}

		/// <summary>
		/// Slice 568 to 587.
		/// </summary>
		public static string 냘()
		{
			string value;
			if ((value = x.cache[35]) == null)
			{
				value = (x.cache[35] = Encoding.UTF8.GetString(x.encodedData, 568, 20));
			}
			return value;
		}

		/// <summary>
		/// Slice 588 to 606.
		/// </summary>
		public static string 날()
		{
			string value;
			if ((value = x.cache[36]) == null)
			{
				value = (x.cache[36] = Encoding.UTF8.GetString(x.encodedData, 588, 19));
			}
			return value;
		}

		/// <summary>
		/// Slice 607 to 635.
		/// </summary>
		public static string 남()
		{
			string value;
			if ((value = x.cache[37]) == null)
			{
				value = (x.cache[37] = Encoding.UTF8.GetString(x.encodedData, 607, 29));
			}
			return value;
		}

		/// <summary>
		/// Slice 636 to 662.
		/// </summary>
		public static string 낺()
		{
			string value;
			if ((value = x.cache[38]) == null)
			{
				value = (x.cache[38] = Encoding.UTF8.GetString(x.encodedData, 636, 27));
			}
			return value;
		}

		/// <summary>
		/// Slice 663 to 699.
		/// </summary>
		public static string 낚()
		{
			string value;
			if ((value = x.cache[39]) == null)
			{
				value = (x.cache[39] = Encoding.UTF8.GetString(x.encodedData, 663, 37));
			}
			return value;
		}

		/// <summary>
		/// Slice 700 to 734.
		/// </summary>
		public static string 냸()
		{
			string value;
			if ((value = x.cache[40]) == null)
			{
				value = (x.cache[40] = Encoding.UTF8.GetString(x.encodedData, 700, 35));
			}
			return value;
		}

		/// <summary>
		/// Slice 735 to 744.
		/// </summary>
		public static string 낸()
		{
			string value;
			if ((value = x.cache[41]) == null)
			{
				value = (x.cache[41] = Encoding.UTF8.GetString(x.encodedData, 735, 10));
			}
			return value;
		}

		/// <summary>
		/// Length 0, so this always returns an empty string and reads no bytes. Start 745 is not
		/// consumed; the next accessor also starts at 745.
		/// </summary>
		public static string 낦()
		{
			string value;
			if ((value = x.cache[42]) == null)
			{
				// The stored empty string is non-null, so later calls take the cached path and do
				// not decode again.
				value = (x.cache[42] = Encoding.UTF8.GetString(x.encodedData, 745, 0));
			}
			return value;
		}

		/// <summary>
		/// Starts at 745, the same offset as the zero-length slot before it. It covers bytes 745 to
		/// 756.
		/// </summary>
		public static string 낽()
		{
			string value;
			if ((value = x.cache[43]) == null)
			{
				value = (x.cache[43] = Encoding.UTF8.GetString(x.encodedData, 745, 12));
			}
			return value;
		}

		/// <summary>
		/// Slice 757 to 774.
		/// </summary>
		public static string 냵()
		{
			string value;
			if ((value = x.cache[44]) == null)
			{
				value = (x.cache[44] = Encoding.UTF8.GetString(x.encodedData, 757, 18));
			}
			return value;
		}

		/// <summary>
		/// Slice 775 to 787.
		/// </summary>
		public static string 냚()
		{
			string value;
			if ((value = x.cache[45]) == null)
			{
				value = (x.cache[45] = Encoding.UTF8.GetString(x.encodedData, 775, 13));
			}
			return value;
		}

		/// <summary>
		/// Slice 788 to 795.
		/// </summary>
		public static string 냇()
		{
			string value;
			if ((value = x.cache[46]) == null)
			{
				value = (x.cache[46] = Encoding.UTF8.GetString(x.encodedData, 788, 8));
			}
			return value;
		}

		/// <summary>
		/// Slice 796 to 799.
		/// </summary>
		public static string 넁()
		{
			string value;
			if ((value = x.cache[47]) == null)
			{
				value = (x.cache[47] = Encoding.UTF8.GetString(x.encodedData, 796, 4));
			}
			return value;
		}

		/// <summary>
		/// Slice 800 to 803.
		/// </summary>
		public static string 넏()
		{
			string value;
			if ((value = x.cache[48]) == null)
			{
				value = (x.cache[48] = Encoding.UTF8.GetString(x.encodedData, 800, 4));
			}
			return value;
		}

		/// <summary>
		/// Slice 804 to 819.
		/// </summary>
		public static string 냧()
		{
			string value;
			if ((value = x.cache[49]) == null)
			{
				value = (x.cache[49] = Encoding.UTF8.GetString(x.encodedData, 804, 16));
			}
			return value;
		}

		/// <summary>
		/// Slice 820 to 830.
		/// </summary>
		public static string 냪()
		{
			string value;
			if ((value = x.cache[50]) == null)
			{
				value = (x.cache[50] = Encoding.UTF8.GetString(x.encodedData, 820, 11));
			}
			return value;
		}

		/// <summary>
		/// At 112 bytes, one of the longest slices, covering 831 to 942.
		/// </summary>
		public static string 냟()
		{
			string value;
			if ((value = x.cache[51]) == null)
			{
				value = (x.cache[51] = Encoding.UTF8.GetString(x.encodedData, 831, 112));
			}
			return value;
		}

		/// <summary>
		/// Slice 943 to 963.
		/// </summary>
		public static string 넑()
		{
			string value;
			if ((value = x.cache[52]) == null)
			{
				value = (x.cache[52] = Encoding.UTF8.GetString(x.encodedData, 943, 21));
			}
			return value;
		}

		/// <summary>
		/// Slice 964 to 984.
		/// </summary>
		public static string 낵()
		{
			string value;
			if ((value = x.cache[53]) == null)
			{
				value = (x.cache[53] = Encoding.UTF8.GetString(x.encodedData, 964, 21));
			}
			return value;
		}

		/// <summary>
		/// Slice 985 to 989.
		/// </summary>
		public static string 났()
		{
			string value;
			if ((value = x.cache[54]) == null)
			{
				value = (x.cache[54] = Encoding.UTF8.GetString(x.encodedData, 985, 5));
			}
			return value;
		}

		/// <summary>
		/// Slice 990 to 1003.
		/// </summary>
		public static string 낡()
		{
			string value;
			if ((value = x.cache[55]) == null)
			{
				value = (x.cache[55] = Encoding.UTF8.GetString(x.encodedData, 990, 14));
			}
			return value;
		}

		/// <summary>
		/// Slice 1004 to 1016.
		/// </summary>
		public static string 낲()
		{
			string value;
			if ((value = x.cache[56]) == null)
			{
				value = (x.cache[56] = Encoding.UTF8.GetString(x.encodedData, 1004, 13));
			}
			return value;
		}

		/// <summary>
		/// Slice 1017 to 1035.
		/// </summary>
		public static string 낕()
		{
			string value;
			if ((value = x.cache[57]) == null)
			{
				value = (x.cache[57] = Encoding.UTF8.GetString(x.encodedData, 1017, 19));
			}
			return value;
		}

		/// <summary>
		/// Slice 1036 to 1039.
		/// </summary>
		public static string 낢()
		{
			string value;
			if ((value = x.cache[58]) == null)
			{
				value = (x.cache[58] = Encoding.UTF8.GetString(x.encodedData, 1036, 4));
			}
			return value;
		}

		/// <summary>
		/// Slice 1040 to 1043.
		/// </summary>
		public static string 낶()
		{
			string value;
			if ((value = x.cache[59]) == null)
			{
				value = (x.cache[59] = Encoding.UTF8.GetString(x.encodedData, 1040, 4));
			}
			return value;
		}

		/// <summary>
		/// Slice 1044 to 1047.
		/// </summary>
		public static string 낾()
		{
			string value;
			if ((value = x.cache[60]) == null)
			{
				value = (x.cache[60] = Encoding.UTF8.GetString(x.encodedData, 1044, 4));
			}
			return value;
		}

		public static string 낓()
		{
			string value;
			if ((value = x.cache[61]) == null)
			{
				value = (x.cache[61] = Encoding.UTF8.GetString(x.encodedData, 1048, 7));
			}
			return value;
		}

		public static string 낻()
		{
			string value;
			if ((value = x.cache[62]) == null)
			{
				value = (x.cache[62] = Encoding.UTF8.GetString(x.encodedData, 1055, 6));
			}
			return value;
		}

		public static string 냐()
		{
			string value;
			if ((value = x.cache[63]) == null)
			{
				value = (x.cache[63] = Encoding.UTF8.GetString(x.encodedData, 1061, 9));
			}
			return value;
		}

		public static string 냝()
		{
			string value;
			if ((value = x.cache[64]) == null)
			{
				value = (x.cache[64] = Encoding.UTF8.GetString(x.encodedData, 1070, 11));
			}
			return value;
		}

		public static string 냜()
		{
			string value;
			if ((value = x.cache[65]) == null)
			{
				value = (x.cache[65] = Encoding.UTF8.GetString(x.encodedData, 1081, 12));
			}
			return value;
		}

		/// <summary>
		/// A one-byte slice at 1093.
		/// </summary>
		public static string 냻()
		{
			string value;
			if ((value = x.cache[66]) == null)
			{
				value = (x.cache[66] = Encoding.UTF8.GetString(x.encodedData, 1093, 1));
			}
			return value;
		}

		public static string 냁()
		{
			string value;
			if ((value = x.cache[67]) == null)
			{
				value = (x.cache[67] = Encoding.UTF8.GetString(x.encodedData, 1094, 26));
			}
			return value;
		}

		public static string 냱()
		{
			string value;
			if ((value = x.cache[68]) == null)
			{
				value = (x.cache[68] = Encoding.UTF8.GetString(x.encodedData, 1120, 4));
			}
			return value;
		}

		public static string 냠()
		{
			string value;
			if ((value = x.cache[69]) == null)
			{
				value = (x.cache[69] = Encoding.UTF8.GetString(x.encodedData, 1124, 3));
			}
			return value;
		}

		public static string 낔()
		{
			string value;
			if ((value = x.cache[70]) == null)
			{
				value = (x.cache[70] = Encoding.UTF8.GetString(x.encodedData, 1127, 12));
			}
			return value;
		}

		public static string 냩()
		{
			string value;
			if ((value = x.cache[71]) == null)
			{
				value = (x.cache[71] = Encoding.UTF8.GetString(x.encodedData, 1139, 20));
			}
			return value;
		}

		public static string 냗()
		{
			string value;
			if ((value = x.cache[72]) == null)
			{
				value = (x.cache[72] = Encoding.UTF8.GetString(x.encodedData, 1159, 15));
			}
			return value;
		}

		public static string 냿()
		{
			string value;
			if ((value = x.cache[73]) == null)
			{
				value = (x.cache[73] = Encoding.UTF8.GetString(x.encodedData, 1174, 17));
			}
			return value;
		}

		public static string 낫()
		{
			string value;
			if ((value = x.cache[74]) == null)
			{
				value = (x.cache[74] = Encoding.UTF8.GetString(x.encodedData, 1191, 21));
			}
			return value;
		}

		public static string 넊()
		{
			string value;
			if ((value = x.cache[75]) == null)
			{
				value = (x.cache[75] = Encoding.UTF8.GetString(x.encodedData, 1212, 3));
			}
			return value;
		}

		public static string 냃()
		{
			string value;
			if ((value = x.cache[76]) == null)
			{
				value = (x.cache[76] = Encoding.UTF8.GetString(x.encodedData, 1215, 3));
			}
			return value;
		}

		public static string 냒()
		{
			string value;
			if ((value = x.cache[77]) == null)
			{
				value = (x.cache[77] = Encoding.UTF8.GetString(x.encodedData, 1218, 3));
			}
			return value;
		}

		public static string 넇()
		{
			string value;
			if ((value = x.cache[78]) == null)
			{
				value = (x.cache[78] = Encoding.UTF8.GetString(x.encodedData, 1221, 19));
			}
			return value;
		}

		public static string 냾()
		{
			string value;
			if ((value = x.cache[79]) == null)
			{
				value = (x.cache[79] = Encoding.UTF8.GetString(x.encodedData, 1240, 20));
			}
			return value;
		}

		public static string 낖()
		{
			string value;
			if ((value = x.cache[80]) == null)
			{
				value = (x.cache[80] = Encoding.UTF8.GetString(x.encodedData, 1260, 7));
			}
			return value;
		}

		public static string 넃()
		{
			string value;
			if ((value = x.cache[81]) == null)
			{
				value = (x.cache[81] = Encoding.UTF8.GetString(x.encodedData, 1267, 7));
			}
			return value;
		}

		public static string 냔()
		{
			string value;
			if ((value = x.cache[82]) == null)
			{
				value = (x.cache[82] = Encoding.UTF8.GetString(x.encodedData, 1274, 7));
			}
			return value;
		}

		public static string 냦()
		{
			string value;
			if ((value = x.cache[83]) == null)
			{
				value = (x.cache[83] = Encoding.UTF8.GetString(x.encodedData, 1281, 7));
			}
			return value;
		}

		public static string 냳()
		{
			string value;
			if ((value = x.cache[84]) == null)
			{
				value = (x.cache[84] = Encoding.UTF8.GetString(x.encodedData, 1288, 17));
			}
			return value;
		}

		public static string 넋()
		{
			string value;
			if ((value = x.cache[85]) == null)
			{
				value = (x.cache[85] = Encoding.UTF8.GetString(x.encodedData, 1305, 17));
			}
			return value;
		}

		public static string 냍()
		{
			string value;
			if ((value = x.cache[86]) == null)
			{
				value = (x.cache[86] = Encoding.UTF8.GetString(x.encodedData, 1322, 14));
			}
			return value;
		}

		public static string 냉()
		{
			string value;
			if ((value = x.cache[87]) == null)
			{
				value = (x.cache[87] = Encoding.UTF8.GetString(x.encodedData, 1336, 12));
			}
			return value;
		}

		public static string 냰()
		{
			string value;
			if ((value = x.cache[88]) == null)
			{
				value = (x.cache[88] = Encoding.UTF8.GetString(x.encodedData, 1348, 12));
			}
			return value;
		}

		public static string 넆()
		{
			string value;
			if ((value = x.cache[89]) == null)
			{
				value = (x.cache[89] = Encoding.UTF8.GetString(x.encodedData, 1360, 11));
			}
			return value;
		}

		public static string 냨()
		{
			string value;
			if ((value = x.cache[90]) == null)
			{
				value = (x.cache[90] = Encoding.UTF8.GetString(x.encodedData, 1371, 19));
			}
			return value;
		}

		public static string 냺()
		{
			string value;
			if ((value = x.cache[91]) == null)
			{
				value = (x.cache[91] = Encoding.UTF8.GetString(x.encodedData, 1390, 18));
			}
			return value;
		}

		public static string 낳()
		{
			string value;
			if ((value = x.cache[92]) == null)
			{
				value = (x.cache[92] = Encoding.UTF8.GetString(x.encodedData, 1408, 4));
			}
			return value;
		}

		public static string 냈()
		{
			string value;
			if ((value = x.cache[93]) == null)
			{
				value = (x.cache[93] = Encoding.UTF8.GetString(x.encodedData, 1412, 20));
			}
			return value;
		}

		public static string 낛()
		{
			string value;
			if ((value = x.cache[94]) == null)
			{
				value = (x.cache[94] = Encoding.UTF8.GetString(x.encodedData, 1432, 30));
			}
			return value;
		}

		public static string 냫()
		{
			string value;
			if ((value = x.cache[95]) == null)
			{
				value = (x.cache[95] = Encoding.UTF8.GetString(x.encodedData, 1462, 4));
			}
			return value;
		}

		public static string 넀()
		{
			string value;
			if ((value = x.cache[96]) == null)
			{
				value = (x.cache[96] = Encoding.UTF8.GetString(x.encodedData, 1466, 7));
			}
			return value;
		}

		public static string 냹()
		{
			string value;
			if ((value = x.cache[97]) == null)
			{
				value = (x.cache[97] = Encoding.UTF8.GetString(x.encodedData, 1473, 8));
			}
			return value;
		}

		public static string 넉()
		{
			string value;
			if ((value = x.cache[98]) == null)
			{
				value = (x.cache[98] = Encoding.UTF8.GetString(x.encodedData, 1481, 11));
			}
			return value;
		}

		public static string 낥()
		{
			string value;
			if ((value = x.cache[99]) == null)
			{
				value = (x.cache[99] = Encoding.UTF8.GetString(x.encodedData, 1492, 21));
			}
			return value;
		}

		public static string 낼()
		{
			string value;
			if ((value = x.cache[100]) == null)
			{
				value = (x.cache[100] = Encoding.UTF8.GetString(x.encodedData, 1513, 19));
			}
			return value;
		}

		public static string 냥()
		{
			string value;
			if ((value = x.cache[101]) == null)
			{
				value = (x.cache[101] = Encoding.UTF8.GetString(x.encodedData, 1532, 9));
			}
			return value;
		}

		public static string 냽()
		{
			string value;
			if ((value = x.cache[102]) == null)
			{
				value = (x.cache[102] = Encoding.UTF8.GetString(x.encodedData, 1541, 19));
			}
			return value;
		}

		public static string 낝()
		{
			string value;
			if ((value = x.cache[103]) == null)
			{
				value = (x.cache[103] = Encoding.UTF8.GetString(x.encodedData, 1560, 22));
			}
			return value;
		}

		public static string 낹()
		{
			string value;
			if ((value = x.cache[104]) == null)
			{
				value = (x.cache[104] = Encoding.UTF8.GetString(x.encodedData, 1582, 10));
			}
			return value;
		}

		/// <summary>
		/// A one-byte slice at 1592. The next accessor takes 1593, also one byte.
		/// </summary>
		public static string 내()
		{
			string value;
			if ((value = x.cache[105]) == null)
			{
				value = (x.cache[105] = Encoding.UTF8.GetString(x.encodedData, 1592, 1));
			}
			return value;
		}

		public static string 낯()
		{
			string value;
			if ((value = x.cache[106]) == null)
			{
				value = (x.cache[106] = Encoding.UTF8.GetString(x.encodedData, 1593, 1));
			}
			return value;
		}

		public static string 낪()
		{
			string value;
			if ((value = x.cache[107]) == null)
			{
				value = (x.cache[107] = Encoding.UTF8.GetString(x.encodedData, 1594, 5));
			}
			return value;
		}

		public static string 낱()
		{
			string value;
			if ((value = x.cache[108]) == null)
			{
				value = (x.cache[108] = Encoding.UTF8.GetString(x.encodedData, 1599, 6));
			}
			return value;
		}

		public static string 냓()
		{
			string value;
			if ((value = x.cache[109]) == null)
			{
				value = (x.cache[109] = Encoding.UTF8.GetString(x.encodedData, 1605, 13));
			}
			return value;
		}

		/// <summary>
		/// A two-byte slice at 1618 to 1619. It may decode to one or two characters, depending on
		/// the unscrambled bytes.
		/// </summary>
		public static string 냷()
		{
			string value;
			if ((value = x.cache[110]) == null)
			{
				value = (x.cache[110] = Encoding.UTF8.GetString(x.encodedData, 1618, 2));
			}
			return value;
		}

		public static string 냌()
		{
			string value;
			if ((value = x.cache[111]) == null)
			{
				value = (x.cache[111] = Encoding.UTF8.GetString(x.encodedData, 1620, 7));
			}
			return value;
		}

		/// <summary>
		/// One-byte slices at 1627 and, in the next accessor, 1628.
		/// </summary>
		public static string 냊()
		{
			string value;
			if ((value = x.cache[112]) == null)
			{
				value = (x.cache[112] = Encoding.UTF8.GetString(x.encodedData, 1627, 1));
			}
			return value;
		}

		public static string 냛()
		{
			string value;
			if ((value = x.cache[113]) == null)
			{
				value = (x.cache[113] = Encoding.UTF8.GetString(x.encodedData, 1628, 1));
			}
			return value;
		}

		public static string 낧()
		{
			string value;
			if ((value = x.cache[114]) == null)
			{
				value = (x.cache[114] = Encoding.UTF8.GetString(x.encodedData, 1629, 7));
			}
			return value;
		}

		/// <summary>
		/// The longest slice, 123 bytes, covering 1636 to 1758.
		/// </summary>
		public static string 냲()
		{
			string value;
			if ((value = x.cache[115]) == null)
			{
				value = (x.cache[115] = Encoding.UTF8.GetString(x.encodedData, 1636, 123));
			}
			return value;
		}

		public static string 넂()
		{
			string value;
			if ((value = x.cache[116]) == null)
			{
				value = (x.cache[116] = Encoding.UTF8.GetString(x.encodedData, 1759, 9));
			}
			return value;
		}

		public static string 냏()
		{
			string value;
			if ((value = x.cache[117]) == null)
			{
				value = (x.cache[117] = Encoding.UTF8.GetString(x.encodedData, 1768, 11));
			}
			return value;
		}

		public static string 널()
		{
			string value;
			if ((value = x.cache[118]) == null)
			{
				value = (x.cache[118] = Encoding.UTF8.GetString(x.encodedData, 1779, 5));
			}
			return value;
		}

		public static string 냢()
		{
			string value;
			if ((value = x.cache[119]) == null)
			{
				value = (x.cache[119] = Encoding.UTF8.GetString(x.encodedData, 1784, 8));
			}
			return value;
		}

		public static string 냙()
		{
			string value;
			if ((value = x.cache[120]) == null)
			{
				value = (x.cache[120] = Encoding.UTF8.GetString(x.encodedData, 1792, 25));
			}
			return value;
		}

		/// <summary>
		/// A one-byte slice at 1817.
		/// </summary>
		public static string 넅()
		{
			string value;
			if ((value = x.cache[121]) == null)
			{
				value = (x.cache[121] = Encoding.UTF8.GetString(x.encodedData, 1817, 1));
			}
			return value;
		}

		public static string 냑()
		{
			string value;
			if ((value = x.cache[122]) == null)
			{
				value = (x.cache[122] = Encoding.UTF8.GetString(x.encodedData, 1818, 4));
			}
			return value;
		}

		public static string 나()
		{
			string value;
			if ((value = x.cache[123]) == null)
			{
				value = (x.cache[123] = Encoding.UTF8.GetString(x.encodedData, 1822, 23));
			}
			return value;
		}

		public static string 넍()
		{
			string value;
			if ((value = x.cache[124]) == null)
			{
				value = (x.cache[124] = Encoding.UTF8.GetString(x.encodedData, 1845, 4));
			}
			return value;
		}

		public static string 냅()
		{
			string value;
			if ((value = x.cache[125]) == null)
			{
				value = (x.cache[125] = Encoding.UTF8.GetString(x.encodedData, 1849, 4));
			}
			return value;
		}

		/// <summary>
		/// Slice 1853 to 1892. The next accessor also has length 40 and starts right after, at
		/// 1893.
		/// </summary>
		public static string 낞()
		{
			string value;
			if ((value = x.cache[126]) == null)
			{
				value = (x.cache[126] = Encoding.UTF8.GetString(x.encodedData, 1853, 40));
			}
			return value;
		}

		public static string 낮()
		{
			string value;
			if ((value = x.cache[127]) == null)
			{
				value = (x.cache[127] = Encoding.UTF8.GetString(x.encodedData, 1893, 40));
			}
			return value;
		}

		/// <summary>
		/// Names from here on are two-part. Each name maps to its cache index and slice only
		/// through the code below, so renaming a method does not move its data.
		/// </summary>
		public static string 낒낿()
		{
			string value;
			if ((value = x.cache[128]) == null)
			{
				value = (x.cache[128] = Encoding.UTF8.GetString(x.encodedData, 1933, 23));
			}
			return value;
		}

		public static string 낒낒()
		{
			string value;
			if ((value = x.cache[129]) == null)
			{
				value = (x.cache[129] = Encoding.UTF8.GetString(x.encodedData, 1956, 12));
			}
			return value;
		}

		public static string 낒낭()
		{
			string value;
			if ((value = x.cache[130]) == null)
			{
				value = (x.cache[130] = Encoding.UTF8.GetString(x.encodedData, 1968, 12));
			}
			return value;
		}

		public static string 낒넌()
		{
			string value;
			if ((value = x.cache[131]) == null)
			{
				value = (x.cache[131] = Encoding.UTF8.GetString(x.encodedData, 1980, 7));
			}
			return value;
		}

		public static string 낒냶()
		{
			string value;
			if ((value = x.cache[132]) == null)
			{
				value = (x.cache[132] = Encoding.UTF8.GetString(x.encodedData, 1987, 10));
			}
			return value;
		}

		public static string 낒냎()
		{
			string value;
			if ((value = x.cache[133]) == null)
			{
				value = (x.cache[133] = Encoding.UTF8.GetString(x.encodedData, 1997, 11));
			}
			return value;
		}

		public static string 낒낰()
		{
			string value;
			if ((value = x.cache[134]) == null)
			{
				value = (x.cache[134] = Encoding.UTF8.GetString(x.encodedData, 2008, 10));
			}
			return value;
		}

		public static string 낒낣()
		{
			string value;
			if ((value = x.cache[135]) == null)
			{
				value = (x.cache[135] = Encoding.UTF8.GetString(x.encodedData, 2018, 15));
			}
			return value;
		}

		public static string 낒냯()
		{
			string value;
			if ((value = x.cache[136]) == null)
			{
				value = (x.cache[136] = Encoding.UTF8.GetString(x.encodedData, 2033, 18));
			}
			return value;
		}

		public static string 낒냬()
		{
			string value;
			if ((value = x.cache[137]) == null)
			{
				value = (x.cache[137] = Encoding.UTF8.GetString(x.encodedData, 2051, 17));
			}
			return value;
		}

		public static string 낒납()
		{
			string value;
			if ((value = x.cache[138]) == null)
			{
				value = (x.cache[138] = Encoding.UTF8.GetString(x.encodedData, 2068, 17));
			}
			return value;
		}

		public static string 낒낷()
		{
			string value;
			if ((value = x.cache[139]) == null)
			{
				value = (x.cache[139] = Encoding.UTF8.GetString(x.encodedData, 2085, 8));
			}
			return value;
		}

		public static string 낒냂()
		{
			string value;
			if ((value = x.cache[140]) == null)
			{
				value = (x.cache[140] = Encoding.UTF8.GetString(x.encodedData, 2093, 8));
			}
			return value;
		}

		public static string 낒낤()
		{
			string value;
			if ((value = x.cache[141]) == null)
			{
				value = (x.cache[141] = Encoding.UTF8.GetString(x.encodedData, 2101, 16));
			}
			return value;
		}

		public static string 낒냭()
		{
			string value;
			if ((value = x.cache[142]) == null)
			{
				value = (x.cache[142] = Encoding.UTF8.GetString(x.encodedData, 2117, 20));
			}
			return value;
		}

		public static string 낒너()
		{
			string value;
			if ((value = x.cache[143]) == null)
			{
				value = (x.cache[143] = Encoding.UTF8.GetString(x.encodedData, 2137, 28));
			}
			return value;
		}

		public static string 낒난()
		{
			string value;
			if ((value = x.cache[144]) == null)
			{
				value = (x.cache[144] = Encoding.UTF8.GetString(x.encodedData, 2165, 22));
			}
			return value;
		}

		public static string 낒냣()
		{
			string value;
			if ((value = x.cache[145]) == null)
			{
				value = (x.cache[145] = Encoding.UTF8.GetString(x.encodedData, 2187, 32));
			}
			return value;
		}

		/// <summary>
		/// Slice 2219 to 2273, 55 bytes.
		/// </summary>
		public static string 낒넎()
		{
			string value;
			if ((value = x.cache[146]) == null)
			{
				value = (x.cache[146] = Encoding.UTF8.GetString(x.encodedData, 2219, 55));
			}
			return value;
		}

		public static string 낒냤()
		{
			string value;
			if ((value = x.cache[147]) == null)
			{
				value = (x.cache[147] = Encoding.UTF8.GetString(x.encodedData, 2274, 4));
			}
			return value;
		}

		public static string 낒냡()
		{
			string value;
			if ((value = x.cache[148]) == null)
			{
				value = (x.cache[148] = Encoding.UTF8.GetString(x.encodedData, 2278, 27));
			}
			return value;
		}

		public static string 낒낙()
		{
			string value;
			if ((value = x.cache[149]) == null)
			{
				value = (x.cache[149] = Encoding.UTF8.GetString(x.encodedData, 2305, 14));
			}
			return value;
		}

		public static string 낒낗()
		{
			string value;
			if ((value = x.cache[150]) == null)
			{
				value = (x.cache[150] = Encoding.UTF8.GetString(x.encodedData, 2319, 29));
			}
			return value;
		}

		public static string 낒냕()
		{
			string value;
			if ((value = x.cache[151]) == null)
			{
				value = (x.cache[151] = Encoding.UTF8.GetString(x.encodedData, 2348, 4));
			}
			return value;
		}

		public static string 낒냀()
		{
			string value;
			if ((value = x.cache[152]) == null)
			{
				value = (x.cache[152] = Encoding.UTF8.GetString(x.encodedData, 2352, 3));
			}
			return value;
		}

		public static string 낒냞()
		{
			string value;
			if ((value = x.cache[153]) == null)
			{
				value = (x.cache[153] = Encoding.UTF8.GetString(x.encodedData, 2355, 3));
			}
			return value;
		}

		public static string 낒냼()
		{
			string value;
			if ((value = x.cache[154]) == null)
			{
				value = (x.cache[154] = Encoding.UTF8.GetString(x.encodedData, 2358, 5));
			}
			return value;
		}

		public static string 낒넄()
		{
			string value;
			if ((value = x.cache[155]) == null)
			{
				value = (x.cache[155] = Encoding.UTF8.GetString(x.encodedData, 2363, 8));
			}
			return value;
		}

		public static string 낒냮()
		{
			string value;
			if ((value = x.cache[156]) == null)
			{
				value = (x.cache[156] = Encoding.UTF8.GetString(x.encodedData, 2371, 11));
			}
			return value;
		}

		public static string 낒냴()
		{
			string value;
			if ((value = x.cache[157]) == null)
			{
				value = (x.cache[157] = Encoding.UTF8.GetString(x.encodedData, 2382, 10));
			}
			return value;
		}

		public static string 낒냖()
		{
			string value;
			if ((value = x.cache[158]) == null)
			{
				value = (x.cache[158] = Encoding.UTF8.GetString(x.encodedData, 2392, 17));
			}
			return value;
		}

		public static string 낒냄()
		{
			string value;
			if ((value = x.cache[159]) == null)
			{
				value = (x.cache[159] = Encoding.UTF8.GetString(x.encodedData, 2409, 14));
			}
			return value;
		}

		public static string 낒냋()
		{
			string value;
			if ((value = x.cache[160]) == null)
			{
				value = (x.cache[160] = Encoding.UTF8.GetString(x.encodedData, 2423, 14));
			}
			return value;
		}

		public static string 낒낟()
		{
			string value;
			if ((value = x.cache[161]) == null)
			{
				value = (x.cache[161] = Encoding.UTF8.GetString(x.encodedData, 2437, 22));
			}
			return value;
		}

		public static string 낒냆()
		{
			string value;
			if ((value = x.cache[162]) == null)
			{
				value = (x.cache[162] = Encoding.UTF8.GetString(x.encodedData, 2459, 6));
			}
			return value;
		}

		public static string 낒냘()
		{
			string value;
			if ((value = x.cache[163]) == null)
			{
				value = (x.cache[163] = Encoding.UTF8.GetString(x.encodedData, 2465, 20));
			}
			return value;
		}

		public static string 낒날()
		{
			string value;
			if ((value = x.cache[164]) == null)
			{
				value = (x.cache[164] = Encoding.UTF8.GetString(x.encodedData, 2485, 9));
			}
			return value;
		}

		public static string 낒남()
		{
			string value;
			if ((value = x.cache[165]) == null)
			{
				value = (x.cache[165] = Encoding.UTF8.GetString(x.encodedData, 2494, 19));
			}
			return value;
		}

		public static string 낒낺()
		{
			string value;
			if ((value = x.cache[166]) == null)
			{
				value = (x.cache[166] = Encoding.UTF8.GetString(x.encodedData, 2513, 4));
			}
			return value;
		}

		public static string 낒낚()
		{
			string value;
			if ((value = x.cache[167]) == null)
			{
				value = (x.cache[167] = Encoding.UTF8.GetString(x.encodedData, 2517, 2));
			}
			return value;
		}

		public static string 낒냸()
		{
			string value;
			if ((value = x.cache[168]) == null)
			{
				value = (x.cache[168] = Encoding.UTF8.GetString(x.encodedData, 2519, 9));
			}
			return value;
		}

		public static string 낒낸()
		{
			string value;
			if ((value = x.cache[169]) == null)
			{
				value = (x.cache[169] = Encoding.UTF8.GetString(x.encodedData, 2528, 10));
			}
			return value;
		}

		/// <summary>
		/// Slice 2538 to 2651, 114 bytes.
		/// </summary>
		public static string 낒낦()
		{
			string value;
			if ((value = x.cache[170]) == null)
			{
				value = (x.cache[170] = Encoding.UTF8.GetString(x.encodedData, 2538, 114));
			}
			return value;
		}

		public static string 낒낽()
		{
			string value;
			if ((value = x.cache[171]) == null)
			{
				value = (x.cache[171] = Encoding.UTF8.GetString(x.encodedData, 2652, 15));
			}
			return value;
		}

		public static string 낒냵()
		{
			string value;
			if ((value = x.cache[172]) == null)
			{
				value = (x.cache[172] = Encoding.UTF8.GetString(x.encodedData, 2667, 16));
			}
			return value;
		}

		public static string 낒냚()
		{
			string value;
			if ((value = x.cache[173]) == null)
			{
				value = (x.cache[173] = Encoding.UTF8.GetString(x.encodedData, 2683, 36));
			}
			return value;
		}

		public static string 낒냇()
		{
			string value;
			if ((value = x.cache[174]) == null)
			{
				value = (x.cache[174] = Encoding.UTF8.GetString(x.encodedData, 2719, 34));
			}
			return value;
		}

		public static string 낒넁()
		{
			string value;
			if ((value = x.cache[175]) == null)
			{
				value = (x.cache[175] = Encoding.UTF8.GetString(x.encodedData, 2753, 40));
			}
			return value;
		}

		/// <summary>
		/// Slice 2793 to 2840, 48 bytes.
		/// </summary>
		public static string 낒넏()
		{
			string value;
			if ((value = x.cache[176]) == null)
			{
				value = (x.cache[176] = Encoding.UTF8.GetString(x.encodedData, 2793, 48));
			}
			return value;
		}

		public static string 낒냧()
		{
			string value;
			if ((value = x.cache[177]) == null)
			{
				value = (x.cache[177] = Encoding.UTF8.GetString(x.encodedData, 2841, 2));
			}
			return value;
		}

		public static string 낒냪()
		{
			string value;
			if ((value = x.cache[178]) == null)
			{
				value = (x.cache[178] = Encoding.UTF8.GetString(x.encodedData, 2843, 7));
			}
			return value;
		}

		public static string 낒냟()
		{
			string value;
			if ((value = x.cache[179]) == null)
			{
				value = (x.cache[179] = Encoding.UTF8.GetString(x.encodedData, 2850, 6));
			}
			return value;
		}

		public static string 낒넑()
		{
			string value;
			if ((value = x.cache[180]) == null)
			{
				value = (x.cache[180] = Encoding.UTF8.GetString(x.encodedData, 2856, 6));
			}
			return value;
		}

		public static string 낒낵()
		{
			string value;
			if ((value = x.cache[181]) == null)
			{
				value = (x.cache[181] = Encoding.UTF8.GetString(x.encodedData, 2862, 7));
			}
			return value;
		}

		public static string 낒났()
		{
			string value;
			if ((value = x.cache[182]) == null)
			{
				value = (x.cache[182] = Encoding.UTF8.GetString(x.encodedData, 2869, 10));
			}
			return value;
		}

		public static string 낒낡()
		{
			string value;
			if ((value = x.cache[183]) == null)
			{
				value = (x.cache[183] = Encoding.UTF8.GetString(x.encodedData, 2879, 11));
			}
			return value;
		}

		public static string 낒낲()
		{
			string value;
			if ((value = x.cache[184]) == null)
			{
				value = (x.cache[184] = Encoding.UTF8.GetString(x.encodedData, 2890, 7));
			}
			return value;
		}

		public static string 낒낕()
		{
			string value;
			if ((value = x.cache[185]) == null)
			{
				value = (x.cache[185] = Encoding.UTF8.GetString(x.encodedData, 2897, 7));
			}
			return value;
		}

		public static string 낒낢()
		{
			string value;
			if ((value = x.cache[186]) == null)
			{
				value = (x.cache[186] = Encoding.UTF8.GetString(x.encodedData, 2904, 8));
			}
			return value;
		}

		public static string 낒낶()
		{
			string value;
			if ((value = x.cache[187]) == null)
			{
				value = (x.cache[187] = Encoding.UTF8.GetString(x.encodedData, 2912, 14));
			}
			return value;
		}

		public static string 낒낾()
		{
			string value;
			if ((value = x.cache[188]) == null)
			{
				value = (x.cache[188] = Encoding.UTF8.GetString(x.encodedData, 2926, 5));
			}
			return value;
		}

		public static string 낒낓()
		{
			string value;
			if ((value = x.cache[189]) == null)
			{
				value = (x.cache[189] = Encoding.UTF8.GetString(x.encodedData, 2931, 3));
			}
			return value;
		}

		public static string 낒낻()
		{
			string value;
			if ((value = x.cache[190]) == null)
			{
				value = (x.cache[190] = Encoding.UTF8.GetString(x.encodedData, 2934, 8));
			}
			return value;
		}

		public static string 낒냐()
		{
			string value;
			if ((value = x.cache[191]) == null)
			{
				value = (x.cache[191] = Encoding.UTF8.GetString(x.encodedData, 2942, 16));
			}
			return value;
		}

		public static string 낒냝()
		{
			string value;
			if ((value = x.cache[192]) == null)
			{
				value = (x.cache[192] = Encoding.UTF8.GetString(x.encodedData, 2958, 10));
			}
			return value;
		}

		public static string 낒냜()
		{
			string value;
			if ((value = x.cache[193]) == null)
			{
				value = (x.cache[193] = Encoding.UTF8.GetString(x.encodedData, 2968, 6));
			}
			return value;
		}

		public static string 낒냻()
		{
			string value;
			if ((value = x.cache[194]) == null)
			{
				value = (x.cache[194] = Encoding.UTF8.GetString(x.encodedData, 2974, 5));
			}
			return value;
		}

		public static string 낒냁()
		{
			string value;
			if ((value = x.cache[195]) == null)
			{
				value = (x.cache[195] = Encoding.UTF8.GetString(x.encodedData, 2979, 3));
			}
			return value;
		}

		public static string 낒냱()
		{
			string value;
			if ((value = x.cache[196]) == null)
			{
				value = (x.cache[196] = Encoding.UTF8.GetString(x.encodedData, 2982, 7));
			}
			return value;
		}

		public static string 낒냠()
		{
			string value;
			if ((value = x.cache[197]) == null)
			{
				value = (x.cache[197] = Encoding.UTF8.GetString(x.encodedData, 2989, 12));
			}
			return value;
		}

		public static string 낒낔()
		{
			string value;
			if ((value = x.cache[198]) == null)
			{
				value = (x.cache[198] = Encoding.UTF8.GetString(x.encodedData, 3001, 13));
			}
			return value;
		}

		public static string 낒냩()
		{
			string value;
			if ((value = x.cache[199]) == null)
			{
				value = (x.cache[199] = Encoding.UTF8.GetString(x.encodedData, 3014, 10));
			}
			return value;
		}

		public static string 낒냗()
		{
			string value;
			if ((value = x.cache[200]) == null)
			{
				value = (x.cache[200] = Encoding.UTF8.GetString(x.encodedData, 3024, 10));
			}
			return value;
		}

		public static string 낒냿()
		{
			string value;
			if ((value = x.cache[201]) == null)
			{
				value = (x.cache[201] = Encoding.UTF8.GetString(x.encodedData, 3034, 10));
			}
			return value;
		}

		public static string 낒낫()
		{
			string value;
			if ((value = x.cache[202]) == null)
			{
				value = (x.cache[202] = Encoding.UTF8.GetString(x.encodedData, 3044, 9));
			}
			return value;
		}

		public static string 낒넊()
		{
			string value;
			if ((value = x.cache[203]) == null)
			{
				value = (x.cache[203] = Encoding.UTF8.GetString(x.encodedData, 3053, 37));
			}
			return value;
		}

		public static string 낒냃()
		{
			string value;
			if ((value = x.cache[204]) == null)
			{
				value = (x.cache[204] = Encoding.UTF8.GetString(x.encodedData, 3090, 13));
			}
			return value;
		}

		public static string 낒냒()
		{
			string value;
			if ((value = x.cache[205]) == null)
			{
				value = (x.cache[205] = Encoding.UTF8.GetString(x.encodedData, 3103, 10));
			}
			return value;
		}

		public static string 낒넇()
		{
			string value;
			if ((value = x.cache[206]) == null)
			{
				value = (x.cache[206] = Encoding.UTF8.GetString(x.encodedData, 3113, 33));
			}
			return value;
		}

		public static string 낒냾()
		{
			string value;
			if ((value = x.cache[207]) == null)
			{
				value = (x.cache[207] = Encoding.UTF8.GetString(x.encodedData, 3146, 18));
			}
			return value;
		}

		public static string 낒낖()
		{
			string value;
			if ((value = x.cache[208]) == null)
			{
				value = (x.cache[208] = Encoding.UTF8.GetString(x.encodedData, 3164, 25));
			}
			return value;
		}

		public static string 낒넃()
		{
			string value;
			if ((value = x.cache[209]) == null)
			{
				value = (x.cache[209] = Encoding.UTF8.GetString(x.encodedData, 3189, 4));
			}
			return value;
		}

		public static string 낒냔()
		{
			string value;
			if ((value = x.cache[210]) == null)
			{
				value = (x.cache[210] = Encoding.UTF8.GetString(x.encodedData, 3193, 11));
			}
			return value;
		}

		public static string 낒냦()
		{
			string value;
			if ((value = x.cache[211]) == null)
			{
				value = (x.cache[211] = Encoding.UTF8.GetString(x.encodedData, 3204, 9));
			}
			return value;
		}

		/// <summary>
		/// One-byte slices at 3213 and, in the next accessor, 3214.
		/// </summary>
		public static string 낒냳()
		{
			string value;
			if ((value = x.cache[212]) == null)
			{
				value = (x.cache[212] = Encoding.UTF8.GetString(x.encodedData, 3213, 1));
			}
			return value;
		}

		public static string 낒넋()
		{
			string value;
			if ((value = x.cache[213]) == null)
			{
				value = (x.cache[213] = Encoding.UTF8.GetString(x.encodedData, 3214, 1));
			}
			return value;
		}

		public static string 낒냍()
		{
			string value;
			if ((value = x.cache[214]) == null)
			{
				value = (x.cache[214] = Encoding.UTF8.GetString(x.encodedData, 3215, 6));
			}
			return value;
		}

		public static string 낒냉()
		{
			string value;
			if ((value = x.cache[215]) == null)
			{
				value = (x.cache[215] = Encoding.UTF8.GetString(x.encodedData, 3221, 6));
			}
			return value;
		}

		public static string 낒냰()
		{
			string value;
			if ((value = x.cache[216]) == null)
			{
				value = (x.cache[216] = Encoding.UTF8.GetString(x.encodedData, 3227, 9));
			}
			return value;
		}

		public static string 낒넆()
		{
			string value;
			if ((value = x.cache[217]) == null)
			{
				value = (x.cache[217] = Encoding.UTF8.GetString(x.encodedData, 3236, 14));
			}
			return value;
		}

		public static string 낒냨()
		{
			string value;
			if ((value = x.cache[218]) == null)
			{
				value = (x.cache[218] = Encoding.UTF8.GetString(x.encodedData, 3250, 7));
			}
			return value;
		}

		public static string 낒냺()
		{
			string value;
			if ((value = x.cache[219]) == null)
			{
				value = (x.cache[219] = Encoding.UTF8.GetString(x.encodedData, 3257, 3));
			}
			return value;
		}

		public static string 낒낳()
		{
			string value;
			if ((value = x.cache[220]) == null)
			{
				value = (x.cache[220] = Encoding.UTF8.GetString(x.encodedData, 3260, 19));
			}
			return value;
		}

		public static string 낒냈()
		{
			string value;
			if ((value = x.cache[221]) == null)
			{
				value = (x.cache[221] = Encoding.UTF8.GetString(x.encodedData, 3279, 3));
			}
			return value;
		}

		public static string 낒낛()
		{
			string value;
			if ((value = x.cache[222]) == null)
			{
				value = (x.cache[222] = Encoding.UTF8.GetString(x.encodedData, 3282, 7));
			}
			return value;
		}

		public static string 낒냫()
		{
			string value;
			if ((value = x.cache[223]) == null)
			{
				value = (x.cache[223] = Encoding.UTF8.GetString(x.encodedData, 3289, 7));
			}
			return value;
		}

		public static string 낒넀()
		{
			string value;
			if ((value = x.cache[224]) == null)
			{
				value = (x.cache[224] = Encoding.UTF8.GetString(x.encodedData, 3296, 11));
			}
			return value;
		}

		public static string 낒냹()
		{
			string value;
			if ((value = x.cache[225]) == null)
			{
				value = (x.cache[225] = Encoding.UTF8.GetString(x.encodedData, 3307, 14));
			}
			return value;
		}

		public static string 낒넉()
		{
			string value;
			if ((value = x.cache[226]) == null)
			{
				value = (x.cache[226] = Encoding.UTF8.GetString(x.encodedData, 3321, 14));
			}
			return value;
		}

		public static string 낒낥()
		{
			string value;
			if ((value = x.cache[227]) == null)
			{
				value = (x.cache[227] = Encoding.UTF8.GetString(x.encodedData, 3335, 19));
			}
			return value;
		}

		public static string 낒낼()
		{
			string value;
			if ((value = x.cache[228]) == null)
			{
				value = (x.cache[228] = Encoding.UTF8.GetString(x.encodedData, 3354, 8));
			}
			return value;
		}

		public static string 낒냥()
		{
			string value;
			if ((value = x.cache[229]) == null)
			{
				value = (x.cache[229] = Encoding.UTF8.GetString(x.encodedData, 3362, 5));
			}
			return value;
		}

		public static string 낒냽()
		{
			string value;
			if ((value = x.cache[230]) == null)
			{
				value = (x.cache[230] = Encoding.UTF8.GetString(x.encodedData, 3367, 16));
			}
			return value;
		}

		public static string 낒낝()
		{
			string value;
			if ((value = x.cache[231]) == null)
			{
				value = (x.cache[231] = Encoding.UTF8.GetString(x.encodedData, 3383, 8));
			}
			return value;
		}

		public static string 낒낹()
		{
			string value;
			if ((value = x.cache[232]) == null)
			{
				value = (x.cache[232] = Encoding.UTF8.GetString(x.encodedData, 3391, 19));
			}
			return value;
		}

		public static string 낒내()
		{
			string value;
			if ((value = x.cache[233]) == null)
			{
				value = (x.cache[233] = Encoding.UTF8.GetString(x.encodedData, 3410, 7));
			}
			return value;
		}

		public static string 낒낯()
		{
			string value;
			if ((value = x.cache[234]) == null)
			{
				value = (x.cache[234] = Encoding.UTF8.GetString(x.encodedData, 3417, 10));
			}
			return value;
		}

		public static string 낒낪()
		{
			string value;
			if ((value = x.cache[235]) == null)
			{
				value = (x.cache[235] = Encoding.UTF8.GetString(x.encodedData, 3427, 4));
			}
			return value;
		}

		public static string 낒낱()
		{
			string value;
			if ((value = x.cache[236]) == null)
			{
				value = (x.cache[236] = Encoding.UTF8.GetString(x.encodedData, 3431, 11));
			}
			return value;
		}

		public static string 낒냓()
		{
			string value;
			if ((value = x.cache[237]) == null)
			{
				value = (x.cache[237] = Encoding.UTF8.GetString(x.encodedData, 3442, 10));
			}
			return value;
		}

		public static string 낒냷()
		{
			string value;
			if ((value = x.cache[238]) == null)
			{
				value = (x.cache[238] = Encoding.UTF8.GetString(x.encodedData, 3452, 15));
			}
			return value;
		}

		public static string 낒냌()
		{
			string value;
			if ((value = x.cache[239]) == null)
			{
				value = (x.cache[239] = Encoding.UTF8.GetString(x.encodedData, 3467, 13));
			}
			return value;
		}

		public static string 낒냊()
		{
			string value;
			if ((value = x.cache[240]) == null)
			{
				value = (x.cache[240] = Encoding.UTF8.GetString(x.encodedData, 3480, 10));
			}
			return value;
		}

		public static string 낒냛()
		{
			string value;
			if ((value = x.cache[241]) == null)
			{
				value = (x.cache[241] = Encoding.UTF8.GetString(x.encodedData, 3490, 4));
			}
			return value;
		}

		public static string 낒낧()
		{
			string value;
			if ((value = x.cache[242]) == null)
			{
				value = (x.cache[242] = Encoding.UTF8.GetString(x.encodedData, 3494, 12));
			}
			return value;
		}

		public static string 낒냲()
		{
			string value;
			if ((value = x.cache[243]) == null)
			{
				value = (x.cache[243] = Encoding.UTF8.GetString(x.encodedData, 3506, 9));
			}
			return value;
		}

		public static string 낒넂()
		{
			string value;
			if ((value = x.cache[244]) == null)
			{
				value = (x.cache[244] = Encoding.UTF8.GetString(x.encodedData, 3515, 11));
			}
			return value;
		}

		public static string 낒냏()
		{
			string value;
			if ((value = x.cache[245]) == null)
			{
				value = (x.cache[245] = Encoding.UTF8.GetString(x.encodedData, 3526, 16));
			}
			return value;
		}

		public static string 낒널()
		{
			string value;
			if ((value = x.cache[246]) == null)
			{
				value = (x.cache[246] = Encoding.UTF8.GetString(x.encodedData, 3542, 15));
			}
			return value;
		}

		public static string 낒냢()
		{
			string value;
			if ((value = x.cache[247]) == null)
			{
				value = (x.cache[247] = Encoding.UTF8.GetString(x.encodedData, 3557, 25));
			}
			return value;
		}

		public static string 낒냙()
		{
			string value;
			if ((value = x.cache[248]) == null)
			{
				value = (x.cache[248] = Encoding.UTF8.GetString(x.encodedData, 3582, 23));
			}
			return value;
		}

		/// <summary>
		/// A two-byte slice at 3605 to 3606.
		/// </summary>
		public static string 낒넅()
		{
			string value;
			if ((value = x.cache[249]) == null)
			{
				value = (x.cache[249] = Encoding.UTF8.GetString(x.encodedData, 3605, 2));
			}
			return value;
		}

		public static string 낒냑()
		{
			string value;
			if ((value = x.cache[250]) == null)
			{
				value = (x.cache[250] = Encoding.UTF8.GetString(x.encodedData, 3607, 15));
			}
			return value;
		}

		public static string 낒나()
		{
			string value;
			if ((value = x.cache[251]) == null)
			{
				value = (x.cache[251] = Encoding.UTF8.GetString(x.encodedData, 3622, 11));
			}
			return value;
		}

		public static string 낒넍()
		{
			string value;
			if ((value = x.cache[252]) == null)
			{
				value = (x.cache[252] = Encoding.UTF8.GetString(x.encodedData, 3633, 9));
			}
			return value;
		}

		public static string 낒냅()
		{
			string value;
			if ((value = x.cache[253]) == null)
			{
				value = (x.cache[253] = Encoding.UTF8.GetString(x.encodedData, 3642, 7));
			}
			return value;
		}

		public static string 낒낞()
		{
			string value;
			if ((value = x.cache[254]) == null)
			{
				value = (x.cache[254] = Encoding.UTF8.GetString(x.encodedData, 3649, 9));
			}
			return value;
		}

		public static string 낒낮()
		{
			string value;
			if ((value = x.cache[255]) == null)
			{
				value = (x.cache[255] = Encoding.UTF8.GetString(x.encodedData, 3658, 9));
			}
			return value;
		}

		/// <summary>
		/// Index 256 marks where the cache index passes the byte key's 256 period. The two are
		/// unrelated: cache indices count texts, and the key counts bytes.
		/// </summary>
		public static string 낭낿()
		{
			string value;
			if ((value = x.cache[256]) == null)
			{
				value = (x.cache[256] = Encoding.UTF8.GetString(x.encodedData, 3667, 9));
			}
			return value;
		}

		public static string 낭낒()
		{
			string value;
			if ((value = x.cache[257]) == null)
			{
				value = (x.cache[257] = Encoding.UTF8.GetString(x.encodedData, 3676, 5));
			}
			return value;
		}

		public static string 낭낭()
		{
			string value;
			if ((value = x.cache[258]) == null)
			{
				value = (x.cache[258] = Encoding.UTF8.GetString(x.encodedData, 3681, 6));
			}
			return value;
		}

		public static string 낭넌()
		{
			string value;
			if ((value = x.cache[259]) == null)
			{
				value = (x.cache[259] = Encoding.UTF8.GetString(x.encodedData, 3687, 10));
			}
			return value;
		}

		public static string 낭냶()
		{
			string value;
			if ((value = x.cache[260]) == null)
			{
				value = (x.cache[260] = Encoding.UTF8.GetString(x.encodedData, 3697, 8));
			}
			return value;
		}

		public static string 낭냎()
		{
			string value;
			if ((value = x.cache[261]) == null)
			{
				value = (x.cache[261] = Encoding.UTF8.GetString(x.encodedData, 3705, 11));
			}
			return value;
		}

		public static string 낭낰()
		{
			string value;
			if ((value = x.cache[262]) == null)
			{
				value = (x.cache[262] = Encoding.UTF8.GetString(x.encodedData, 3716, 15));
			}
			return value;
		}

		public static string 낭낣()
		{
			string value;
			if ((value = x.cache[263]) == null)
			{
				value = (x.cache[263] = Encoding.UTF8.GetString(x.encodedData, 3731, 20));
			}
			return value;
		}

		public static string 낭냯()
		{
			string value;
			if ((value = x.cache[264]) == null)
			{
				value = (x.cache[264] = Encoding.UTF8.GetString(x.encodedData, 3751, 9));
			}
			return value;
		}

		public static string 낭냬()
		{
			string value;
			if ((value = x.cache[265]) == null)
			{
				value = (x.cache[265] = Encoding.UTF8.GetString(x.encodedData, 3760, 17));
			}
			return value;
		}

		/// <summary>
		/// The last text, bytes 3777 to 3792. 3777 + 16 = 3793 equals the array length, so the
		/// table has no trailing bytes. Lengthening this slice would throw
		/// ArgumentOutOfRangeException from GetString.
		/// </summary>
		public static string 낭납()
		{
			string value;
			if ((value = x.cache[266]) == null)
			{
				// A failure here is not cached. The slot stays null, so each later call retries
				// and fails the same way.
				value = (x.cache[266] = Encoding.UTF8.GetString(x.encodedData, 3777, 16));
			}
			return value;
		}

		/// <summary>
		/// Runs once, before the first read of either static field, so every accessor sees the byte
		/// table already unscrambled. Anything that reads the fields must go through this type, or
		/// the constructor never runs.
		/// </summary>
		static x()
		{
			// Holds one slot per accessor, indices 0 to 266. An accessor that uses index 267 or
			// higher would throw IndexOutOfRangeException. A slot stays null until its accessor
			// first runs.
			x.cache = new string[267];
			// The texts lie back to back in this table, with no separators or terminators. Each
			// accessor's start equals the previous accessor's start plus its length, and the last
			// slice ends exactly at 3793, the array length. Inserting or removing even one byte
			// shifts every later slice and breaks every offset after it.
			x.encodedData = new byte[3793]
			{
				249, 223, 201, 219, 218, 202, 222, 131, 199, 219,
				197, 226, 201, 201, 208, 196, 211, 213, 221, 203,
				234, 205, 221, 217, 219, 221, 215, 225, 218, 214,
				192, 211, 229, 249, 229, 167, 221, 251, 237, 255,
				246, 230, 242, 175, 226, 235, 232, 214, 255, 233,
				241, 245, 241, 248, 208, 242, 245, 244, 245, 227,
				184, 243, 248, 249, 174, 142, 132, 157, 143, 207,
				169, 149, 129, 139, 129, 143, 129, 130, 170, 128,
				142, 140, 151, 139, 149, 223, 137, 147, 147, 133,
				145, 152, 154, 150, 150, 153, 175, 136, 242, 149,
				137, 166, 184, 161, 163, 161, 237, 147, 179, 169,
				170, 160, 168, 135, 186, 172, 183, 179, 184, 174,
				142, 225, 179, 137, 227, 149, 154, 153, 122, 119,
				24, 117, 77, 67, 69, 72, 76, 87, 124, 85,
				67, 85, 73, 76, 84, 90, 84, 101, 90, 90,
				74, 88, 94, 92, 64, 92, 83, 89, 64, 105,
				78, 106, 124, 104, 66, 110, 117, 104, 112, 95,
				68, 100, 106, 115, 101, 83, 127, 117, 124, 118,
				108, 67, 88, 120, 126, 103, 113, 71, 115, 121,
				112, 122, 24, 69, 11, 26, 32, 14, 1, 8,
				33, 12, 14, 15, 3, 4, 16, 12, 21, 21,
				63, 11, 17, 10, 12, 90, 49, 28, 30, 31,
				19, 20, 0, 28, 37, 37, 111, 105, 62, 46,
				62, 44, 47, 38, 52, 36, 52, 103, 45, 54,
				122, 54, 49, 42, 45, 54, 50, 58, 27, 61,
				54, 62, 2, 37, 53, 49, 195, 197, 207, 200,
				222, 198, 231, 200, 219, 226, 208, 200, 237, 194,
				221, 133, 211, 200, 152, 212, 215, 204, 207, 212,
				220, 212, 195, 212, 213, 197, 209, 193, 193, 238,
				241, 218, 235, 236, 254, 232, 246, 200, 229, 248,
				166, 238, 247, 165, 247, 242, 235, 234, 247, 241,
				251, 222, 253, 253, 254, 244, 245, 227, 253, 250,
				132, 203, 156, 144, 158, 138, 185, 131, 145, 150,
				144, 145, 137, 149, 144, 128, 158, 219, 155, 150,
				144, 145, 153, 158, 134, 154, 159, 159, 214, 131,
				141, 133, 175, 158, 166, 186, 187, 191, 188, 162,
				176, 183, 165, 165, 230, 164, 171, 171, 174, 169,
				185, 173, 254, 171, 165, 173, 183, 243, 253, 241,
				131, 185, 167, 160, 90, 91, 71, 91, 90, 74,
				72, 13, 74, 74, 83, 85, 73, 85, 93, 5,
				78, 66, 72, 92, 30, 18, 28, 105, 64, 29,
				67, 69, 89, 71, 96, 84, 97, 110, 40, 121,
				124, 96, 106, 100, 118, 35, 108, 104, 107, 110,
				112, 81, 123, 112, 125, 57, 110, 109, 115, 123,
				123, 103, 48, 124, 119, 101, 127, 112, 30, 56,
				28, 6, 30, 79, 0, 2, 17, 16, 64, 13,
				15, 10, 13, 17, 41, 15, 23, 9, 94, 19,
				19, 14, 1, 83, 29, 16, 4, 28, 17, 1,
				25, 63, 39, 57, 29, 59, 35, 61, 14, 42,
				45, 40, 50, 10, 37, 55, 49, 62, 44, 21,
				55, 50, 53, 41, 7, 61, 35, 36, 38, 39,
				59, 39, 222, 206, 204, 137, 193, 221, 200, 200,
				208, 131, 212, 216, 214, 194, 132, 136, 154, 147,
				130, 240, 205, 253, 206, 220, 209, 216, 213, 197,
				159, 226, 218, 198, 255, 251, 248, 230, 252, 251,
				233, 233, 162, 236, 242, 229, 227, 245, 164, 246,
				238, 250, 236, 252, 190, 178, 188, 181, 199, 253,
				227, 228, 230, 231, 251, 231, 158, 142, 140, 201,
				157, 134, 136, 136, 194, 206, 192, 201, 179, 137,
				151, 144, 138, 139, 151, 139, 138, 154, 152, 221,
				134, 154, 150, 209, 219, 215, 220, 157, 190, 191,
				184, 186, 244, 224, 227, 172, 178, 170, 238, 165,
				163, 171, 176, 164, 244, 190, 160, 186, 182, 190,
				178, 186, 183, 252, 166, 227, 161, 164, 167, 239,
				5, 4, 91, 70, 77, 68, 73, 89, 12, 71,
				69, 77, 82, 70, 10, 64, 66, 88, 80, 88,
				80, 88, 89, 85, 70, 71, 64, 66, 12, 24,
				27, 65, 111, 120, 124, 103, 107, 123, 33, 108,
				114, 106, 46, 101, 99, 107, 112, 100, 52, 126,
				96, 122, 118, 126, 114, 122, 119, 60, 102, 35,
				97, 100, 103, 47, 69, 68, 28, 12, 29, 27,
				2, 8, 22, 78, 19, 14, 5, 12, 1, 17,
				84, 31, 29, 21, 10, 30, 82, 24, 10, 16,
				24, 16, 24, 16, 17, 50, 47, 63, 104, 40,
				61, 60, 41, 57, 49, 4, 37, 53, 102, 55,
				54, 42, 62, 46, 59, 45, 45, 28, 51, 51,
				60, 54, 51, 37, 118, 32, 49, 55, 217, 196,
				203, 194, 203, 219, 223, 236, 206, 207, 207, 214,
				134, 211, 214, 196, 222, 210, 214, 222, 251, 199,
				223, 213, 211, 221, 215, 212, 226, 222, 215, 222,
				222, 226, 229, 236, 173, 189, 188, 163, 214, 241,
				225, 229, 239, 233, 227, 165, 243, 245, 254, 246,
				215, 242, 236, 252, 241, 231, 176, 226, 255, 237,
				241, 214, 208, 183, 175, 128, 154, 131, 141, 143,
				207, 177, 149, 143, 136, 130, 150, 185, 152, 142,
				145, 149, 154, 140, 160, 207, 145, 171, 197, 179,
				184, 187, 164, 169, 250, 151, 171, 165, 167, 170,
				162, 185, 158, 183, 165, 179, 171, 174, 170, 164,
				182, 135, 188, 188, 168, 186, 176, 178, 162, 190,
				181, 191, 162, 139, 144, 180, 94, 74, 100, 72,
				87, 74, 94, 113, 102, 70, 76, 85, 71, 113,
				65, 75, 94, 84, 74, 101, 115, 94, 78, 86,
				87, 71, 108, 117, 83, 91, 64, 84, 71, 106,
				122, 98, 107, 123, 90, 104, 108, 103, 111, 115,
				40, 100, 119, 81, 123, 112, 125, 107, 62, 124,
				115, 112, 127, 122, 99, 98, 127, 120, 122, 53,
				24, 10, 28, 12, 35, 14, 7, 8, 16, 67,
				3, 14, 11, 10, 13, 22, 9, 18, 23, 23,
				94, 13, 29, 9, 23, 32, 4, 16, 2, 18,
				32, 7, 43, 47, 33, 39, 41, 111, 63, 57,
				35, 55, 53, 50, 8, 40, 48, 44, 53, 53,
				57, 53, 126, 43, 37, 45, 55, 3, 63, 34,
				63, 35, 61, 58, 196, 139, 219, 192, 212, 202,
				140, 193, 203, 206, 201, 213, 249, 197, 205, 193,
				229, 218, 203, 210, 209, 207, 217, 211, 194, 214,
				222, 213, 223, 217, 211, 214, 230, 228, 251, 236,
				234, 236, 237, 227, 225, 230, 236, 237, 227, 227,
				232, 236, 247, 242, 236, 198, 241, 237, 248, 248,
				224, 254, 241, 227, 253, 242, 224, 202, 133, 153,
				140, 140, 156, 180, 177, 184, 140, 144, 149, 145,
				150, 136, 150, 145, 159, 159, 216, 150, 140, 155,
				153, 143, 210, 135, 137, 129, 147, 215, 217, 213,
				185, 174, 164, 165, 172, 186, 181, 153, 173, 144,
				169, 165, 163, 148, 176, 183, 179, 181, 191, 132,
				139, 177, 175, 168, 162, 163, 191, 163, 162, 178,
				176, 245, 89, 66, 76, 76, 14, 2, 12, 94,
				86, 76, 80, 126, 74, 72, 87, 86, 101, 84,
				74, 93, 91, 77, 72, 92, 89, 86, 111, 65,
				68, 88, 82, 92, 126, 84, 103, 123, 106, 106,
				126, 89, 109, 80, 116, 110, 118, 72, 118, 97,
				127, 105, 76, 96, 110, 122, 79, 105, 96, 122,
				126, 118, 113, 99, 119, 115, 5, 0, 1, 6,
				13, 59, 3, 57, 11, 14, 5, 40, 8, 33,
				11, 23, 25, 30, 43, 13, 12, 22, 18, 26,
				47, 83, 37, 31, 5, 2, 4, 5, 37, 57,
				60, 44, 42, 111, 56, 36, 36, 99, 109, 97,
				48, 38, 42, 44, 54, 55, 57, 48, 48, 41,
				57, 47, 33, 54, 54, 36, 34, 34, 38, 48,
				217, 216, 216, 219, 203, 206, 200, 222, 210, 198,
				210, 209, 195, 211, 209, 196, 214, 228, 222, 204,
				202, 202, 206, 216, 193, 199, 197, 195, 212, 216,
				235, 197, 255, 255, 215, 230, 254, 251, 229, 226,
				236, 240, 239, 241, 242, 238, 235, 235, 233, 196,
				251, 246, 243, 253, 243, 238, 241, 242, 252, 253,
				201, 248, 228, 225, 131, 132, 134, 154, 131, 128,
				154, 136, 189, 140, 144, 149, 143, 136, 138, 150,
				138, 142, 140, 166, 145, 143, 136, 148, 157, 157,
				131, 152, 152, 131, 145, 135, 175, 184, 188, 150,
				188, 174, 184, 168, 157, 176, 183, 160, 182, 180,
				176, 176, 168, 185, 183, 134, 189, 190, 176, 177,
				141, 188, 160, 165, 191, 184, 186, 166, 89, 91,
				71, 93, 122, 64, 111, 66, 76, 87, 82, 64,
				69, 83, 112, 92, 74, 94, 107, 77, 76, 86,
				82, 90, 111, 19, 101, 95, 69, 66, 68, 69,
				101, 121, 124, 108, 106, 47, 111, 98, 108, 119,
				114, 96, 101, 115, 36, 113, 99, 107, 125, 57,
				51, 63, 112, 116, 100, 118, 117, 105, 102, 126,
				102, 112, 14, 30, 24, 10, 1, 2, 5, 3,
				5, 12, 16, 4, 20, 6, 16, 12, 21, 21,
				25, 21, 26, 22, 15, 15, 7, 3, 4, 20,
				18, 40, 23, 20, 36, 40, 45, 37, 17, 32,
				34, 33, 59, 39, 41, 50, 52, 50, 52, 49,
				63, 63, 7, 41, 49, 44, 40, 2, 61, 61,
				60, 40, 37, 39, 59, 33, 245, 219, 201, 192,
				220, 201, 197, 213, 199, 199, 255, 200, 200, 211,
				193, 215, 223, 200, 204, 230, 204, 222, 200, 216,
				212, 223, 223, 208, 194, 222, 218, 210, 213, 226,
				230, 253, 235, 253, 233, 254, 246, 220, 242, 224,
				242, 226, 164, 213, 255, 233, 232, 252, 234, 234,
				253, 241, 205, 188, 176, 194, 230, 248, 224, 181,
				163, 133, 140, 140, 150, 199, 188, 140, 144, 130,
				141, 132, 146, 130, 150, 223, 218, 220, 223, 208,
				141, 138, 159, 158, 151, 128, 131, 215, 219, 180,
				155, 152, 167, 174, 166, 189, 141, 245, 144, 138,
				171, 183, 172, 160, 164, 234, 150, 176, 180, 181,
				189, 171, 130, 189, 169, 180, 190, 183, 163, 141,
				228, 180, 140, 224, 104, 101, 100, 121, 114, 31,
				112, 78, 78, 74, 69, 79, 82, 123, 80, 64,
				72, 86, 81, 87, 95, 83, 96, 89, 87, 69,
				85, 93, 89, 71, 89, 80, 100, 127, 84, 77,
				111, 123, 109, 65, 99, 122, 101, 115, 90, 67,
				97, 105, 110, 122, 78, 124, 112, 123, 115, 111,
				78, 82, 64, 88, 74, 88, 102, 113, 15, 25,
				60, 16, 30, 10, 31, 49, 38, 6, 12, 21,
				7, 40, 22, 1, 31, 9, 44, 0, 14, 26,
				52, 24, 30, 3, 21, 3, 88, 20, 7, 37,
				37, 56, 60, 100, 1, 33, 32, 52, 16, 38,
				36, 52, 37, 34, 105, 10, 52, 55, 33, 52,
				63, 52, 57, 47, 33, 61, 49, 33, 37, 63,
				59, 33, 255, 197, 219, 220, 222, 223, 195, 223,
				214, 198, 196, 129, 196, 200, 203, 201, 154, 221,
				212, 216, 217, 159, 145, 157, 149, 148, 192, 216,
				216, 208, 249, 220, 249, 248, 225, 231, 233, 175,
				171, 253, 237, 237, 231, 166, 166, 245, 225, 246,
				234, 244, 246, 234, 251, 235, 229, 237, 247, 227,
				255, 255, 241, 162, 167, 164, 223, 216, 219, 171,
				217, 214, 213, 218, 163, 219, 161, 208, 162, 166,
				211, 208, 190, 205, 204, 192, 198, 202, 197, 197,
				180, 193, 177, 180, 181, 193, 205, 177, 250, 253,
				138, 139, 251, 250, 252, 253, 246, 247, 130, 244,
				246, 246, 133, 242, 226, 234, 153, 154, 155, 158,
				238, 156, 231, 224, 224, 229, 151, 145, 227, 229,
				108, 19, 27, 30, 28, 25, 28, 111, 21, 20,
				21, 96, 30, 67, 65, 73, 78, 90, 125, 65,
				93, 87, 93, 83, 85, 86, 111, 70, 94, 94,
				64, 80, 36, 120, 126, 110, 74, 106, 97, 98,
				34, 119, 114, 96, 98, 110, 106, 98, 72, 126,
				121, 117, 62, 107, 110, 124, 118, 122, 126, 118,
				87, 71, 93, 53, 1, 14, 17, 58, 11, 12,
				30, 8, 22, 67, 11, 4, 31, 32, 1, 17,
				90, 11, 10, 22, 24, 22, 16, 24, 53, 22,
				4, 81, 1, 22, 24, 25, 47, 63, 15, 44,
				58, 111, 35, 61, 39, 45, 96, 46, 52, 35,
				33, 55, 41, 28, 61, 45, 126, 48, 44, 56,
				60, 115, 32, 62, 37, 62, 32, 60, 197, 197,
				219, 232, 194, 195, 195, 218, 130, 209, 197, 197,
				211, 196, 193, 136, 213, 213, 212, 192, 255, 211,
				208, 210, 197, 147, 227, 253, 150, 227, 198, 212,
				227, 231, 225, 231, 233, 206, 224, 225, 237, 244,
				160, 210, 202, 198, 232, 233, 245, 236, 184, 205,
				206, 222, 240, 241, 253, 228, 176, 252, 249, 243,
				253, 243, 147, 203, 156, 128, 136, 172, 141, 131,
				197, 151, 192, 135, 143, 137, 128, 197, 137, 130,
				149, 155, 145, 147, 220, 208, 210, 186, 158, 146,
				153, 133, 134, 144, 169, 191, 232, 187, 171, 190,
				185, 168, 177, 183, 224, 177, 167, 181, 165, 168,
				191, 175, 189, 171, 173, 138, 178, 174, 167, 163,
				160, 190, 164, 163, 177, 177, 10, 68, 90, 77,
				75, 93, 12, 89, 91, 83, 69, 119, 67, 73,
				64, 74, 72, 27, 92, 86, 91, 76, 82, 26,
				70, 19, 67, 68, 70, 71, 91, 71, 126, 43,
				120, 101, 111, 108, 101, 99, 101, 35, 39, 38,
				38, 104, 118, 97, 127, 105, 56, 110, 119, 107,
				116, 61, 65, 95, 63, 69, 70, 57, 52, 92,
				30, 75, 31, 6, 28, 4, 31, 77, 13, 13,
				12, 24, 70, 16, 13, 17, 18, 91, 95, 52,
				31, 13, 23, 24, 6, 84, 80, 30, 4, 19,
				17, 7, 57, 101, 29, 26, 10, 27, 25, 35,
				49, 54, 48, 49, 41, 53, 48, 32, 62, 123,
				55, 43, 58, 58, 46, 125, 33, 39, 49, 37,
				35, 36, 116, 120, 138, 232, 196, 192, 203, 193,
				216, 242, 237, 205, 239, 211, 194, 194, 214, 234,
				212, 248, 202, 214, 205, 204, 238, 220, 198, 214,
				228, 216, 219, 210, 198, 224, 250, 239, 233, 253,
				235, 199, 237, 227, 230, 239, 229, 243, 211, 212,
				192, 198, 207, 200, 220, 219, 202, 220, 217, 240,
				243, 250, 252, 178, 174, 167, 186, 220, 132, 141,
				135, 164, 143, 157, 139, 132, 140, 195, 141, 142,
				130, 130, 167, 151, 159, 154, 140, 156, 154, 223,
				157, 137, 160, 150, 151, 152, 133, 131, 134, 148,
				190, 162, 167, 167, 238, 171, 173, 185, 167, 138,
				179, 225, 181, 178, 166, 229, 187, 184, 187, 182,
				171, 177, 168, 148, 161, 243, 163, 164, 180, 250,
				181, 182, 73, 68, 93, 71, 90, 98, 77, 85,
				2, 80, 85, 67, 6, 70, 71, 70, 85, 78,
				86, 77, 77, 31, 80, 84, 95, 90, 68, 126,
				68, 83, 81, 71, 121, 40, 60, 57, 32, 78,
				111, 110, 109, 118, 110, 117, 38, 102, 103, 113,
				115, 109, 113, 109, 103, 79, 115, 110, 123, 103,
				121, 126, 120, 100, 67, 116, 6, 7, 13, 29,
				78, 27, 30, 12, 12, 16, 1, 2, 18, 14,
				11, 11, 9, 61, 10, 22, 19, 43, 19, 60,
				1, 0, 21, 5, 56, 22, 25, 16, 11, 56,
				59, 44, 58, 111, 34, 44, 47, 38, 3, 123,
				26, 0, 45, 49, 54, 58, 58, 116, 12, 42,
				50, 51, 55, 33, 12, 51, 35, 62, 56, 49,
				217, 247, 154, 202, 246, 154, 238, 227, 238, 243,
				252, 145, 250, 196, 200, 204, 223, 213, 204, 229,
				202, 218, 206, 208, 219, 221, 209, 221, 234, 211,
				209, 195, 239, 231, 231, 249, 227, 234, 226, 249,
				222, 199, 225, 245, 231, 203, 229, 252, 255, 233,
				196, 221, 251, 243, 232, 252, 196, 246, 254, 245,
				249, 229, 200, 193, 152, 138, 140, 128, 128, 136,
				176, 169, 135, 143, 148, 128, 178, 149, 133, 129,
				147, 149, 159, 175, 155, 145, 152, 146, 128, 221,
				147, 130, 162, 133, 149, 155, 185, 170, 171, 189,
				167, 160, 162, 153, 187, 179, 165, 149, 180, 166,
				170, 182, 187, 184, 172, 176, 177, 177, 252, 169,
				171, 163, 181, 138, 132, 178, 164, 186, 88, 95,
				117, 9, 103, 65, 79, 66, 80, 81, 69, 66,
				82, 7, 3, 99, 72, 84, 85, 30, 30, 79,
				93, 79, 83, 94, 85, 69, 83, 69, 26, 110,
				88, 110, 120, 102, 124, 123, 81, 45, 75, 109,
				99, 110, 116, 117, 97, 102, 110, 59, 63, 77,
				113, 56, 60, 109, 115, 97, 113, 124, 115, 99,
				113, 103, 68, 48, 58, 12, 30, 0, 30, 25,
				63, 67, 41, 15, 5, 8, 22, 23, 31, 24,
				12, 89, 89, 62, 15, 14, 23, 7, 80, 56,
				18, 80, 84, 5, 43, 57, 41, 36, 43, 59,
				41, 63, 108, 24, 18, 36, 54, 40, 54, 49,
				7, 123, 17, 55, 61, 48, 46, 47, 55, 48,
				36, 113, 113, 3, 38, 52, 196, 216, 201, 202,
				218, 198, 195, 195, 130, 215, 217, 209, 195, 128,
				132, 213, 219, 201, 217, 212, 219, 203, 217, 207,
				156, 250, 212, 228, 197, 210, 198, 149, 227, 239,
				219, 240, 227, 237, 227, 225, 195, 238, 239, 244,
				232, 243, 198, 228, 246, 250, 246, 250, 251, 202,
				239, 248, 224, 190, 209, 246, 243, 249, 224, 216,
				133, 145, 129, 133, 130, 142, 195, 216, 204, 211,
				191, 140, 135, 149, 143, 128, 142, 212, 153, 138,
				141, 154, 136, 142, 221, 135, 153, 146, 157, 146,
				134, 134, 169, 164, 166, 189, 188, 174, 175, 185,
				157, 183, 185, 177, 163, 180, 137, 132, 136, 144,
				226, 150, 151, 229, 154, 136, 156, 151, 153, 159,
				145, 237, 251, 189, 67, 88, 92, 70, 92, 86,
				3, 78, 67, 77, 68, 77, 67, 84, 86, 64,
				73, 84, 84, 76, 74, 86, 83, 83, 65, 74,
				93, 83, 89, 91, 71, 65, 107, 121, 124, 108,
				96, 107, 35, 121, 112, 98, 100, 100, 117, 107,
				53, 90, 117, 105, 124, 124, 108, 125, 115, 114,
				121, 101, 34, 62, 101, 103, 123, 97, 53, 27,
				26, 0, 13, 10, 13, 1, 14, 60, 20, 19,
				7, 3, 1, 22, 22, 73, 39, 12, 14, 27,
				29, 9, 23, 0, 29, 16, 4, 28, 43, 5,
				56, 34, 43, 44, 56, 125, 99, 57, 43, 32,
				43, 36, 52, 16, 33, 39, 9, 52, 59, 50,
				59, 43, 124, 62, 62, 60, 35, 52, 50, 119,
				35, 60, 222, 195, 136, 220, 192, 196, 194, 194,
				213, 205, 128, 196, 212, 213, 203, 215, 154, 147,
				145, 151, 158, 251, 213, 206, 209, 220, 222, 223,
				211, 212, 192, 238, 201, 249, 225, 253, 231, 236,
				237, 225, 223, 214, 238, 234, 232, 232, 243, 235,
				186, 232, 236, 235, 251, 254, 241, 189, 241, 252,
				254, 255, 243, 244, 224, 252, 133, 133, 200, 140,
				156, 157, 131, 159, 194, 203, 187, 178, 131, 137,
				128, 183, 159, 136, 140, 171, 155, 142, 137, 152,
				129, 135, 173, 209, 187, 158, 135, 134, 163, 165,
				175, 233, 166, 170, 173, 191, 182, 161, 165, 160,
				178, 231, 169, 160, 169, 168, 185, 190, 187, 190,
				169, 169, 186, 166, 190, 162, 163, 181, 167, 182,
				88, 66, 74, 76, 93, 90, 78, 94, 65, 81,
				73, 67, 67, 84, 88, 68, 89, 79, 81, 86,
				80, 80, 78, 89, 87, 65, 67, 65, 89, 68,
				93, 65, 99, 100, 102, 122, 120, 61, 35, 120,
				113, 102, 114, 94, 114, 117, 101, 97, 127, 104,
				117, 120, 108, 120, 117, 115, 97, 114, 124, 125,
				82, 114, 120, 97, 11, 40, 4, 0, 11, 1,
				24, 62, 7, 23, 20, 8, 8, 0, 23, 69,
				1, 91, 42, 28, 13, 11, 92, 64, 82, 95,
				80, 38, 5, 87, 73, 85, 102, 107, 9, 57,
				39, 4, 41, 52, 98, 126, 96, 109, 102, 20,
				33, 38, 40, 62, 44, 18, 59, 38, 124, 96,
				114, 127, 112, 24, 37, 3, 49, 38, 222, 197,
				205, 221, 142, 146, 140, 129, 130, 224, 207, 207,
				200, 194, 199, 209, 211, 212, 214, 247, 223, 210,
				217, 157, 143, 147, 239, 197, 196, 214, 208, 220,
				228, 236, 167, 229, 231, 249, 233, 162, 245, 226,
				236, 237, 227, 243, 171, 231, 251, 247, 249, 247,
				253, 250, 239, 178, 226, 225, 255, 247, 255, 251,
				241, 186, 154, 132, 155, 128, 154, 134, 131, 131,
				145, 204, 141, 128, 148, 128, 141, 139, 159, 159,
				215, 150, 140, 155, 153, 143, 129, 131, 130, 158,
				146, 130, 151, 129, 149, 162, 172, 186, 167, 171,
				169, 161, 171, 174, 169, 181, 153, 183, 182, 172,
				185, 190, 183, 171, 186, 186, 174, 130, 166, 170,
				160, 180, 165, 163, 187, 165, 117, 68, 90, 77,
				75, 93, 115, 89, 91, 83, 69, 85, 79, 74,
				65, 122, 83, 85, 103, 95, 81, 77, 95, 88,
				65, 71, 95, 65, 105, 71, 70, 92, 105, 110,
				123, 96, 116, 106, 120, 127, 99, 106, 108, 94,
				103, 106, 107, 112, 116, 111, 104, 118, 109, 107,
				67, 114, 124, 127, 105, 99, 115, 115, 97, 118,
				15, 52, 7, 7, 2, 22, 15, 1, 13, 16,
				5, 62, 9, 9, 59, 17, 8, 18, 31, 30,
				27, 13, 31, 17, 27, 22, 30, 5, 41, 24,
				6, 17, 47, 57, 23, 32, 42, 45, 62, 44,
				33, 40, 37, 53, 25, 51, 37, 46, 63, 4,
				40, 43, 49, 57, 53, 41, 13, 35, 34, 56,
				53, 50, 54, 39, 203, 200, 195, 204, 218, 240,
				223, 217, 205, 211, 255, 205, 201, 212, 215, 250,
				202, 201, 209, 218, 219, 214, 216, 146, 221, 193,
				212, 212, 196, 196, 155, 215, 248, 234, 235, 226,
				235, 251, 254, 232, 241, 247, 173, 226, 234, 238,
				225, 235, 238, 232, 241, 254, 240, 254, 232, 232,
				224, 246, 241, 225, 255, 186, 255, 240, 147, 159,
				129, 132, 139, 156, 152, 140, 143, 147, 207, 145,
				148, 136, 128, 144, 153, 143, 139, 137, 159, 152,
				153, 162, 129, 154, 138, 148, 151, 145, 128, 144,
				184, 228, 174, 160, 162, 163, 191, 190, 182, 162,
				178, 181, 153, 179, 173, 168, 191, 190, 182, 189,
				129, 171, 181, 176, 183, 163, 162, 190, 178, 162,
				183, 161, 117, 66, 76, 90, 1, 64, 94, 73,
				71, 81, 83, 14, 78, 78, 87, 81, 85, 73,
				65, 22, 73, 94, 80, 81, 87, 71, 31, 69,
				68, 86, 90, 70, 107, 104, 124, 96, 97, 97,
				127, 108, 113, 112, 101, 117, 89, 110, 96, 118,
				110, 105, 121, 119, 109, 126, 127, 105, 123, 124,
				126, 78, 98, 110, 100, 112, 25, 10, 24, 25,
				2, 6, 15, 12, 22, 10, 15, 15, 73, 13,
				23, 10, 20
			};
			// Unscrambles the table in place by XOR. The same step applied a second time restores
			// the scrambled bytes. The loop must therefore run exactly once, and only the static
			// constructor guarantees that.
			int i = 0;
			while (i < x.encodedData.Length)
			{
				// The XOR is done in int and then cast to byte, so only the low 8 bits of i count.
				// The key pattern repeats every 256 bytes. For example, index 256 uses the same
				// key as index 0, and index 3792 uses low byte 208 (3792 - 14*256).
				x.encodedData[i] = (byte)(x.encodedData[i] ^ i ^ 170);
				// This is a plain increment of i. The loop visits every index from 0 to Length-1
				// exactly once.
				int current = i;
				i = current + 1;
			}
		}
	}
}
