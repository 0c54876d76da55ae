/*
 * Helpers that pick a random double in a range and snap a value to the nearest multiple of a step.
 */
using System;

namespace EmulatorVendor;

internal static class Extensions
{
	public static double GetRandomNumber( this Random random, double minimum, double maximum )
	{
		return random.NextDouble() * ( maximum - minimum ) + minimum;
	}

	public static double RoundTo( this double value, double roundToValue )
	{
		if( roundToValue <= 0 || double.IsNaN( value ) )
			return value;

		// The division and rounding are done in decimal. For example, 1.234 with step 0.05 gives
		// 24.68, which rounds to 25 and returns 1.25.
		return ( double )( ( long )Math.Round( ( decimal )value / ( decimal )roundToValue, MidpointRounding.AwayFromZero ) * ( decimal )roundToValue );
	}
}
