/*
 * Draws one open position on the scalper ladder at its open price, labelled with its settlement
 * PnL. Closing it opens a plugin for the position instead of sending a request. Adding an SL or TP
 * builds a Fake placeholder on the owner renderer linked to a real tool on the 낒냩난 renderer.
 * Merging with other tools mirrors ScalperOrderTool: duplicates collapse, two positions form a
 * ScalperPositionGroupTool, and a position with an order forms a 냣넆.
 */
namespace 냤
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Scalper;
    using 넎;
    using 너;
    using System.Collections.Generic;

    internal class ScalperPositionTool : 넎.ScalperTradingObjectToolBase
    {
        public TradingPlatform.BusinessLayer.Position Position;
        public override string Id => this.Position.Id;

        /// <summary>
        /// Unlike orders, a position is always drawn at its open price, whatever its type.
        /// </summary>
        public override double ValidPrice => this.Position.OpenPrice;

        internal override TradingPlatform.BusinessLayer.Side? ToolSide => this.Position.Side;

        protected override IEnumerable<TextComponent> ToolInfoText
        {
            get
            {
                var result = new List<TextComponent>();
                if (this.Position == null)
                {
                    return result;
                }
                // A position with no net or gross PnL gets no label text at all.
                var profit = this.SettlementProfit;
                if (profit == null)
                {
                    return result;
                }
                result.Add(new TextComponent
                {
                    Text = profit.Format()
                });
                return result;
            }
        }

        /// <summary>
        /// Net PnL is preferred; gross PnL is used only when net is null, and the result is null
        /// when both are.
        /// </summary>
        public TradingPlatform.BusinessLayer.PnLItem SettlementProfit => (this.Position.NetPnL == null) ? (this.Position.GrossPnL) : (this.Position.NetPnL);

        /// <summary>
        /// Only mouse trading and the After_ClosePosition permission decide this;
        /// ScalperPositionGroupTool combines this flag across its members.
        /// </summary>
        public override bool AllowClose
        {
            get
            {
                if (!this.ownerRenderer.IsMouseTraidingOn)
                {
                    return false;
                }
                return TradingPlatform.BusinessLayer.TradingOperations.IsAllowed(TradingPlatform.BusinessLayer.TradingOperation.After_ClosePosition, new TradingPlatform.BusinessLayer.TradingOperationParameters
                {
                    Position = this.Position
                }).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
            }
        }

        protected override bool AllowTP
        {
            get
            {
                if (!this.ownerRenderer.IsMouseTraidingOn)
                {
                    return false;
                }
                // Brackets are refused when the symbol or the account uses Broker netting, before
                // TradingOperations is asked.
                if (this.Position.Symbol.NettingType == TradingPlatform.BusinessLayer.NettingType.Broker || this.Position.Account.NettingType == TradingPlatform.BusinessLayer.NettingType.Broker)
                {
                    return false;
                }
                return TradingPlatform.BusinessLayer.TradingOperations.IsOrderTpAllowed(new TradingPlatform.BusinessLayer.TradingOperationParameters
                {
                    Position = this.Position
                }).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
            }
        }

        protected override bool AllowSL
        {
            get
            {
                if (!this.ownerRenderer.IsMouseTraidingOn)
                {
                    return false;
                }
                // Same netting rule as AllowTP, followed by the SL permission check.
                if (this.Position.Symbol.NettingType == TradingPlatform.BusinessLayer.NettingType.Broker || this.Position.Account.NettingType == TradingPlatform.BusinessLayer.NettingType.Broker)
                {
                    return false;
                }
                return TradingPlatform.BusinessLayer.TradingOperations.IsOrderSlAllowed(new TradingPlatform.BusinessLayer.TradingOperationParameters
                {
                    Position = this.Position
                }).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
            }
        }

        protected override bool AlreadyHasTp => this.Position?.TakeProfit != null;

        protected override bool AlreadyHasSl => this.Position?.StopLoss != null;

        public ScalperPositionTool(TradingPlatform.BusinessLayer.Position position, TradingObjectsRendererBase owner)
            : base(owner)
        {
            this.Position = position;
            this.OnThemeChanged();
        }

        /// <summary>
        /// An order yields a 냣넆 given the order first, then this. The same position Id returns the
        /// existing tool. Different positions form a ScalperPositionGroupTool.
        /// </summary>
        public override 난.VisibleObject 낿(난.VisibleObject other)
        {
            if (other is ScalperOrderTool)
            {
                var mixedGroup = new 냣.냣넆(this.ownerRenderer);
                mixedGroup.낿(other);
                mixedGroup.낿(this);
                return mixedGroup;
            }
            if (other is ScalperPositionTool otherPosition)
            {
                if (this.Position.Id == otherPosition.Position.Id)
                {
                    return other;
                }
                var positionGroup = new 너.ScalperPositionGroupTool(this.ownerRenderer);
                ((난.VisibleObject)positionGroup).낿(other);
                ((난.VisibleObject)positionGroup).낿(this);
                return positionGroup;
            }
            return base.낿(other);
        }

        /// <summary>
        /// After AllowClose passes, this sends an open-plugin command carrying the position. The
        /// marker ends with the position Id, so each position gets its own marker. No request is
        /// sent from here.
        /// </summary>
        public override void 낿()
        {
            if (!this.AllowClose)
            {
                return;
            }
            var command = new ApplicationCommandOpenPlugin
            {
                Name = g.qf.낤냣(),
                Parameters = new PluginParameters(g.qf.낽(), this.Position),
                Marker = g.qf.냋냮() + this.Position.Id
            };
            TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(command);
        }

        /// <summary>
        /// Unlike ScalperOrderTool, this always builds the Fake placeholder on the owner renderer,
        /// with the real SL tool on 낒냩난 as its child and link. The real tool links back to this
        /// position.
        /// </summary>
        protected override 난.VisibleObject 낰()
        {
            var linkedTool = new ScalperStopLossTool(null, this.Position, this.ownerRenderer.낒냩난);
            var fakeTool = new ScalperStopLossTool(null, this.Position, this.ownerRenderer)
            {
                Fake = true
            };
            fakeTool.LinkedObjects.Add(linkedTool);
            fakeTool.ChildObjects.Add(linkedTool);
            linkedTool.LinkedObjects.Add(this);
            return fakeTool;
        }

        /// <summary>
        /// Same structure as 낰, with take-profit tools.
        /// </summary>
        protected override 난.VisibleObject 냯()
        {
            var linkedTool = new ScalperTakeProfitTool(null, this.Position, this.ownerRenderer.낒냩난);
            var fakeTool = new ScalperTakeProfitTool(null, this.Position, this.ownerRenderer)
            {
                Fake = true
            };
            fakeTool.LinkedObjects.Add(linkedTool);
            fakeTool.ChildObjects.Add(linkedTool);
            linkedTool.LinkedObjects.Add(this);
            return fakeTool;
        }
    }
}
