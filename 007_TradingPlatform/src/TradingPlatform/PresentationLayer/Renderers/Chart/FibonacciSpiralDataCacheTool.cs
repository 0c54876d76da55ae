using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using System.Collections.Generic;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    /// <summary>
    /// Represents a custom implementation of the FibonacciSpiralDataCache class.
    /// </summary>
    public class FibonacciSpiralDataCacheTool : DataCacheTool
    {
        /// <inheritdoc cref="DataCacheToolBase.Type" />
        public override DrawingType Type => DrawingType.FibonacciSpiral;
        /// <summary>
        /// The direction
        /// </summary>
        public int direction;
        /// <summary>
        /// The k_spiral
        /// </summary>
        public double k_spiral;
        /// <summary>
        /// Is the trend line shown
        /// </summary>
        private bool trendLineShowed;
        /// <summary>
        /// Is the trend line shown
        /// </summary>
        public bool TrendLineShowed
        {
            get => trendLineShowed;
            private set => trendLineShowed = value;
        }

        /// <summary>
        /// Initializes a new instance of the FibonacciSpiralDataCache class.
        /// </summary>
        public FibonacciSpiralDataCacheTool()
        {
            // 222 = 2 user anchors (MaxPointsCount) + 220 additional points
            // (AdditionalPointsCount). Change this together with those overrides.
            InitPoints(222);
        }

        /// <inheritdoc />
        protected override void InitBlock()
        {
            base.InitBlock();
            direction = 1;
            // Growth factor of the spiral, the golden ratio to three decimals.
            k_spiral = 1.618;
            // The trend line is shown by default; only the Settings setter changes this
            // afterwards.
            TrendLineShowed = true;
        }

        /// <inheritdoc cref="DataCacheTool.Settings" />
        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;
                settings.Add(new SettingItemBoolean(nameof(TrendLineShowed), TrendLineShowed, 2) { Text = "Show trend line".Localize() });
                return settings;
            }
            set
            {
                base.Settings = value;
                Dictionary<string, SettingItem> settings = new SettingsHolder(value);
                // A missing key leaves the current visibility unchanged.
                if (settings.TryGetValue(nameof(TrendLineShowed), out SettingItem number2))
                {
                    this.TrendLineShowed = (bool)number2.Value;
                }
            }
        }

        /// <inheritdoc cref="DataCacheTool.MaxPointsCount" />
        public override int MaxPointsCount => 2;
        /// <inheritdoc cref="DataCacheTool.MinPointsCount" />
        public override int MinPointsCount => 2;
        /// <inheritdoc cref="DataCacheTool.AdditionalPointsCount" />
        public override int AdditionalPointsCount => 220;
    }
}
