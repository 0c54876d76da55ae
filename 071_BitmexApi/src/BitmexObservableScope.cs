/*
 * Flag set of change scopes; None is bit 1, not zero, so it stays set in every OR result built
 * from None.
 */
using System;

namespace Bitmex.Api
{
	[Flags]
	internal enum BitmexObservableScope
	{
		None = 1,
		Quotes = 2,
		DayBar = 4,
		Instrument = 8
	}
}
