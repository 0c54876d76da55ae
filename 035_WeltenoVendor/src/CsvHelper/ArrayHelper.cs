using System.Runtime.CompilerServices;

namespace CsvHelper;

/// <summary>
/// Provides various helpers for arrays.
/// </summary>
public static class ArrayHelper
{
	/// <summary>
	/// Trims characters from the start and end of the buffer.
	/// </summary>
	/// <param name="buffer">The buffer.</param>
	/// <param name="start">The field start.</param>
	/// <param name="length">The field length.</param>
	/// <param name="trimChars">The characters to remove from the start and end of the buffer.</param>
	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	public static void Trim(char[] buffer, ref int start, ref int length, char[] trimChars)
	{
		// Do not allow the more expensive IndexOf( char[] ) on spans.
		for (var i = start; i < start + length; i++)
		{
			// Leading trim characters move the start forward and shrink the length, e.g. "  ab"
			// from 0, 4 gives 2, 2.
			var c = buffer[i];
			if (!Contains(trimChars, c))
			{
				break;
			}

			start++;
			length--;
		}

		// The end loop stops above start, so one character always remains; an all-trim field from
		// the first loop already has length zero and this loop does not run.
		for (var i = start + length - 1; i > start; i--)
		{
			var c = buffer[i];
			if (!Contains(trimChars, c))
			{
				break;
			}

			length--;
		}
	}

	/// <summary>
	/// Determines whether the array contains the given character.
	/// </summary>
	/// <param name="array">The array to search through.</param>
	/// <param name="c">The character to search for.</param>
	[MethodImpl(MethodImplOptions.AggressiveInlining)]
	public static bool Contains(char[] array, in char c)
	{
		// A plain loop over the few trim characters avoids span search overhead.
		for (var i = 0; i < array.Length; i++)
		{
			if (array[i] == c)
			{
				return true;
			}
		}

		return false;
	}
}
