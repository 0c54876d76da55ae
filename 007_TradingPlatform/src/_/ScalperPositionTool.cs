namespace 냤
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Scalper;
    using 넎;
    using 너;
    using System.Collections.Generic;

    /// <summary>
    /// Chart tool for one open position. Profit shown is net when available, otherwise gross.
    /// </summary>
    internal class ScalperPositionTool : 넎.ScalperTradingObjectToolBase
    {
        public TradingPlatform.BusinessLayer.Position 낒낻냁;
        public override string Id => this.낒낻냁.Id;

        public override double ValidPrice => this.낒낻냁.OpenPrice;

        internal override TradingPlatform.BusinessLayer.Side? ToolSide => this.낒낻냁.Side;

        protected override IEnumerable<TextComponent> ToolInfoText
        {
            get
            {
                var result = new List<TextComponent>();
                if (this.낒낻냁 == null)
                {
                    return result;
                }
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

        public TradingPlatform.BusinessLayer.PnLItem SettlementProfit => (this.낒낻냁.NetPnL == null) ? (this.낒낻냁.GrossPnL) : (this.낒낻냁.NetPnL);

        public override bool AllowClose
        {
            get
            {
                if (!this.낒넎냒.IsMouseTraidingOn)
                {
                    return false;
                }
                return TradingPlatform.BusinessLayer.TradingOperations.IsAllowed(TradingPlatform.BusinessLayer.TradingOperation.After_ClosePosition, new TradingPlatform.BusinessLayer.TradingOperationParameters
                {
                    Position = this.낒낻냁
                }).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
            }
        }

        protected override bool AllowTP
        {
            get
            {
                if (!this.낒넎냒.IsMouseTraidingOn)
                {
                    return false;
                }
                // SL/TP cannot be attached when either the symbol or the account uses broker
                // netting.
                if (this.낒낻냁.Symbol.NettingType == TradingPlatform.BusinessLayer.NettingType.Broker || this.낒낻냁.Account.NettingType == TradingPlatform.BusinessLayer.NettingType.Broker)
                {
                    return false;
                }
                return TradingPlatform.BusinessLayer.TradingOperations.IsOrderTpAllowed(new TradingPlatform.BusinessLayer.TradingOperationParameters
                {
                    Position = this.낒낻냁
                }).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
            }
        }

        protected override bool AllowSL
        {
            get
            {
                if (!this.낒넎냒.IsMouseTraidingOn)
                {
                    return false;
                }
                if (this.낒낻냁.Symbol.NettingType == TradingPlatform.BusinessLayer.NettingType.Broker || this.낒낻냁.Account.NettingType == TradingPlatform.BusinessLayer.NettingType.Broker)
                {
                    return false;
                }
                return TradingPlatform.BusinessLayer.TradingOperations.IsOrderSlAllowed(new TradingPlatform.BusinessLayer.TradingOperationParameters
                {
                    Position = this.낒낻냁
                }).Status == TradingPlatform.BusinessLayer.TradingOperationStatus.Allowed;
            }
        }

        /// <summary>
        /// Null-safe here, unlike Id and ToolSide, which need a position.
        /// </summary>
        protected override bool AlreadyHasTp => this.낒낻냁?.TakeProfit != null;

        protected override bool AlreadyHasSl => this.낒낻냁?.StopLoss != null;

        public ScalperPositionTool(TradingPlatform.BusinessLayer.Position position, TradingObjectsRendererBase owner)
            : base(owner)
        {
            this.낒낻냁 = position;
            this.OnThemeChanged();
        }

        public override 난.VisibleObject 낿(난.VisibleObject other)
        {
            if (other is ScalperOrderTool)
            {
                var mixedGroup = new 냣.냣넆(this.낒넎냒);
                mixedGroup.낿(other);
                mixedGroup.낿(this);
                return mixedGroup;
            }
            if (other is ScalperPositionTool otherPosition)
            {
                // Two tools for the same position collapse to the other one instead of making a
                // group.
                if (this.낒낻냁.Id == otherPosition.낒낻냁.Id)
                {
                    return other;
                }
                var positionGroup = new 너.ScalperPositionGroupTool(this.낒넎냒);
                ((난.VisibleObject)positionGroup).낿(other);
                ((난.VisibleObject)positionGroup).낿(this);
                return positionGroup;
            }
            return base.낿(other);
        }

        public override void 낿()
        {
            // Close opens a plugin that carries this position. The marker is keyed by the position
            // Id, so each position gets its own marker.
            if (!this.AllowClose)
            {
                return;
            }
            var command = new ApplicationCommandOpenPlugin
            {
                Name = g.qf.낤냣(),
                Parameters = new PluginParameters(g.qf.낽(), this.낒낻냁),
                Marker = g.qf.냋냮() + this.낒낻냁.Id
            };
            TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(command);
        }

        protected override 난.VisibleObject 낰()
        {
            // Unlike orders, this always uses the linked owner, which is assumed to be non-null.
            // The fake tool here mirrors the linked tool.
            var linkedTool = new ScalperStopLossTool(null, this.낒낻냁, this.낒넎냒.낒냩난);
            var fakeTool = new ScalperStopLossTool(null, this.낒낻냁, this.낒넎냒)
            {
                Fake = true
            };
            fakeTool.낒넎넃.Add(linkedTool);
            fakeTool.낒넎냔.Add(linkedTool);
            linkedTool.낒넎넃.Add(this);
            return fakeTool;
        }

        protected override 난.VisibleObject 냯()
        {
            var linkedTool = new ScalperTakeProfitTool(null, this.낒낻냁, this.낒넎냒.낒냩난);
            var fakeTool = new ScalperTakeProfitTool(null, this.낒낻냁, this.낒넎냒)
            {
                Fake = true
            };
            fakeTool.낒넎넃.Add(linkedTool);
            fakeTool.낒넎냔.Add(linkedTool);
            linkedTool.낒넎넃.Add(this);
            return fakeTool;
        }
    }
}
