/*
 * TaiPanOrderBookItem is one price level of a book. Its setters are private, so only the
 * constructor assigns price, volume and time.
 */
namespace TaiPanVendor.RTD.Models;

public struct TaiPanOrderBookItem
{
	public double Price { readonly get; private set; }
	public double Volume { readonly get; private set; }
	public DateTime Time { readonly get; private set; }

	public TaiPanOrderBookItem(double price, double volume, DateTime time)
	{
		this.Price = price;
		this.Volume = volume;
		this.Time = time;
	}
}
