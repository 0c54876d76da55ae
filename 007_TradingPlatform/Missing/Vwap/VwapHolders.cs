// VWAP: the hidden string holder the VWAP forward extensions and alerts read (a log message, the
// alert keys of the VWAP line and of a band's lower line); its texts are absent, so each returns a marker made from its
// own name (the keys stay distinct, so the alerts are still told apart).
internal static class 정적
{
    internal static string Anomaly => "{정적.Anomaly}";
    internal static string Vwap => "{정적.Vwap}";
    internal static string VwapDeviation => "{정적.VwapDeviation}";
}
