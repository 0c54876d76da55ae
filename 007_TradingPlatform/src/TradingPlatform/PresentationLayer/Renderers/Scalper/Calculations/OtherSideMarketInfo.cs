namespace TradingPlatform.PresentationLayer.Renderers.Scalper.Calculations
{
    /// <summary>
    /// Data for Calculation class
    /// </summary>
    internal class OtherSideMarketInfo
    {
        #region Properties

        private double prevSize = 0;
        private double changeSize = 0;
        private double prevChangeSize = 0;
        private int liquidityChangesCount = 0;
        private int prevLiquidityChangesCount = 0;
        private double cumulative = 0.0;
        private double prevCumulative = 0.0;

        /// <summary>
        /// A value of the Size
        /// </summary>
        public double PrevSize { get => prevSize; internal set => prevSize = value; }
        /// <summary>
        /// A difference between the <see cref="PrevSize"/> and the <see cref="Size"/>
        /// </summary>
        public double ChangeSize
        {
            get => changeSize;
            set
            {
                // Each write shifts the old value into PrevChangeSize, so setting the same value
                // twice leaves both equal.
                PrevChangeSize = changeSize;
                changeSize = value;
            }
        }

        /// <summary>
        /// A value of the <see cref="ChangeSize"/>
        /// </summary>
        public double PrevChangeSize { get => prevChangeSize; private set => prevChangeSize = value; }

        /// <summary>
        /// A number of changes in the Liquidity
        /// </summary>
        public int LiquidityChangesCount { get => liquidityChangesCount; internal set
            {
                // Every assignment shifts the previous count into PrevLiquidityChangesCount before
                // storing the new one.
                PrevLiquidityChangesCount = liquidityChangesCount;
                liquidityChangesCount = value;
            }
        }
        /// <summary>
        /// A value of the <see cref="LiquidityChangesCount"/>
        /// </summary>
        public int PrevLiquidityChangesCount { get => prevLiquidityChangesCount; private set => prevLiquidityChangesCount = value; }

        /// <summary>
        /// A value of the <see cref="TradingPlatform.BusinessLayer.MarketInfo.Liquidity" />
        /// </summary>
        public double Cumulative { get => cumulative; internal set
            {
                // Every assignment keeps the old value in PrevCumulative, so a single write of 5
                // over 3 gives Cumulative 5 and PrevCumulative 3.
                PrevCumulative = cumulative;
                cumulative = value;
            }
        }

        /// <summary>
        /// A value of the the <see cref="Cumulative"/>
        /// </summary>
        public double PrevCumulative { get => prevCumulative; private set => prevCumulative = value; }
        
        #endregion


        internal void ResetChangeSize()
        {
            // Assigning through the setter first copies the old value into the previous field, so
            // it must be zeroed explicitly afterwards.
            ChangeSize = 0;
            PrevChangeSize = 0;
        }

        internal void ResetLiquidityChangesCount()
        {
            // The setter moves the old count into the previous field; the next line clears it so
            // both end at zero.
            LiquidityChangesCount = 0;
            PrevLiquidityChangesCount = 0;
        }

        internal void ResetCumulative()
        {
            // Order matters: zeroing PrevCumulative before Cumulative would let the setter copy
            // the old value back into it.
            Cumulative = 0;
            PrevCumulative = 0;
        }


    }
}
