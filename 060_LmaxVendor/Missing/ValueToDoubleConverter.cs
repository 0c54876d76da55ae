namespace LmaxVendor
{
    /// <summary>WebSiteHelper's name for the toolkit's number reading (LMAXToolKit.ConvertStrToDouble).</summary>
    internal static class ValueToDoubleConverter
    {
        internal static double Create(string text) => LMAXVendor.LMAXToolKit.ConvertStrToDouble(text);
    }
}
