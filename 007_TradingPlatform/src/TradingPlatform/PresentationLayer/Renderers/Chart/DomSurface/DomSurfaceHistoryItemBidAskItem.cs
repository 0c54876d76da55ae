/*
 * Holds an immutable price and size pair copied from a Level2Item. Equality, hashing and the ==
 * and != operators all compare both doubles, and ToString prints them in a record-like form.
 */
using System;
using System.Collections.Generic;
using System.Text;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.DomSurface
{
 public readonly struct DomSurfaceHistoryItemBidAskItem : IEquatable<DomSurfaceHistoryItemBidAskItem>
 {
  /// <summary>
  /// Only Price and Size are copied; every other field of the Level2Item is dropped.
  /// </summary>
  public DomSurfaceHistoryItemBidAskItem(Level2Item item)
  {
   price = item.Price;
   size = item.Size;
  }

  public double Price => price;

  public double Size => size;

  public override string ToString()
  {
   var builder = new StringBuilder();

   builder.Append(nameof(DomSurfaceHistoryItemBidAskItem));
   builder.Append(" {");
   // PrintMembers always returns true, so a space always comes before the closing brace, giving
   // for example "DomSurfaceHistoryItemBidAskItem { Price=1.5, Size=3 }".
   if (PrintMembers(builder))
   {
    builder.Append(' ');
   }

   builder.Append('}');

   return builder.ToString();
  }

  private bool PrintMembers(StringBuilder builder)
  {
   builder.Append("Price=");
   builder.Append(Price);
   builder.Append(", Size=");
   builder.Append(Size);

   return true;
  }

  public static bool operator != (DomSurfaceHistoryItemBidAskItem left, DomSurfaceHistoryItemBidAskItem right)
  {
   return !(left == right);
  }

  public static bool operator == (DomSurfaceHistoryItemBidAskItem left, DomSurfaceHistoryItemBidAskItem right)
  {
   return left.Equals(right);
  }

  public override int GetHashCode()
  {
   // The price hash is scaled by a constant before the size hash is added, so swapping price and
   // size normally changes the hash.
   return EqualityComparer<double>.Default.GetHashCode(price) * -1521134295
    + EqualityComparer<double>.Default.GetHashCode(size);
  }

  public override bool Equals(object obj)
  {
   return obj is DomSurfaceHistoryItemBidAskItem && Equals((DomSurfaceHistoryItemBidAskItem)obj);
  }

  public bool Equals(DomSurfaceHistoryItemBidAskItem other)
  {
   // EqualityComparer<double>.Default uses double.Equals, which treats NaN as equal to NaN, unlike
   // the == operator on doubles.
   return EqualityComparer<double>.Default.Equals(price, other.price) && EqualityComparer<double>.Default.Equals(size, other.size);
  }

  private readonly double price;
  private readonly double size;
 }
}
