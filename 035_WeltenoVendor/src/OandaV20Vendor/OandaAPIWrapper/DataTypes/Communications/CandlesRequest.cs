  /*
   * Holds the parameters of a candle query as public fields without JSON names. The nullable
   * fields let a caller leave a parameter unset, while from and to are plain DateTime values that
   * are always present.
   */
  using System;
  using System.Reflection;

  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      [Obfuscation(ApplyToMembers = true, Exclude = true)]
      sealed class CandlesRequest
      {
          public string InstrumentId;
          public string price;
          public GranularityEnum? granularity;
          public int? count;
          public DateTime from;
          public DateTime to;
          public bool? smooth;
          public bool? includeFirst;
          public int? dailyAlignment;
          public string alignmentTimezone;
          public DayOfWeek? weeklyAlignment;
      }
  }
