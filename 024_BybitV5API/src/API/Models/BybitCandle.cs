/*
 * OHLC candle with no JSON attributes, so it is filled in code; Volume and Turnover may be left
 * null.
 */
using System;

namespace BybitV5API.API.Models;

public class BybitCandle {
  public DateTime Time { get; set; }
  public double Open { get; set; }
  public double High { get; set; }
  public double Low { get; set; }
  public double Close { get; set; }
  public double? Volume { get; set; }
  public double? Turnover { get; set; }
}
