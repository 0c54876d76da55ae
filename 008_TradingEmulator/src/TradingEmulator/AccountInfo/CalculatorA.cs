/*
 * Tracks one emulated account's money state: realized balance, accumulated P&L, fees, swaps and
 * unrealized P&L, all in the account's asset. The constructor seeds these from an incoming account
 * message, and then trades, unrealized P&L updates, deposits and withdrawals each change the
 * fields, call Recalc and push a fresh account message to subscribers. The total balance is
 * realized balance plus unrealized P&L, and a negative total is the only stop-out condition. Order
 * placement and removal leave the state unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingEmulator.CrosssRates;

namespace TradingEmulator.AccountInfo;

/// <summary>
/// Класс вычисляет показатели счёта: баланс, P&L, комиссии, свопы.
/// </summary>
internal sealed partial class CalculatorA : AccountInfoCalculatorBase
{
    #region Constants

    /// <summary>
    /// Group for the total-balance item, kept apart from the general group that holds the other
    /// items.
    /// </summary>
    public const string KEY_INFO_GR = "#20.Trading info";

    #endregion

    #region Fields

    /// <summary>
    /// Supplies the id, name, netting type and asset copied into every outgoing message, and the
    /// target asset for currency conversion.
    /// </summary>
    private readonly MessageAccount _accountRule;

    /// <summary>
    /// When null, amounts in other assets are used unconverted, as if the rate were 1.
    /// </summary>
    private readonly IGetCrossPrice? _getCrossPriceFunc;

    #region Balance kinds

    /// <summary>
    /// Shared running totals; _balanceCurr takes net P&amp;L, swap changes, deposits and
    /// withdrawals, while _fee is only summed for display, and _balanceTotal is derived by Recalc.
    /// </summary>
    private double _pl;
    private double _fee;
    private double _swaps;
    private double _balanceCurr;
    private double _unrealized;
    private double _balanceTotal;

    #endregion

    #endregion

    #region Events

    /// <summary>
    /// Raised with the account id after a trade or unrealized update leaves the total below zero;
    /// deposits and withdrawals never raise it.
    /// </summary>
    public event Action<string>? StopOutMarginEventHandler;

    #endregion

    #region Properties

    /// <summary>
    /// Strictly below zero, so a total of exactly 0 is not a stop-out.
    /// </summary>
    private bool needStopOut => _balanceTotal < 0;

    #endregion

    #region Construnctor

    /// <summary>
    /// Конструктор
    /// </summary>
    /// <param name="message">Правило расчёта</param>
    public CalculatorA(MessageAccount message, IGetCrossPrice? getCrossPriceFunc)
    {
        _accountRule = message;
        _getCrossPriceFunc = getCrossPriceFunc;
        _balanceCurr = message.Balance;

        // Items with other ids are ignored, and any missing item leaves its field at 0.
        if (message.AccountAdditionalInfo != null && message.AccountAdditionalInfo.Any())
        {
            foreach (var infoItem in message.AccountAdditionalInfo)
            {
                switch (infoItem.Id)
                {
                    case CalculatorA.KEY_PL:
                        _pl = (double)infoItem.Value;
                        break;
                    case CalculatorA.KEY_FEE:
                        _fee = (double)infoItem.Value;
                        break;
                    case CalculatorA.KEY_SWAPS:
                        _swaps = (double)infoItem.Value;
                        break;
                    case CalculatorA.KEY_UNREALIZED:
                        _unrealized = (double)infoItem.Value;
                        break;
                }
            }
        }

        // Needed so _balanceTotal is valid before the first message is built.
        Recalc();
    }

    #endregion

    #region Public methods
    public override void UpdateByTrade(MessageTrade newTrade, MessageSymbol messageSymbol)
    {
        // Converts into the account asset, e.g. a fee of 2 at a cross price of 1.5 adds 3.
        if (newTrade.Fee is not null)
            _fee += newTrade.Fee.Value * (_getCrossPriceFunc?.GetCrossPrice(newTrade.Fee.AssetID, _accountRule.AssetId) ?? 1);

        if (newTrade.NetPnl is not null)
        {
            var pnlValue = newTrade.NetPnl.Value * (_getCrossPriceFunc?.GetCrossPrice(newTrade.NetPnl.AssetID, _accountRule.AssetId) ?? 1);
            _pl += pnlValue;
            _balanceCurr += pnlValue;
        }

        // Recalc must come before CreateMessage, or the message would report a stale total; the
        // stop-out check then uses the same new total.
        Recalc();
        PushMessage(CreateMessage());

        if (needStopOut)
            StopOutMarginEventHandler?.Invoke(_accountRule.AccountId);
    }

    public override void UpdateUnrealized(PnL prevPl, PnL currentPl)
    {
        // A missing P&L object or NaN counts as 0, so one bad tick cannot poison the running sum.
        var currPl = currentPl?.NetPnL.Value ?? 0;
        var prevPlVal = prevPl?.NetPnL.Value ?? 0;
        currPl = double.IsNaN(currPl) ? 0 : currPl;
        prevPlVal = double.IsNaN(prevPlVal) ? 0 : prevPlVal;

        // Only the change is applied, e.g. previous 10 and current 25 add 15, so callers must pass
        // the value last reported for the same position as prevPl.
        _unrealized += currPl - prevPlVal;
        
        // swap суммируется с 0
        var swapsVal = (currentPl?.Swaps.Value ?? 0) - (prevPl?.Swaps.Value ?? 0);
        _swaps += swapsVal;
        // The swap change also goes into realized balance, unlike unrealized P&L.
        _balanceCurr += swapsVal;

        Recalc();

        PushMessage(CreateMessage());

        if (needStopOut)
            StopOutMarginEventHandler?.Invoke(_accountRule.AccountId);
    }

    public override IEnumerable<Message> GenerateNewAccountMsg()
    {
        // Returns a snapshot of current state without changing it.
        return [CreateMessage()];
    }

    public override void UpdateReservedByOrderAdd(MessageOpenOrder oom, MessageSymbol messageSymbol)
    {
        // Reservations are not tracked, so open orders never affect the balance or margin here.
        return;
    }

    public override void UpdateReservedByOrderRemove(MessageOpenOrder oom, MessageSymbol messageSymbol)
    {
        return;
    }

    public override bool CheckMargin(MessageOpenOrder oom, MessageSymbol messageSymbol, double price)
    {
        // The order and price are ignored; the result depends only on the current total balance.
        return !needStopOut;
    }

    #endregion

    #region Internal methods (Calc)
    internal override void CalcBalanceDeposit(double value, string asset)
    {
        // Checks run in order: asset first, then sign; a value of zero passes and still pushes a
        // message.
        if (_accountRule.AssetId != asset)
            throw new Exception("Simulation.Trading.Error.AssetIsNotCorrect");
        if (value < 0)
            throw new Exception("Simulation.Trading.Error.CreditValueIsNotCorrect");

        _balanceCurr += value;

        Recalc();
        PushMessage(CreateMessage());
    }

    internal override void CalcBalanceWithdraw(double value, string asset)
    {
        if (_accountRule.AssetId != asset)
            throw new Exception("Simulation.Trading.Error.AssetIsNotCorrect");
        if (value < 0)
            throw new Exception("Simulation.Trading.Error.CreditValueIsNotCorrect");
        // Compared against realized balance, not the total, so withdrawing exactly the balance is
        // allowed and leaves 0.
        if (value > _balanceCurr)
            throw new Exception("Simulation.Trading.Error.WithdrawValueMustBeLessThenBalance");

        _balanceCurr -= value;

        Recalc();
        PushMessage(CreateMessage());
    }
    #endregion

    #region Private methods
    private void Recalc()
    {
        // E.g. balance 1000 and unrealized -1200 give -200, which triggers a stop-out on the next
        // trade or unrealized update.
        _balanceTotal = _balanceCurr + _unrealized;
    }

    private Message CreateMessage()
    {
        var accountMsg = new MessageAccount
        {
            AccountId = _accountRule.AccountId,
            AccountName = _accountRule.AccountName,
            NettingType = _accountRule.NettingType,
            AssetId = _accountRule.AssetId,
            Balance = _balanceCurr
        };

        // The total goes into its own group, and the other four items share the general group,
        // ordered by SortIndex.
        accountMsg.AccountAdditionalInfo = new List<AdditionalInfoItem>
        {
            new AdditionalInfoItem
            {
                GroupInfo = KEY_INFO_GR,
                NameKey = loc.key(ResTelradex.Language.AccountInfoGroup),
                SortIndex = 999,
                Id = KEY_TOTAL,
                ToolTipKey = loc.key(ResTelradex.Language.AccountInfoKeyBalanceTotal),
                Value = _balanceTotal,
                DataType = ComparingType.@double,
                Hidden = false,
                FormatingType = AdditionalInfoItemFormatingType.Money
            },
            new AdditionalInfoItem
            {
                GroupInfo = KEY_GENERAL_GROUP,
                SortIndex =1020,
                NameKey = loc.key(ResTelradex.Language.AccountInfoKeyBalanceUnr),
                Id = KEY_UNREALIZED,
                ToolTipKey = loc.key(ResTelradex.Language.AccountInfoKeyBalanceUnr),
                Value = _unrealized,
                DataType = ComparingType.@double,
                FormatingType = AdditionalInfoItemFormatingType.Money,
                Hidden = false
            },
            new AdditionalInfoItem
            {
                GroupInfo = KEY_GENERAL_GROUP,
                SortIndex =1030,
                NameKey = loc.key(ResTelradex.Language.AccountInfoKeyPl),
                Id = KEY_PL,
                ToolTipKey = loc.key(ResTelradex.Language.AccountInfoKeyPl),
                Value = _pl,
                DataType = ComparingType.@double,
                FormatingType = AdditionalInfoItemFormatingType.Money,
                Hidden = false
            },
            new AdditionalInfoItem
            {
                GroupInfo = KEY_GENERAL_GROUP,
                SortIndex =1040,
                NameKey = loc.key(ResTelradex.Language.AccountInfoKeyFee),
                Id = KEY_FEE,
                ToolTipKey = loc.key(ResTelradex.Language.AccountInfoKeyFee),
                Value = _fee,
                DataType = ComparingType.@double,
                FormatingType = AdditionalInfoItemFormatingType.Money,
                Hidden = false
            },
            new AdditionalInfoItem
            {
                GroupInfo = KEY_GENERAL_GROUP,
                SortIndex =1040,
                NameKey = loc.key(ResTelradex.Language.AccountInfoKeySwaps),
                Id = KEY_SWAPS,
                ToolTipKey = loc.key(ResTelradex.Language.AccountInfoKeySwaps),
                Value = _swaps,
                DataType = ComparingType.@double,
                FormatingType = AdditionalInfoItemFormatingType.Money,
                Hidden = false
            }
        };
        return accountMsg;
    }

    #endregion

}
