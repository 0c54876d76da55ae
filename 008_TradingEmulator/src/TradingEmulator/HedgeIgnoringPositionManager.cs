/*
 * Acts as a position manager that keeps no positions. Trades are only tagged as opening and given
 * a fee. Every query returns an empty list, null or zero, and the update, swap and close calls do
 * nothing.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using EmulatorBasedHelper;

namespace TradingEmulator
{
    internal sealed class HedgeIgnoringPositionManager : PositionManager
    {
        public override IEnumerable<MessageOpenPosition> AllPositions => Array.Empty<MessageOpenPosition>();

        /// <summary>
        /// Конструктор игнорирующий хеджи
        /// </summary>
        public HedgeIgnoringPositionManager(MessageSymbol symbol, MessageSender sender, string aggregationType) : base(symbol, sender, aggregationType)
        {
        }

        /// <summary>
        /// Nothing is ever held, so no order closes any quantity.
        /// </summary>
        internal override double GetClosingQuantity(MessageOpenOrder order) => 0;

        internal override void ProcessTrade(MessageTrade trade, string source, bool silent)
        {
            // Every trade counts as opening, so the fee is an opening fee on the full quantity, or
            // 0 without a fee model, and NetPnl equals that fee.
            trade.PositionImpactType = PositionImpactType.Open;
            var fee = FeeModel?.CalculateFees(trade.Quantity, trade.PositionImpactType, trade.Price) ?? 0;
            trade.Fee = new PnLItem() { Value = fee, AssetID = Symbol.QuotingCurrencyAssetID };
            trade.NetPnl = new PnLItem() { Value = fee, AssetID = Symbol.QuotingCurrencyAssetID };
        }

        internal override void UpdateUnrealizedPnL(DomWrapper dom)
        {
        }

        public override PnL GetUnrealizedPnL(string positionId) => null;

        public override MessageOpenPosition GetPosition(string positionId) => null;

        internal override void AddSwap(string positionId, double swap)
        {
        }
        internal override string GetPositionId(string orderId) => null;


        internal override void CloseAllPositions()
        {
        }
    }
}
