namespace TradingPlatform.BusinessLayer
{
    public partial class SelectItem
    {
        /// <summary>The item's value as a whole number (an enum or integer value; -1 where the value is not one).</summary>
        public int Index => this.Value switch
        {
            int i => i,
            long l => (int)l,
            Enum e => Convert.ToInt32(e),
            _ => -1
        };
    }
}
