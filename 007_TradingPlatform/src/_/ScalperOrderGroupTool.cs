/*
 * Groups several scalper order tools shown together and acts on them as one. Its info text shows
 * the summed order quantity and, when any limit order among the children reports a queue volume,
 * the smallest one. A dragged price is pushed to every child, and 낿() either forwards to a lone
 * child or gathers the children's orders for a single cancel confirmation. Once confirmed, the
 * cancel runs on a background task. Close and drag permissions are derived from the children.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using 넎;
using 냤;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ObjectView;
using TradingPlatform.PresentationLayer.Renderers.Scalper;
using 너;
using 난;

namespace 너
{
    internal sealed class ScalperOrderGroupTool : 넎.ScalperToolGroupBase<냤.ScalperOrderTool>
    {
        /// <summary>
        /// Closing is allowed only when no child forbids it; an empty group allows it.
        /// </summary>
        public override bool AllowClose => !낒넑냯.Any(a => !a.AllowClose);

        /// <summary>
        /// Drag is checked only on the children from 낭(), that is, those whose own ChildObjects collection
        /// is empty.
        /// </summary>
        public override bool AllowDrag => 낭().All(a => a.AllowDrag);

        protected override IEnumerable<TextComponent> ToolInfoText
        {
            get
            {
                // The label sits at position 0. The quantity at position 1 is the sum of the
                // children's OrderQty, or NaN when the collection is null, formatted in lots
                // depending on the symbol type.
                var components = new List<TextComponent>
                {
                    new TextComponent
                    {
                        Text = ownerRenderer.낒냩남.Qty,
                        PositionIndex = 0,
                        ShowPriority = 2
                    },

                    new TextComponent
                    {
                        Text = ownerRenderer.Symbol.FormatQuantity(낒넑냯?.Sum(a=>a.OrderQty) ?? double.NaN, Application.Instance.NeedDisplayQuantityInLots(ownerRenderer.Symbol.SymbolType), false),
                        PositionIndex = 1,
                        ShowPriority = 4,
                        Separator = true
                    }
                    };

                // double.MaxValue marks that no queue volume has been found. For children
                // reporting 500, 200 and NaN, the loop ends with 200, and only then are the queue
                // components added.
                var minQueueVolume = double.MaxValue;
                foreach (var tool in 낒넑냯)
                {
                    if (tool == null)
                        continue;

                    var orderTool = tool;

                    // Only limit orders have a queue position. Tools of type 냤.ScalperSlTpToolBase are skipped.
                    if (tool is 냤.ScalperSlTpToolBase || orderTool.Order.OrderType.Behavior != OrderTypeBehavior.Limit)
                        continue;

                    var queueVolume = orderTool.너();

                    // Values that IsNanOrDefault flags are skipped, so they never become the
                    // minimum.
                    if(queueVolume.IsNanOrDefault())
                        continue;

                    minQueueVolume = Math.Min(queueVolume, minQueueVolume);
                }

                if (minQueueVolume != double.MaxValue)
                {
                    // In Indicator display mode the queue components go on vertical level 1; every
                    // other mode uses level 0.
                    var verticalLevel = ownerRenderer.PositionInQueueDisplayingType == TradingPlatform.PresentationLayer.Renderers.Scalper.Model.PositionInQueueDisplayingType.Indicator ? 1 : 0;
                    components.Add(new TextComponent
                    {
                        Text = ownerRenderer.낒냩남.Queue ?? g.qf.냐(),
                        PositionIndex = 2,
                        ShowPriority = 1,
                        VerticalLevel = verticalLevel,
                    });
                    components.Add(new TextComponent
                    {
                        Text = ownerRenderer.Symbol.FormatQuantity(minQueueVolume, Application.Instance.NeedDisplayQuantityInLots(ownerRenderer.Symbol.SymbolType), false) ?? g.qf.냐(),
                        PositionIndex = 2,
                        ShowPriority = 3,
                        VerticalLevel = verticalLevel,
                        Separator = true
                    });
                }

                return components;
            }
        }

        public override double CurrentDraggedPrice
        {
            // The getter reports only the first child's value, which the setter keeps equal across
            // all children; an empty group gives NaN.
            get => 낒넑냯.FirstOrDefault()?.CurrentDraggedPrice ?? double.NaN;
            set
            {
                if (낒넑냯 == null)
                    return;
                foreach (var tool in 낒넑냯)
                {
                    tool.CurrentDraggedPrice = value;
                }
            }
        }

        public ScalperOrderGroupTool(TradingObjectsRendererBase context) : base(context)
        {
        }

        public override void 낿()
        {
            // A single child is handled by its own 낿(), with no group confirmation.
            if (낒넑냯.Count == 1)
            {
                낒넑냯[0].낿();
                return;
            }
            var orders = new List<IOrder>();
            foreach (var tool in 낒넑냯)
            {
                // Children with an order are collected for one confirmation. Children without one
                // are handled individually through their own 낿().
                if (tool.Order is not null)
                    orders.Add(tool.Order);
                else
                    tool.낿();
            }
            
            ConfirmCancel(orders);
        }

        public override void 낒()
        {
            // 낒() is forwarded to every child in turn.
            foreach (var tool in 낒넑냯)
            {
                tool.낒();
            }
        }

        /// <summary>
        /// ToArray takes a snapshot, so later changes to the children do not change an earlier
        /// result.
        /// </summary>
        public IEnumerable<VisibleObject> 낭() => 낒넑냯.Where(a => !a.ChildObjects.Any()).ToArray();

        private void ConfirmCancel(List<IOrder> orders)
        {
            // When any child forbids closing, no dialog is shown and nothing is cancelled.
            if(!AllowClose)
                return;
            Application.Instance.Notifications.ShowConfirmation(
                g.qf.낒낷(),
                a =>
                {
                    if (a == MessageBoxResult.Yes)
                    {
                        // Only a Yes answer proceeds. The list passes through ownerRenderer.낿, and
                        // only the Order instances in its result are cancelled, inside a started
                        // Task, so the callback does not wait for the cancel call.
                        var ordersToCancel = ownerRenderer.낿(orders);
                        Task.Factory.StartNew(() => Core.Instance.AdvancedTradingOperations.CancelOrders(ordersToCancel.OfType<Order>().ToArray(), g.qf.냯냄()));
                    }
                }, g.qf.낒냂());
        }
    }
}
