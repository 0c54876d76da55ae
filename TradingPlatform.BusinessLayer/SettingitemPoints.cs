namespace TradingPlatform.BusinessLayer
{
    /// <summary>
    /// The points of a drawing (each a row of time and price) as one setting, edited point by point: how many are set,
    /// the symbol's variable tick for the prices, and whether prices may be chosen at all. A copy has its own rows.
    /// </summary>
    public class SettingitemPoints : SettingItem
    {
        public SettingitemPoints()
        { }

        public SettingitemPoints(string name, double[][] value, int sortIndex = 0)
            : base(name, sortIndex)
        {
            this.Value = value;
        }

        /// <summary>How many of the points are set.</summary>
        public int PointsInitialized { get; set; }

        /// <summary>The tick that applies at a price (null: none is known).</summary>
        public Func<double, VariableTick> FindVariableTick { get; set; }

        /// <summary>Prices may be chosen in the editor (a vertical line's points take a time only).</summary>
        public bool EnablePriceSelection { get; set; } = true;

        protected override bool IsValueTypeValid(object value) => value == null || value is double[][];

        public override SettingItem GetCopy()
        {
            var copy = base.GetCopy();
            if (this.Value is double[][] rows)
                copy.Value = rows.Select(r => (double[])r?.Clone()).ToArray();
            return copy;
        }
    }
}
