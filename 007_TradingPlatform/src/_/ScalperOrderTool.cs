/*
 * Draws one working order on the scalper price ladder and turns mouse actions on it into order
 * requests. The label text shows the order type flag and the remaining quantity. For Limit orders,
 * when the renderer has a queue calculator, it also shows the volume ahead. When a drag ends, 낒
 * builds a ModifyOrderRequestParameters for the dropped price and keeps it in 낒낻냜. It shifts
 * absolute SL/TP brackets by the same tick distance, asks for confirmation, and sends the modify
 * on a worker task. 낿() asks to cancel the order and sends the cancel off the UI thread. The
 * Allow* flags combine the renderer's mouse-trading switch, PendingModify and live
 * TradingOperations checks.
 */
namespace 냤
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Scalper;
    using 난;
    using 너;
    using 넎;
    using 냣;
    using System;
    using System.Collections.Generic;
    using System.Threading.Tasks;

    internal class ScalperOrderTool : 넎.ScalperTradingObjectToolBase
    {
        /// <summary>
        /// Set once in the constructor; nearly every member reads through it.
        /// </summary>
        public TradingPlatform.BusinessLayer.IOrder Order;
        /// <summary>
        /// Request built by the latest drag in 낒. 냭 reads it for the confirmation text, doAction
        /// sends it, and confirmAction checks its OrderType, so it must be assigned before the
        /// confirmation is shown.
        /// </summary>
        protected TradingPlatform.BusinessLayer.OrderRequestParameters 낒낻냜;
        /// <summary>
        /// Evaluated once in the constructor from two RulesManager checks and never refreshed. A
        /// null order gives false.
        /// </summary>
        private readonly bool isMoveAllowedByRules;

        public override string Id => this.Order.Id;

        public virtual double OrderQty => this.Order.RemainingQuantity;

        /// <summary>
        /// Price at which the order is drawn: the trigger price for Stop, StopLimit and
        /// TrailingStop, otherwise the limit price. For example, a StopLimit with trigger 100 and
        /// limit 101 sits at 100.
        /// </summary>
        public override double ValidPrice
        {
            get
            {
                double result;
                switch (this.Order.OrderType.Behavior)
                {
                    case OrderTypeBehavior.Stop:
                    case OrderTypeBehavior.StopLimit:
                    case OrderTypeBehavior.TrailingStop:
                        result = this.Order.TriggerPrice;
                        break;
                    default:
                        result = this.Order.Price;
                        break;
                }
                return result;
            }
        }

        internal override TradingPlatform.BusinessLayer.Side? ToolSide => this.Order.Side;

        /// <summary>
        /// Indexes 0 and 1 carry the type flag and the remaining quantity. The queue label and the
        /// volume ahead (indexes 2 and 3) are added only for Limit orders, and only when a
        /// PositionInQueueCalculator exists.
        /// </summary>
        protected override IEnumerable<TextComponent> ToolInfoText
        {
            get
            {
                var result = new List<TextComponent>
                {
                    new TextComponent
                    {
                        Text = this.ownerRenderer.낒냩남.ResolveFlag(this.Order.OrderTypeId),
                        PositionIndex = 0u,
                        ShowPriority = 2u
                    }
                };
                if (this.Order == null)
                {
                    return result;
                }
                result.Add(new TextComponent
                {
                    Text = this.Order.Symbol.FormatQuantity(this.OrderQty, TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(this.Order.Symbol.SymbolType)),
                    PositionIndex = 1u,
                    ShowPriority = 4u,
                    Separator = true
                });
                if (this.ownerRenderer.PositionInQueueCalculator != null && this.Order.OrderType.Behavior == OrderTypeBehavior.Limit)
                {
                    // Both queue components go on vertical level 1 in Indicator display mode and
                    // on level 0 otherwise, so they stay together.
                    int verticalLevel = this.ownerRenderer.PositionInQueueDisplayingType == TradingPlatform.PresentationLayer.Renderers.Scalper.Model.PositionInQueueDisplayingType.Indicator ? 1 : 0;
                    result.Add(new TextComponent
                    {
                        Text = this.ownerRenderer.낒냩남.Queue ?? g.qf.냐(),
                        PositionIndex = 2u,
                        ShowPriority = 1u,
                        VerticalLevel = verticalLevel
                    });
                    result.Add(new TextComponent
                    {
                        Text = this.Order.Symbol.FormatQuantity(this.ownerRenderer.PositionInQueueCalculator.GetVolumeAhead(this.Order as TradingPlatform.BusinessLayer.Order), TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(this.Order.Symbol.SymbolType)) ?? g.qf.냐(),
                        PositionIndex = 3u,
                        ShowPriority = 3u,
                        VerticalLevel = verticalLevel,
                        Separator = true
                    });
                }
                return result;
            }
        }

        public ScalperOrderTool(TradingPlatform.BusinessLayer.IOrder order, TradingObjectsRendererBase owner)
            : base(owner)
        {
            this.Order = order;
            // OnThemeChanged runs after Order is set, in case it reads the order.
            this.OnThemeChanged();
            // Both rule checks must return Allowed. The result feeds AllowDrag through the cached
            // field.
            this.isMoveAllowedByRules = this.Order != null && TradingPlatform.BusinessLayer.Core.Instance.RulesManager.IsAllowed(g.qf.낤넌(), this.Order.Account, this.Order.Symbol, this.Order.OrderType).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed && TradingPlatform.BusinessLayer.Core.Instance.RulesManager.IsAllowed(g.qf.낤낰(), this.Order.Account, this.Order.Symbol, this.Order.OrderType).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
        }

        /// <summary>
        /// Local flags are tested before the live After_MoveOrder check. PendingModify blocks a
        /// second drag while a modify from the previous one is still in progress.
        /// </summary>
        public override bool AllowDrag
        {
            get
            {
                if (this.PendingModify)
                {
                    return false;
                }
                if (!this.ownerRenderer.IsMouseTraidingOn)
                {
                    return false;
                }
                if (!this.isMoveAllowedByRules)
                {
                    return false;
                }
                return TradingPlatform.BusinessLayer.TradingOperations.IsAllowed(TradingPlatform.BusinessLayer.TradingOperation.After_MoveOrder, new TradingPlatform.BusinessLayer.TradingOperationParameters
                {
                    Order = this.Order
                }).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
            }
        }

        /// <summary>
        /// Unlike AllowDrag, this does not check PendingModify or the cached rule result; only
        /// mouse trading and After_CancelOrder decide it.
        /// </summary>
        public override bool AllowClose
        {
            get
            {
                if (!this.ownerRenderer.IsMouseTraidingOn)
                {
                    return false;
                }
                return TradingPlatform.BusinessLayer.TradingOperations.IsAllowed(TradingPlatform.BusinessLayer.TradingOperation.After_CancelOrder, new TradingPlatform.BusinessLayer.TradingOperationParameters
                {
                    Order = this.Order
                }).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
            }
        }

        /// <summary>
        /// Adding a TP needs no pending modify, mouse trading on, and the renderer's AllowNewSLTP,
        /// before the order-level TP permission is asked.
        /// </summary>
        protected override bool AllowTP
        {
            get
            {
                if (this.PendingModify)
                {
                    return false;
                }
                if (!this.ownerRenderer.IsMouseTraidingOn)
                {
                    return false;
                }
                if (!this.ownerRenderer.AllowNewSLTP)
                {
                    return false;
                }
                return TradingPlatform.BusinessLayer.TradingOperations.IsOrderTpAllowed(new TradingPlatform.BusinessLayer.TradingOperationParameters
                {
                    Order = this.Order
                }).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
            }
        }

        /// <summary>
        /// Same gates as AllowTP, ending with the order-level SL permission.
        /// </summary>
        protected override bool AllowSL
        {
            get
            {
                if (this.PendingModify)
                {
                    return false;
                }
                if (!this.ownerRenderer.IsMouseTraidingOn)
                {
                    return false;
                }
                if (!this.ownerRenderer.AllowNewSLTP)
                {
                    return false;
                }
                return TradingPlatform.BusinessLayer.TradingOperations.IsOrderSlAllowed(new TradingPlatform.BusinessLayer.TradingOperationParameters
                {
                    Order = this.Order
                }).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
            }
        }

        protected override bool AlreadyHasTp => this.Order.TakeProfit != null;

        protected override bool AlreadyHasSl => this.Order.StopLoss != null;

        /// <summary>
        /// Merges this tool with another one at the same spot. The same order Id returns the other
        /// tool, so duplicates collapse into one. Two different orders go into a new
        /// ScalperOrderGroupTool, which is given other first and then this. A position tool yields
        /// a new 냣넆 holding both. Anything else is left to the base class.
        /// </summary>
        public override 난.VisibleObject 낿(난.VisibleObject other)
        {
            if (other is ScalperOrderTool)
            {
                if (this.Id == other.Id)
                {
                    return other;
                }
                var orderGroup = new global::너.ScalperOrderGroupTool(this.ownerRenderer);
                ((난.VisibleObject)orderGroup).낿(other);
                ((난.VisibleObject)orderGroup).낿(this);
                orderGroup.OnThemeChanged();
                return orderGroup;
            }
            if (other is ScalperPositionTool)
            {
                var mixedGroup = new 냣.냣넆(this.ownerRenderer);
                mixedGroup.낿(other);
                mixedGroup.낿(this);
                return mixedGroup;
            }
            return base.낿(other);
        }

        /// <summary>
        /// Ends a drag. Fake tools do nothing here, because their real counterpart lives in the 낒냩난
        /// renderer.
        /// </summary>
        public override void 낒()
        {
            TradingPlatform.BusinessLayer.Symbol symbol;
            TradingPlatform.BusinessLayer.ModifyOrderRequestParameters modifyOrderParams;
            if (this.Fake)
            {
                return;
            }
            var draggedPrice = this.CurrentDraggedPrice;
            // A NaN dragged price means no move was made. The tool is passed back to the renderer
            // at its current ValidPrice, the children's dragged prices are cleared, and no request
            // is sent.
            if (double.IsNaN(draggedPrice))
            {
                this.ownerRenderer.낿(this.ValidPrice, this);
                foreach (난.VisibleObject child in this.ChildObjects)
                {
                    child.CurrentDraggedPrice = double.NaN;
                    ((냣.IDraggableObject)child).낒();
                }
                return;
            }
            // Set before the prompt, so AllowDrag, AllowTP and AllowSL refuse further actions
            // while the modify is being confirmed or sent.
            this.PendingModify = true;
            this.ownerRenderer.낿(draggedPrice, this);
            // Children are reported to the 낒냩난 renderer when there is one, otherwise to the owner
            // renderer; confirmAction uses the same choice.
            foreach (난.VisibleObject child in this.ChildObjects)
            {
                (this.ownerRenderer.낒냩난 ?? this.ownerRenderer).낿(child.CurrentDraggedPrice, child);
            }
            // Runs after the modify returns or after the prompt is refused. It clears
            // PendingModify only when the renderer's 낒 returns true for the dragged price. It then
            // clears the dragged prices of this tool and each child.
            Action confirmAction = () =>
            {
                if (this.낒낻냜.OrderType == null)
                {
                    return;
                }
                if (double.IsNaN(draggedPrice) || this.ownerRenderer.낒(draggedPrice, this))
                {
                    this.ownerRenderer.낿(this.ValidPrice, this);
                    this.PendingModify = false;
                }
                this.CurrentDraggedPrice = double.NaN;
                foreach (난.VisibleObject child in this.ChildObjects)
                {
                    (this.ownerRenderer.낒냩난 ?? this.ownerRenderer).낒(child.CurrentDraggedPrice, child);
                    child.CurrentDraggedPrice = double.NaN;
                    child.ParentDraggedPrice = double.NaN;
                    ((냣.IDraggableObject)child).낒();
                }
            };
            // Set to doAction on the first Yes, so later Yes results start the same delegate.
            Action confirmoptAction = null;
            // Runs on a worker thread and resets the visuals once the modify returns, whether it
            // succeeded or not.
            Action doAction = () =>
            {
                TradingPlatform.BusinessLayer.Core.Instance.ModifyOrder(this.낒낻냜 as TradingPlatform.BusinessLayer.ModifyOrderRequestParameters);
                confirmAction();
            };
            // Yes sends the modify on a new task. Any other answer runs confirmAction right away
            // on the calling thread, so the tool and its children are reset without a request.
            TradingPlatform.PresentationLayer.Plugins.MessageBoxCallback confirmCallback = result =>
            {
                if (result == TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
                {
                    Task.Factory.StartNew(confirmoptAction ?? (confirmoptAction = doAction));
                    return;
                }
                confirmAction();
            };
            // Price the order is moving from, taken from the same field the switch below
            // overwrites. The bracket shift uses it.
            var previousPrice = 0.0;
            symbol = this.Order.Symbol;
            modifyOrderParams = new TradingPlatform.BusinessLayer.ModifyOrderRequestParameters(this.Order)
            {
                SendingSource = this.ownerRenderer.SourceTitle
            };
            // Which request field gets the dropped price depends on the order behavior, matching
            // the field ValidPrice draws from.
            switch (this.Order.OrderType.Behavior)
            {
                case TradingPlatform.BusinessLayer.OrderTypeBehavior.Stop:
                    modifyOrderParams.TriggerPrice = draggedPrice;
                    previousPrice = this.Order.TriggerPrice;
                    break;
                case TradingPlatform.BusinessLayer.OrderTypeBehavior.TrailingStop:
                    modifyOrderParams.TriggerPrice = draggedPrice;
                    // The trail offset is recomputed in ticks against the market: from Ask to the
                    // new trigger for a buy, from the new trigger to Bid for a sell.
                    modifyOrderParams.TrailOffset = (this.Order.Side == TradingPlatform.BusinessLayer.Side.Buy) ? (symbol.CalculateTicks(symbol.Ask, draggedPrice)) : (symbol.CalculateTicks(draggedPrice, symbol.Bid));
                    previousPrice = this.Order.TriggerPrice;
                    break;
                case TradingPlatform.BusinessLayer.OrderTypeBehavior.StopLimit:
                    {
                        // The gap is read before TriggerPrice is overwritten, so the limit moves
                        // with the trigger. For example, trigger 100 and limit 100.5 give a gap of
                        // 0.5; dropping at 102 sends trigger 102 and limit 102.5.
                        var range = modifyOrderParams.Price - modifyOrderParams.TriggerPrice;
                        modifyOrderParams.TriggerPrice = draggedPrice;
                        modifyOrderParams.Price = draggedPrice + range;
                        previousPrice = this.Order.TriggerPrice;
                        break;
                    }
                default:
                    modifyOrderParams.Price = draggedPrice;
                    previousPrice = this.Order.Price;
                    break;
            }

            // Only Absolute TP brackets are rewritten here. They are moved by the same tick count
            // as the order, so they keep their distance from it.
            if (this.Order.TakeProfit != null && this.Order.TakeProfit.PriceMeasurement == TradingPlatform.BusinessLayer.PriceMeasurement.Absolute)
            {
                var newPriceDistanceInTicks = symbol.CalculateTicks(previousPrice, draggedPrice);
                var newTakeProfitPrice = symbol.CalculatePrice(this.Order.TakeProfit.Price, newPriceDistanceInTicks);
                modifyOrderParams.TakeProfit = TradingPlatform.BusinessLayer.SlTpHolder.CreateTP(newTakeProfitPrice, TradingPlatform.BusinessLayer.PriceMeasurement.Absolute);
            }

            // The same shift as for the TP, applied to an Absolute stop loss.
            if (this.Order.StopLoss != null && this.Order.StopLoss.PriceMeasurement == TradingPlatform.BusinessLayer.PriceMeasurement.Absolute)
            {
                var newPriceDistanceInTicks = symbol.CalculateTicks(previousPrice, draggedPrice);
                var newStopLossPrice = symbol.CalculatePrice(this.Order.StopLoss.Price, newPriceDistanceInTicks);
                modifyOrderParams.StopLoss = TradingPlatform.BusinessLayer.SlTpHolder.CreateSL(newStopLossPrice, TradingPlatform.BusinessLayer.PriceMeasurement.Absolute);
            }

            // Stored before 냭 runs, because 냭 builds the confirmation text from this field.
            this.낒낻냜 = modifyOrderParams;
            var notificator = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Notifications;
            String confirmMessage = this.냭();
            TradingPlatform.PresentationLayer.Plugins.MessageBoxCallback callback = confirmCallback;
            TradingPlatform.PresentationLayer.Plugins.NotificatorExtensions.ShowConfirmation(notificator, confirmMessage, callback, g.qf.낤냎());
        }

        /// <summary>
        /// Builds the confirmation text from the stored request's order type. It gives null when
        /// that type is null.
        /// </summary>
        protected string 냭() => this.낒낻냜.OrderType?.GetConfirmMessage(this.낒낻냜, new FormatSettings
        {
            DisplayQuantityInLots = TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(this.낒낻냜.Symbol.SymbolType)
        });

        /// <summary>
        /// Cancels the order after confirmation. PendingModify is set first, and
        /// OnCancelConfirmation is where it gets cleared again.
        /// </summary>
        public override void 낿()
        {
            if (!this.AllowClose)
            {
                return;
            }
            this.PendingModify = true;
            var cancelMessage = this.Order.OrderType.GetCancelConfirmMessage(new TradingPlatform.BusinessLayer.CancelOrderRequestParameters
            {
                Order = this.Order as TradingPlatform.BusinessLayer.Order
            }, new FormatSettings
            {
                DisplayQuantityInLots = TradingPlatform.PresentationLayer.Plugins.Application.Instance.NeedDisplayQuantityInLots(this.Order.Symbol.SymbolType)
            });
            var notificator = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Notifications;
            string confirmMessage = cancelMessage;
            TradingPlatform.PresentationLayer.Plugins.MessageBoxCallback callback = this.OnCancelConfirmation;
            string confirmCaption = g.qf.낒냂();
            TradingPlatform.PresentationLayer.Plugins.NotificatorExtensions.ShowConfirmation(notificator, confirmMessage, callback, confirmCaption);
        }

        /// <summary>
        /// Opens a plugin with this order as its parameter. The marker ends with the order Id, so
        /// each order gets its own marker.
        /// </summary>
        public override void 냎()
        {
            var command = new ApplicationCommandOpenPlugin
            {
                Name = g.qf.낤냡(),
                Parameters = new PluginParameters(g.qf.낽(), this.Order),
                Marker = g.qf.낤낙() + this.Order.Id
            };
            TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(command);
        }

        /// <summary>
        /// Creates the SL tool for this order. Without a 낒냩난 renderer it is one tool on the owner
        /// renderer, linked back to this order. Otherwise a Fake tool on the owner renderer holds,
        /// as child and link, a real SL tool on 낒냩난, and that tool links back to this order; the
        /// Fake flag makes 낒 on the placeholder return at once.
        /// </summary>
        protected override 난.VisibleObject 낰()
        {
            if (this.ownerRenderer.낒냩난 == null)
            {
                return new ScalperStopLossTool(null, this.Order, this.ownerRenderer)
                {
                    LinkedObjects =
                    {
                        this
                    }
                };
            }
            var linkedTool = new ScalperStopLossTool(null, this.Order, this.ownerRenderer.낒냩난);
            var fakeTool = new ScalperStopLossTool(null, this.Order, this.ownerRenderer)
            {
                Fake = true
            };
            fakeTool.LinkedObjects.Add(linkedTool);
            fakeTool.ChildObjects.Add(linkedTool);
            linkedTool.LinkedObjects.Add(this);
            return fakeTool;
        }

        /// <summary>
        /// Same structure as 낰, but with take-profit tools.
        /// </summary>
        protected override 난.VisibleObject 냯()
        {
            if (this.ownerRenderer.낒냩난 == null)
            {
                return new ScalperTakeProfitTool(null, this.Order, this.ownerRenderer)
                {
                    LinkedObjects =
                    {
                        this
                    }
                };
            }
            var linkedTool = new ScalperTakeProfitTool(null, this.Order, this.ownerRenderer.낒냩난);
            var fakeTool = new ScalperTakeProfitTool(null, this.Order, this.ownerRenderer)
            {
                Fake = true
            };
            fakeTool.LinkedObjects.Add(linkedTool);
            fakeTool.ChildObjects.Add(linkedTool);
            linkedTool.LinkedObjects.Add(this);
            return fakeTool;
        }

        /// <summary>
        /// Volume ahead of this order in the queue, or NaN when the renderer is null or has no
        /// queue calculator.
        /// </summary>
        public double 너() => !(this.ownerRenderer is { PositionInQueueCalculator: not null }) ? (double.NaN) : (this.ownerRenderer.PositionInQueueCalculator.GetVolumeAhead(this.Order as TradingPlatform.BusinessLayer.Order));

        /// <summary>
        /// Any answer other than Yes clears PendingModify at once, and no cancel is sent.
        /// </summary>
        private void OnCancelConfirmation(TradingPlatform.PresentationLayer.Plugins.MessageBoxResult result)
        {
            if (result != TradingPlatform.PresentationLayer.Plugins.MessageBoxResult.Yes)
            {
                this.PendingModify = false;
            }
            else
            {
                // Cancel is sent off the UI thread. PendingModify is cleared only if the cancel
                // does not succeed.
                Task.Factory.StartNew(() =>
                {
                    if (this.SendCancelOrder().Status != TradingPlatform.BusinessLayer.TradingOperationResultStatus.Success)
                    {
                        this.PendingModify = false;
                    }
                });
            }
        }

        /// <summary>
        /// Called on the task started in OnCancelConfirmation; the core call blocks that task, not
        /// the UI. Its status is what decides whether PendingModify is cleared.
        /// </summary>
        private TradingPlatform.BusinessLayer.TradingOperationResult SendCancelOrder()
        {
            var core = TradingPlatform.BusinessLayer.Core.Instance;
            var param = new TradingPlatform.BusinessLayer.CancelOrderRequestParameters
            {
                Order = this.Order as TradingPlatform.BusinessLayer.Order
            };
            param.SendingSource = g.qf.냋넄();
            return core.CancelOrder(param);
        }
    }
}
