using System.Collections.Generic;

namespace ImbalanceZones
{
    /// <summary>
    /// Per-bar state keyed by the bar's left time: level imbalances, edge ratios, delta change and
    /// trend counts.
    /// </summary>
    internal class BarImbalanceCache
    {
        /// <summary>
        /// Trend counts start at 1 (the bar itself); the trend logic only chains from the previous
        /// bar while a count still holds this value.
        /// </summary>
        internal const int InitialTrendCount = 1;

        /// <summary>
        /// Keyed by exact double price; entries are reused on repeated updates of the same bar, so
        /// flags from an earlier pass stay until overwritten.
        /// </summary>
        private Dictionary<double, PriceLevelImbalance> priceLevelCache;
        private double ratioLow;
        private double ratioHigh;
        private double deltaChange;
        private int highTrendCount;
        private int lowTrendCount;

        private bool hasTopUnfinishedAuction;
        private bool hasBottomUnfinishedAuction;
        private ZeroPrintType topZero;
        private ZeroPrintType bottomZero;

        /// <summary>
        /// 가격 레벨별 캐시 저장소
        /// </summary>
        public Dictionary<double, PriceLevelImbalance> PriceLevelCache
        {
            get { return priceLevelCache; }
            private set { priceLevelCache = value; }
        }

        /// <summary>
        /// 바의 최저 가격 레벨 대비 바로 위 가격 레벨의 매도 체결량 비율(소수점 둘째 자리 반올림).
        /// </summary>
        public double RatioLow
        {
            get { return ratioLow; }
            internal set { ratioLow = value; }
        }

        /// <summary>
        /// 바의 최고 가격 레벨 대비 바로 아래 가격 레벨의 매수 체결량 비율(소수점 둘째 자리 반올림).
        /// </summary>
        public double RatioHigh
        {
            get { return ratioHigh; }
            internal set { ratioHigh = value; }
        }

        /// <summary>
        /// Total delta of this bar minus the previous bar's; left at its old value when the
        /// previous bar has no volume data.
        /// </summary>
        public double DeltaChange
        {
            get { return deltaChange; }
            internal set { deltaChange = value; }
        }

        /// <summary>
        /// 하이 트렌드 연속 바 수 (고가 상승)
        /// </summary>
        public int HighTrendCount
        {
            get { return highTrendCount; }
            set { highTrendCount = value; }
        }

        /// <summary>
        /// 로우 트렌드 연속 바 수 (저가 하락)
        /// </summary>
        public int LowTrendCount
        {
            get { return lowTrendCount; }
            set { lowTrendCount = value; }
        }


        public bool HasTopUnfinishedAuction
        {
            get { return hasTopUnfinishedAuction; }
            set { hasTopUnfinishedAuction = value; }
        }

        public bool HasBottomUnfinishedAuction
        {
            get { return hasBottomUnfinishedAuction; }
            set { hasBottomUnfinishedAuction = value; }
        }

        public ZeroPrintType TopZero
        {
            get { return topZero; }
            set { topZero = value; }
        }

        public ZeroPrintType BottomZero
        {
            get { return bottomZero; }
            set { bottomZero = value; }
        }

        public BarImbalanceCache()
        {
            PriceLevelCache = new Dictionary<double, PriceLevelImbalance>();

            // Same value as InitialTrendCount; the trend logic compares against that constant.
            HighTrendCount = 1;
            LowTrendCount = 1;
        }
    }
}
