using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator.AccountInfo
{
    public abstract class AccountInfoCalculatorBase
    {
        /// <summary>
        /// Group key shared by derived calculators; the leading number sets the group's display
        /// order.
        /// </summary>
        protected const string KEY_GENERAL_GROUP = "#10.General";

        #region Events

            public event Action<Message>? NewMessage;

        #endregion

        /// <summary>
        /// Метод вызывается при инициализации расчетов. Создает сообщение с текущим состоянием счёта.
        /// </summary>
        public abstract IEnumerable<Message> GenerateNewAccountMsg();

        /// <summary>
        /// Метод вызывается при добавлении новой строки в файле trades.
        /// </summary>
        public abstract void UpdateByTrade(MessageTrade newTrade, MessageSymbol messageSymbol);

        /// <summary>
        /// Called with the previous and current P&amp;L snapshots of a position; either may be
        /// null, as the implementation treats it.
        /// </summary>
        public abstract void UpdateUnrealized(PnL prevPl, PnL currentPl);

        /// <summary>
        /// Метод вызывается при добавлении новой строки в файле orders, которая содержит "order_placed" в col[5].
        /// </summary>
        public abstract void UpdateReservedByOrderAdd(MessageOpenOrder oom, MessageSymbol messageSymbol);

        /// <summary>
        /// Метод вызывается при добавлении новой строки в файле orders, которая содержит "cancel_confirmed" в col[9].
        /// </summary>
        public abstract void UpdateReservedByOrderRemove(MessageOpenOrder oom, MessageSymbol messageSymbol);

        /// <summary>
        /// Пересчитывает маржу с учетом катируемой цены ордера и резервации других ордеров
        /// </summary>
        /// <param name="oom">текущий ордер</param>
        /// <param name="price">Цена ордера</param>
        /// <returns>false если Stop-Out</returns>
        public abstract bool CheckMargin(MessageOpenOrder oom, MessageSymbol messageSymbol, double price);

        /// <summary>
        /// Adds funds to the cash balance; implementations may throw for an unsupported asset or an
        /// invalid amount.
        /// </summary>
        internal abstract void CalcBalanceDeposit(double value, string asset);

        internal abstract void CalcBalanceWithdraw(double value, string asset);

        #region Protected methods
        protected void PushMessage(Message message)
        {
            // Does nothing when no one has subscribed, so messages produced before subscription
            // are lost.
            NewMessage?.Invoke(message);
        }

        #endregion
    }

}
