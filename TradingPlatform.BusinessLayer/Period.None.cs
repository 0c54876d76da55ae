namespace TradingPlatform.BusinessLayer
{
    public partial struct Period
    {
        /// <summary>No period (the chart model's "none" range: a zero length).</summary>
        public static Period NONE => default;
    }
}
