  /*
   * Carries a heartbeat message's time value as a raw string.
   */
  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes;

  public class Heartbeat
  {
      public string time { get; set; }
  }
