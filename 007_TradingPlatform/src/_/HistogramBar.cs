/*
 * Immutable record of one bar's value range, current value, fill brush and direction, with every
 * property set once by the constructor through private setters.
 */
using System;
using System.Drawing;

namespace 너
{
   internal class HistogramBar
   {
      public Double MinValue { get; private set; }
      public Double MaxValue { get; private set; }
      public Double CurrentValue { get; private set; }
      public Brush Brush { get; private set; }
      public 너냝 Direction { get; private set; }

      public HistogramBar(Double minValue, Double maxValue, Double currentValue, Brush brush, 너냝 direction)
      {
         MinValue = minValue;
         MaxValue = maxValue;
         CurrentValue = currentValue;
         Brush = brush;
         Direction = direction;
      }
   }
}
