/*
 * Moves a price by a number of ticks, and turns a price distance into a tick count, for symbols
 * whose tick size changes from one price range to the next. It also drains a concurrent queue and
 * formats large Level 1 values. Both tick entry points round the price, find its VariableTick
 * range, then recurse range by range. Each range either absorbs the rest of the move or stops it
 * at its border. Every step size comes from GetTickStep, which reads the shared static
 * Level1ValueFormatter.OffsetMode.
 */
using System;
using System.Collections.Concurrent;
using g;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Renderers.LadderView;

namespace TradingPlatform.PresentationLayer.Renderers.Helpers
{
	internal static class VariableTickExtensions
	{
		/// <summary>
		/// The sign of ticks picks the direction and its magnitude is spent; zero ticks returns the
		/// price only rounded to the tick size (or customTickSize). Example with a 0.01 range
		/// ending at 2.00 and a 0.05 range above it: 1.98 plus 5 ticks reaches 2.00 after 2 ticks,
		/// then spends the remaining 3 above, giving 2.15.
		/// </summary>
		public static decimal OffsetPriceByTicks(this Symbol symbol, double price, decimal ticks, bool ignoreFractionalTicks = false, double customTickSize = double.NaN)
		{
			VariableTickMovemementType direction = ((ticks > 0) ? VariableTickMovemementType.Right : VariableTickMovemementType.Left);
			decimal result = (decimal)symbol.RoundPriceToTickSize(price, customTickSize);
			VariableTick variableTick = symbol.FindVariableTick((double)result);
			if (ticks == 0)
			{
				return result;
			}
			symbol.MovePrice(variableTick, direction, customTickSize, ref result, Math.Abs(ticks), ignoreFractionalTicks);
			return result;
		}

		/// <summary>
		/// price travels by ref across calls; the recursion ends when a range absorbs the remaining
		/// ticks, when ticksLeft is no longer positive, or when a null range is reached, leaving
		/// price where the last step put it.
		/// </summary>
		private static void MovePrice(this Symbol symbol, VariableTick variableTick, VariableTickMovemementType direction, double customTickSize, ref decimal price, decimal ticksLeft, bool ignoreFractionalTicks = false)
		{
			if (variableTick == null)
			{
				return;
			}
			symbol.MovePriceWithinTick(variableTick, direction, customTickSize, ref price, ref ticksLeft, ignoreFractionalTicks);
			if (ticksLeft > 0)
			{
				// At either end of VariableTickList the neighbour lookup returns the same range,
				// so the next call starts on its border; if the move is still rejected there, zero
				// ticks pass and the recursion stops.
				VariableTick nextTick = ((direction == VariableTickMovemementType.Left) ? symbol.GetPreviousVariableTick(variableTick) : symbol.GetNextVariableTick(variableTick));
				symbol.MovePrice(nextTick, direction, customTickSize, ref price, ticksLeft, ignoreFractionalTicks);
			}
		}

		private static void MovePriceWithinTick(this Symbol symbol, VariableTick variableTick, VariableTickMovemementType direction, double customTickSize, ref decimal price, ref decimal ticksLeft, bool ignoreFractionalTicks = false)
		{
			if (variableTick == null)
			{
				return;
			}
			// Tries to spend all remaining ticks inside this range at once; CheckPrice decides
			// whether the target still belongs to it.
			decimal newPrice = price + (decimal)((direction == VariableTickMovemementType.Right) ? 1 : (-1)) * ticksLeft * GetTickStep(symbol, (decimal)variableTick.TickSize, customTickSize, ignoreFractionalTicks);
			if (variableTick.CheckPrice((double)newPrice))
			{
				ticksLeft = 0m;
				price = newPrice;
				return;
			}
			decimal border = (decimal)((direction == VariableTickMovemementType.Right) ? variableTick.RightBorder : variableTick.LeftBorder);
			// This step uses the same tick step as the move above to count the ticks used up.
			decimal passedTicks = Math.Abs(border - price) / GetTickStep(symbol, (decimal)variableTick.TickSize, customTickSize, ignoreFractionalTicks);
			// Zero passed ticks means the price already sits on the border; clearing ticksLeft
			// keeps MovePrice from recursing again.
			if (passedTicks == 0)
			{
				ticksLeft = 0m;
			}
			ticksLeft -= passedTicks;
			price = border;
		}

		/// <summary>
		/// Clamped: the last range returns itself, and a range missing from the list (IndexOf gives
		/// -1) yields the first range; GetPreviousVariableTick clamps to the first range the same
		/// way.
		/// </summary>
		public static VariableTick GetNextVariableTick(this Symbol symbol, VariableTick variableTick)
		{
			int index = symbol.VariableTickList.IndexOf(variableTick);
			if (index >= symbol.VariableTickList.Count - 1)
			{
				return symbol.VariableTickList[symbol.VariableTickList.Count - 1];
			}
			return symbol.VariableTickList[++index];
		}

		public static VariableTick GetPreviousVariableTick(this Symbol symbol, VariableTick variableTick)
		{
			int index = symbol.VariableTickList.IndexOf(variableTick);
			if (index <= 0)
			{
				return symbol.VariableTickList[0];
			}
			return symbol.VariableTickList[--index];
		}

		/// <summary>
		/// A customTickSize that IsNanOrDefault does not reject overrides everything. In
		/// TicksFractionalForex mode, unless ignoreFractionalTicks is set, sizes with an odd
		/// decimal exponent are scaled by 10: 0.00001 (floor log10 = -5, and -5 % 2 is -1 in C#)
		/// becomes 0.0001, and 0.001 becomes 0.01, while 0.0001 and 0.01 stay as they are.
		/// </summary>
		private static decimal GetTickStep(this Symbol symbol, decimal tickSize, double customTickSize, bool ignoreFractionalTicks = false)
		{
			if (!customTickSize.IsNanOrDefault())
			{
				return (decimal)customTickSize;
			}
			if (Level1ValueFormatter.OffsetMode != OffsetModeView.TicksFractionalForForex || ignoreFractionalTicks)
			{
				return tickSize;
			}
			if ((int)Math.Floor(Math.Log10((double)tickSize)) % 2 == 0)
			{
				return tickSize;
			}
			return tickSize * 10m;
		}

		/// <summary>
		/// Inverse of OffsetPriceByTicks; the count can be fractional, and the price is rounded
		/// with the symbol's own tick size even when customTickSize is given. Example with a 0.01
		/// range ending at 2.00 and a 0.05 range above: from 1.95, a distance of 0.10 counts 5
		/// ticks up to the border plus 0.05 / 0.05 = 1, giving 6.
		/// </summary>
		public static decimal CalculateTicksForDistance(this Symbol symbol, double price, decimal distance, bool ignoreFractionalTicks = false, double customTickSize = double.NaN)
		{
			decimal ticks = 0m;
			decimal roundedPrice = (decimal)symbol.RoundPriceToTickSize(price, double.NaN);
			VariableTickMovemementType direction = ((distance > 0) ? VariableTickMovemementType.Right : VariableTickMovemementType.Left);
			VariableTick variableTick = symbol.FindVariableTick((double)roundedPrice);
			ticks = default(decimal);
			symbol.CountTicks(variableTick, direction, (double)roundedPrice, Math.Abs(distance), customTickSize, ref ticks, ignoreFractionalTicks);
			return ticks;
		}

		private static void CountTicks(this Symbol symbol, VariableTick variableTick, VariableTickMovemementType direction, double price, decimal distanceLeft, double customTickSize, ref decimal ticks, bool ignoreFractionalTicks = false)
		{
			if (variableTick == null)
			{
				return;
			}
			symbol.CountTicksWithinTick(variableTick, direction, customTickSize, ref price, ref distanceLeft, ref ticks, ignoreFractionalTicks);
			if (distanceLeft > 0)
			{
				VariableTick nextTick = ((direction == VariableTickMovemementType.Left) ? symbol.GetPreviousVariableTick(variableTick) : symbol.GetNextVariableTick(variableTick));
				symbol.CountTicks(nextTick, direction, price, distanceLeft, customTickSize, ref ticks, ignoreFractionalTicks);
			}
		}

		private static void CountTicksWithinTick(this Symbol symbol, VariableTick variableTick, VariableTickMovemementType direction, double customTickSize, ref double price, ref decimal distanceLeft, ref decimal ticks, bool ignoreFractionalTicks = false)
		{
			if (variableTick == null)
			{
				return;
			}
			decimal passedTicks;
			// If the whole remaining distance fits in this range, it is converted to ticks at this
			// range's step; otherwise only the distance to the border is counted and the rest
			// carries over to the next range.
			decimal newPrice = (decimal)price + (decimal)((direction == VariableTickMovemementType.Right) ? 1 : (-1)) * distanceLeft;
			if (variableTick.CheckPrice((double)newPrice))
			{
				price = (double)newPrice;
				passedTicks = distanceLeft / GetTickStep(symbol, (decimal)variableTick.TickSize, customTickSize, ignoreFractionalTicks);
				distanceLeft = 0m;
			}
			else
			{
				decimal border = (decimal)((direction == VariableTickMovemementType.Right) ? variableTick.RightBorder : variableTick.LeftBorder);
				decimal passedDistance = Math.Abs(border - (decimal)price);
				distanceLeft -= passedDistance;
				price = (double)border;
				passedTicks = passedDistance / GetTickStep(symbol, (decimal)variableTick.TickSize, customTickSize, ignoreFractionalTicks);
			}
			ticks += passedTicks;
		}
	}
	internal static class ConcurrentQueueExtensions
	{
		/// <summary>
		/// Discards items by dequeuing until TryDequeue finds the queue empty.
		/// </summary>
		public static void DequeueAll<T>(this ConcurrentQueue<T> queue)
		{
			T result;
			while (queue.TryDequeue(out result))
			{
			}
		}
	}
	internal class Level1ValueFormatter
	{
		/// <summary>
		/// Shared mutable mode; GetTickStep reads it on every step, so changing it alters offsets
		/// and tick counts everywhere at once.
		/// </summary>
		public static OffsetModeView OffsetMode;

		public static bool AbbreviateLargeValues = true;

		/// <summary>
		/// Abbreviation runs when AbbreviateLargeValues is on or forceHighestPrecision is true.
		/// Thresholds are tested on the absolute value from largest down, so negatives abbreviate
		/// too: 2,345,678 takes the 1,000,000 branch and its suffix, then truncates to 2.3. If the
		/// suffix is null or empty, friendlyText (when given) or the plain ToString result is
		/// returned.
		/// </summary>
		public static string Format(double value, string friendlyText, bool? forceHighestPrecision = null)
		{
			if (AbbreviateLargeValues || (forceHighestPrecision.HasValue && forceHighestPrecision.Value))
			{
				string suffix = qf.냐();
				if (Math.Abs(value) >= 1000000000000.0)
				{
					value /= 1000000000000.0;
					suffix = qf.낧();
				}
				else if (Math.Abs(value) >= 1000000000.0)
				{
					value /= 1000000000.0;
					suffix = qf.냲();
				}
				else if (Math.Abs(value) >= 1000000.0)
				{
					value /= 1000000.0;
					suffix = qf.넂();
				}
				else if (Math.Abs(value) >= 1000.0)
				{
					value /= 1000.0;
					suffix = qf.냏();
				}
				if (!string.IsNullOrEmpty(suffix))
				{
					return Truncate(value, 1).ToString() + qf.냝() + suffix;
				}
			}
			if (!string.IsNullOrEmpty(friendlyText))
			{
				return friendlyText;
			}
			return value.ToString();
		}

		/// <summary>
		/// Cuts digits toward zero instead of rounding: Truncate(2.3456, 1) gives 2.3 and
		/// Truncate(-1.99, 1) gives -1.9.
		/// </summary>
		public static double Truncate(double value, int precision)
		{
			double factor = Math.Pow(10.0, (double)precision);
			return Math.Truncate(value * factor) / factor;
		}
	}
}
