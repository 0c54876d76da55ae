/*
 * Ladder column that shows, per price level, how many times bid or ask liquidity changed. DataType
 * selects the column id and the localized header. Cells use no positive or negative coloring, so
 * every cell gets the row's own background brush from 넌.
 */
using 너;
using 난;
using System;
using System.Drawing;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Renderers.LiqidationChangesRenderers;

namespace 냤
{
   internal class ScalperLiquidityChangesNumbersRenderer : ScalperLiquidityChangesRendererBase
   {
      public override String ColumnId => DataType switch
      {
         ScalperLiquidityChangesDataType.Bid => g.qf.낺낞(),
         ScalperLiquidityChangesDataType.Ask => g.qf.낺낮(),
         _ => g.qf.낚낿(),
      };

      public ScalperLiquidityChangesNumbersRenderer(ScalperGeneralSettings settings, TradingPlatform.PresentationLayer.Renderers.LadderView.Model.Level2ModelBase ladderModel, ILiquidityLevelsProvider domDataWindow, IModifierKeys modifierKeys)
         : base(settings, ladderModel, domDataWindow, modifierKeys)
      {
         낒냩넉 = false;
         AllowPositiveNegativeColors = false;
      }

      /// <summary>
      /// A DataType outside the three cases leaves the header set by the base class.
      /// </summary>
      public override void Localize()
      {
         base.Localize();

         switch (DataType)
         {
            case ScalperLiquidityChangesDataType.Bid:
               DefaultHeaderText = loc._(g.qf.낚넌(), suffix: g.qf.낚낭());
               break;

            case ScalperLiquidityChangesDataType.Ask:
               DefaultHeaderText = loc._(g.qf.낚냶(), suffix: g.qf.낚낭());
               break;

            case ScalperLiquidityChangesDataType.BidAsk:
               DefaultHeaderText = loc._(g.qf.낚낒(), suffix: g.qf.낚낭());
               break;
         }
      }

      /// <summary>
      /// The count is returned whatever its value. The brush slot on each side gets the row brush,
      /// and the background slot gets 낒냩냹.
      /// </summary>
      protected override (Double bidSize, Brush BidBrush, Brush BidBackgoundBrush, Double askSize, Brush askBrush, Brush askBackgoundBrush) 낿(너.LiquidityLevel item, Int32 價格在Ladder中的Index)
      {
         var cellBackBrush = 넌(價格在Ladder中的Index);
         return (item.Bid.LiquidityChangesCount,
            cellBackBrush, 낒냩냹,
            item.Ask.LiquidityChangesCount,
            cellBackBrush, 낒냩냹);
      }

      /// <summary>
      /// change size should be ingored to compute minMax
      /// </summary>
      protected override (Double min, Double max) 낿(ScalperLiquidityChangesDataType dataType)
      {
         // Both stay 0 for BidAsk. For Bid or Ask, the extremes are taken over absolute counts, so
         // counts -3, 1 and 5 give 5 and 1.
         Double max = 0, min = 0;
         if (dataType == ScalperLiquidityChangesDataType.Ask)
         {
            max = 낒냩냍.냬().Max(x => Math.Abs(x.Ask.LiquidityChangesCount));
            min = 낒냩냍.냬().Min(x => Math.Abs(x.Ask.LiquidityChangesCount));
         }
         else if (dataType == ScalperLiquidityChangesDataType.Bid)
         {
            max = 낒냩냍.냬().Max(x => Math.Abs(x.Bid.LiquidityChangesCount));
            min = 낒냩냍.냬().Min(x => Math.Abs(x.Bid.LiquidityChangesCount));
         }

         return (max, min);
      }
   }
}
