/*
 * Compares character memory slices as strings, without allocating, under one fixed
 * StringComparison. The same comparison drives both Equals and GetHashCode, so keys that compare
 * equal also hash equally in dictionaries. With OrdinalIgnoreCase, "BTC" and "btc" match; with
 * Ordinal they do not.
 */
using System;
using System.Collections.Generic;

namespace BybitV5API.API.JsonConverters;

public class CharMemoryComparer : IEqualityComparer<ReadOnlyMemory<char>>
{
	private readonly StringComparison comparison;

	public static CharMemoryComparer OrdinalIgnoreCase { get; } = new CharMemoryComparer(StringComparison.OrdinalIgnoreCase);

	public static CharMemoryComparer Ordinal { get; } = new CharMemoryComparer(StringComparison.Ordinal);

	/// <summary>
	/// The constructor is private, so the two static instances are the only comparers that exist.
	/// </summary>
	private CharMemoryComparer(StringComparison comparison)
	{
		this.comparison = comparison;
	}

	public bool Equals(ReadOnlyMemory<char> x, ReadOnlyMemory<char> y)
	{
		return x.Span.Equals(y.Span, comparison);
	}

	public int GetHashCode(ReadOnlyMemory<char> obj)
	{
		return string.GetHashCode(obj.Span, comparison);
	}
}
