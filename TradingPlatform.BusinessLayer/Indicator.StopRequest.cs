namespace TradingPlatform.BusinessLayer
{
    public abstract partial class Indicator
    {
        /// <summary>Set when the chart removing the indicator asks it to stop its work (read by long calculations).</summary>
        public bool StopRequested { get; private set; }

        public void RaiseRequestToStop() => this.StopRequested = true;
    }
}
