/*
 * Holds optional common, long and short leverage values for a symbol.
 */
namespace BybitV5API.API.Models;

public class BybitLeverage
{
	public double? Common { get; set; }

	public double? Long { get; set; }

	public double? Short { get; set; }
}
