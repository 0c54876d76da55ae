/*
 * Liquidity-changes column whose ColumnId and header follow DataType: bid, ask, or both. For each
 * price level, GetForeBackData picks the text and background brushes for both sides. It compares
 * the previous and current cumulative quantity for the text brush, and uses the sign of ChangeSize
 * for the background brush. The values returned are the current cumulative quantities. CalcDifs
 * returns zero for both differences whatever the type.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;

using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Scalper.Columns;
using TradingPlatform.PresentationLayer.Renderers.LadderView.DrawableDomCells;
using TradingPlatform.PresentationLayer.Renderers.LadderView.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers;

namespace TradingPlatform.PresentationLayer.Plugins.Scalper.Columns
{
    /// <summary>
    ///     Liquidity changes column providing basic visualization.
    ///     Memory-efficient color-based liquidity delta indication.
    /// </summary>
    internal class ScalperLiquidityChangesColumn : ScalperLiquidityChangesColumnBase
    {
        #region Constructors

        public ScalperLiquidityChangesColumn(
            ScalperGeneralSettings settings,
            Level2ModelBase level2Model,
            IndicatorRenderer.ILiquidityIndicator provider,
            IModifierKeys modifierKeys) 
            : base(settings, level2Model, provider, modifierKeys)
        {
        }

        #endregion Constructors

        #region Properties

        public override string ColumnId
        {
            get
            {
                // Any DataType other than Bid or Ask, including unlisted values, maps to the
                // combined id.
                switch (DataType)
                {
                    case ScalperLiquidityChangesDataType.Bid:
                        return Constants.ScalperLiquidityChangesBidColumnId;

                    case ScalperLiquidityChangesDataType.Ask:
                        return Constants.ScalperLiquidityChangesAskColumnId;

                    case ScalperLiquidityChangesDataType.BidAsk:
                    default:
                        return Constants.ScalperLiquidityChangesColumnId;
                }
            }
        }

        #endregion Properties

        #region Public methods

        public override void Localize()
        {
            base.Localize(); 

            // There is no default case, so an unlisted DataType keeps whatever header
            // base.Localize set.
            switch (DataType)
            {
                case ScalperLiquidityChangesDataType.BidAsk:
                    DefaultHeaderText = loc._(Strings.ScalperLiquidityChanges);
                    break;

                case ScalperLiquidityChangesDataType.Bid:
                    DefaultHeaderText = loc._(Strings.ScalperLiquidityChanges2);
                    break;

                case ScalperLiquidityChangesDataType.Ask:
                    DefaultHeaderText = loc._(Strings.ScalperLiquidityChanges3);
                    break;
            }
        }

        #endregion Public methods

        #region Virtual methods

        protected override (double bid, Brush fgBid, Brush bgBid, double ask, Brush fgAsk, Brush bgAsk) GetForeBackData(QuantityLevelsModel abs, int index)
        {
            // The ask side always uses side 0 for its neutral brush, while the bid side passes the
            // row index.
            const int Side = 0;

            // The text brush is neutral when the quantity is unchanged, Increase when it rose and
            // Decrease when it fell. For example, PrevCumulative 100 and Cumulative 150 give
            // IncreaseForeground.
            var string1Foreground = abs.Bid.PrevCumulative == abs.Bid.Cumulative
                ? Foreground(index)
                : abs.Bid.PrevCumulative < abs.Bid.Cumulative
                    ? IncreaseForeground
                    : DecreaseForeground;

            // A level with no previous quantity gets the neutral background. Otherwise a positive
            // ChangeSize gives Increase, and zero or negative gives Decrease.
            var string1Background = abs.Bid.PrevCumulative == 0
                ? Foreground(index)
                : abs.Bid.ChangeSize > 0
                    ? IncreaseBackground
                    : DecreaseBackground;

            // Same comparison as the bid side, applied to the ask quantities.
            var string2Foreground = abs.Ask.PrevCumulative == abs.Ask.Cumulative
                ? Foreground(Side)
                : abs.Ask.PrevCumulative < abs.Ask.Cumulative
                    ? IncreaseForeground
                    : DecreaseForeground;

            var string2Background = abs.Ask.PrevCumulative == 0
                ? Foreground(Side)
                : abs.Ask.ChangeSize > 0
                    ? IncreaseBackground
                    : DecreaseBackground;

            // Returns the current cumulative quantities with their brushes, bid first and ask
            // second.
            return (abs.Bid.Cumulative, string1Foreground, string1Background, abs.Ask.Cumulative, string2Foreground, string2Background);
        }

        protected override (double dif1, double dif2) CalcDifs(ScalperLiquidityChangesDataType type)
        {
            // Both differences are fixed at zero for every data type.
            const double dif1 = 0;
            const double dif2 = 0;

            return (dif1, dif2);
        }

        #endregion Virtual methods
    }
}
