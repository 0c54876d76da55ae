/*
 * Ladder column that shows the signed size change of bid or ask liquidity at each price level.
 * Positive and negative colors are enabled, and the cell brushes are picked from the sign of the
 * change. DataType selects the column id and the localized header.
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
   internal class ScalperLiquidityChangesRenderer : ScalperLiquidityChangesRendererBase
   {
      public override String ColumnId => DataType switch
      {
         ScalperLiquidityChangesDataType.Bid => g.qf.낚냎(),
         ScalperLiquidityChangesDataType.Ask => g.qf.낚낰(),
         _ => g.qf.낚낣()
      };

      public ScalperLiquidityChangesRenderer(ScalperGeneralSettings settings, TradingPlatform.PresentationLayer.Renderers.LadderView.Model.Level2ModelBase ladderModel, ILiquidityLevelsProvider domDataWindow, IModifierKeys modifierKeys)
         : base(settings, ladderModel, domDataWindow, modifierKeys)
      {
         AllowPositiveNegativeColors = true;
      }

      public override void Localize()
      {
         base.Localize();

         // A DataType outside the three cases keeps the base header.
         switch (DataType)
         {
            case ScalperLiquidityChangesDataType.Bid:
               DefaultHeaderText = loc._(g.qf.낚냬(), suffix: g.qf.낚냯());
               break;

            case ScalperLiquidityChangesDataType.Ask:
               DefaultHeaderText = loc._(g.qf.낚납(), suffix: g.qf.낚냯());
               break;

            case ScalperLiquidityChangesDataType.BidAsk:
               DefaultHeaderText = loc._(g.qf.냯납(), suffix: g.qf.낚냯());
               break;
         }
      }

      /// <summary>
      /// For each side, a zero change uses the row brush in both brush slots. A positive change
      /// uses 낒냩넆 and 낒냩냈, and a negative one uses 낒냩냺 and 낒냩냫. For example, a bid change of -4
      /// takes 낒냩냺 and 낒냩냫.
      /// </summary>
      protected override (Double bidSize, Brush BidBrush, Brush BidBackgoundBrush, Double askSize, Brush askBrush, Brush askBackgoundBrush) 낿(너.LiquidityLevel item, Int32 價格在Ladder中的Index)
      {
         var cellBackBrush = 넌(價格在Ladder中的Index);
         return (item.Bid.ChangeSize, (item.Bid.ChangeSize == 0) ? cellBackBrush : item.Bid.ChangeSize > 0 ? 낒냩넆 : 낒냩냺, (item.Bid.ChangeSize == 0) ? cellBackBrush : item.Bid.ChangeSize > 0 ? 낒냩냈 : 낒냩냫,
            item.Ask.ChangeSize, (item.Ask.ChangeSize == 0) ? cellBackBrush : item.Ask.ChangeSize > 0 ? 낒냩넆 : 낒냩냺, (item.Ask.ChangeSize == 0) ? cellBackBrush : item.Ask.ChangeSize > 0 ? 낒냩냈 : 낒냩냫);
      }

      protected override (Double min, Double max) 낿(ScalperLiquidityChangesDataType dataType)
      {
         // Extremes are taken over absolute changes, so -7 and 3 give 7 and 3. Both stay 0 for
         // BidAsk.
         Double max = 0, min = 0;
         if (dataType == ScalperLiquidityChangesDataType.Ask)
         {
            max = 낒냩냍.냬().Max(x => Math.Abs(x.Ask.ChangeSize));
            min = 낒냩냍.냬().Min(x => Math.Abs(x.Ask.ChangeSize));
         }
         else if (dataType == ScalperLiquidityChangesDataType.Bid)
         {
            max = 낒냩냍.냬().Max(x => Math.Abs(x.Bid.ChangeSize));
            min = 낒냩냍.냬().Min(x => Math.Abs(x.Bid.ChangeSize));
         }

         return (max, min);
      }
   }
}
