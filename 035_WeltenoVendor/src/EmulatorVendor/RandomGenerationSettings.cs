/*
 * Holds the limits the random generators read: price step range, a price ceiling and floor that
 * are skipped when NaN, and volume and tick ranges.
 */
using System.Text.Json.Serialization;

namespace EmulatorVendor;

public class RandomGenerationSettings
{
	#region Properties

	public double MaxPriceChange { get; set; }

	public double MinPriceChange { get; set; }

	public double PriceSupremum { get; set; }

	public double PriceInfinum { get; set; }

	public double MaxVolume { get; set; }

	public double MinVolume { get; set; }

	public double MaxTicks { get; set; }

	public double MinTicks { get; set; }

	#endregion
}
