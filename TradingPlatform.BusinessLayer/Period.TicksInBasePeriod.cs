namespace TradingPlatform.BusinessLayer
{
    public partial struct Period
    {
        /// <summary>The ticks of one base period (the TPO chart's initial balance: 3 × one hour's ticks).</summary>
        public static long TicksInBasePeriod(BasePeriod basePeriod) => new Period(basePeriod, 1).Ticks;
    }
}
