/*
 * Watches the two operands of a binary expression and raises StateChanged whenever the result of
 * the expression's condition flips between true and false. CreateOperandValue turns each operand
 * into an IValueSource: a projection of a symbol's quote, last, mark or day-bar data, an account
 * balance, a typed additional-info item, or a fixed number. Subscribe initializes those sources
 * and hooks their value-changed events to Evaluate, which passes (previous, current) pairs from
 * both sides to the condition and compares the result with the previous one. As an
 * IConnectionStateDependent it reports the connections its operands need and rebuilds both sources
 * on any connection state change. Dispose releases the connection observer and both sources.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;
using 낙;
/// <summary>
/// The constructor only builds the connection observer; no value source exists and no event can
/// fire until Subscribe is called.
/// </summary>
internal class BinaryExpressionStateObserver : IDisposable, TradingPlatform.BusinessLayer.IConnectionStateDependent
{
    private readonly TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.IBinaryExpression expression;

    /// <summary>
    /// Null until Subscribe runs, and it stays null when the operand is missing or
    /// CreateOperandValue finds no matching source, in which case Evaluate never produces a state.
    /// </summary>
    private IValueSource leftValue;

    private IValueSource rightValue;

    /// <summary>
    /// Result of the last evaluation, starting at false and used only to detect flips, so a first
    /// evaluation that yields false raises nothing while one that yields true raises StateChanged.
    /// </summary>
    private bool previousState;

    private bool state;
    public bool State
    {
        get
        {
            return state;
        }
        private set
        {
            state = value;
        }
    }

    /// <summary>
    /// Raised only when State changes, not on every operand update; exceptions thrown by handlers
    /// are caught and logged in Evaluate.
    /// </summary>
    public event EventHandler StateChanged;

    private readonly TradingPlatform.BusinessLayer.ConnectionStateObserver connectionStateObserver;
    public BinaryExpressionStateObserver(TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions.IBinaryExpression e)
    {
        ArgumentNullException.ThrowIfNull(e, a.bt.냶낛());
        expression = e;
        // Passing this object lets the observer call GetConnectionStateDependency and
        // OnConnectionStateChanged through the IConnectionStateDependent interface.
        connectionStateObserver = new TradingPlatform.BusinessLayer.ConnectionStateObserver(this, TradingPlatform.BusinessLayer.ConnectionStateObserverPriority.High, new TradingPlatform.BusinessLayer.ConnectionState[1]);
    }

    /// <summary>
    /// Calling this again without unsubscribing first would overwrite the fields and leave the
    /// earlier sources hooked, which is why OnConnectionStateChanged unsubscribes both sides before
    /// calling it.
    /// </summary>
    public void Subscribe()
    {
        if (expression.LeftOperand != null)
        {
            this.CreateAndSubscribe(ref leftValue, expression.LeftOperand);
        }
        if (expression.RightOperand != null)
        {
            this.CreateAndSubscribe(ref rightValue, expression.RightOperand);
        }
    }

    /// <summary>
    /// Runs on every value change of either source, so each side's update re-checks the whole
    /// condition.
    /// </summary>
    private void Evaluate()
    {
        // Both sides are required; with one missing, no state is computed and State keeps its last
        // value.
        if (leftValue == null || rightValue == null)
        {
            return;
        }
        (System.IComparable, System.IComparable) value = (leftValue.PreviousValue, leftValue.Value);
        (System.IComparable, System.IComparable) value2 = (rightValue.PreviousValue, rightValue.Value);
        // State is assigned before the event is raised, so handlers reading State see the new
        // result.
        State = expression.Condition.Check<System.IComparable>(value, value2);
        try
        {
            // Example: previousState false and Check returns true, so the event fires and
            // previousState becomes true; a following true result raises nothing until Check
            // returns false.
            if (previousState != State)
            {
                OnStateChanged();
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, null, TradingPlatform.BusinessLayer.LoggingLevel.Error, null);
        }
        finally
        {
            // Placed in finally so previousState follows State even when a handler throws;
            // otherwise the next evaluation with the same result would raise the event again.
            previousState = State;
        }
    }

    public void Dispose()
    {
        // Disposed first so no connection change can rebuild sources while they are being
        // released.
        connectionStateObserver?.Dispose();
        if (leftValue != null)
        {
            this.Unsubscribe(leftValue);
        }
        if (rightValue != null)
        {
            this.Unsubscribe(rightValue);
        }
    }

    private void OnOperandValueChanged(object e, EventArgs s)
    {
        Evaluate();
    }
    /// <summary>
    /// Collects connection ids from operands that expose a current symbol or account. With none
    /// found it reports no dependency, otherwise all listed connections must be connected. The list
    /// is not deduplicated, so an id used by both operands appears twice.
    /// </summary>
    public TradingPlatform.BusinessLayer.ConnectionDependency GetConnectionStateDependency()
    {
        List<string> connectionIds = new List<string>();
        AddConnectionIds(expression.LeftOperand);
        AddConnectionIds(expression.RightOperand);
        if (connectionIds.Count == 0)
        {
            return TradingPlatform.BusinessLayer.ConnectionDependency.NoDependency;
        }
        return new TradingPlatform.BusinessLayer.ConnectionDependency
        {
            Behavior = TradingPlatform.BusinessLayer.ConnectionDependencyBehavior.AllConnected,
            DependentConnectionsIds = connectionIds.ToArray()
        };

        void AddConnectionIds(IExpressionOperand operand)
        {
            if (operand is TradingPlatform.BusinessLayer.ICurrentSymbol currentSymbol && currentSymbol.CurrentSymbol != null)
            {
                connectionIds.Add(currentSymbol.CurrentSymbol.ConnectionId);
            }
            if (operand is TradingPlatform.BusinessLayer.ICurrentAccount currentAccount && currentAccount.CurrentAccount != null)
            {
                connectionIds.Add(currentAccount.CurrentAccount.ConnectionId);
            }
        }
    }
    /// <summary>
    /// Rebuilds both sources regardless of which connection changed or what its new state is, so
    /// every source is recreated against the operands' current symbol or account.
    /// </summary>
    public void OnConnectionStateChanged(TradingPlatform.BusinessLayer.Connection connection, TradingPlatform.BusinessLayer.ConnectionStateChangedEventArgs e)
    {
        if (leftValue != null)
        {
            this.Unsubscribe(leftValue);
        }
        if (rightValue != null)
        {
            this.Unsubscribe(rightValue);
        }
        this.Subscribe();
    }

    /// <summary>
    /// The ref parameter lets one helper fill either leftValue or rightValue; a null result leaves
    /// the field null and nothing is subscribed.
    /// </summary>
    private void CreateAndSubscribe(ref IValueSource e, IExpressionOperand s)
    {
        e = CreateOperandValue(s);
        if (e != null)
        {
            this.Subscribe(e);
        }
    }

    private void Subscribe(IValueSource e)
    {
        // The source is initialized before the handler is attached.
        e.Initialize();
        e.AddValueChangedHandler(new System.EventHandler(this.OnOperandValueChanged));
    }

    private void Unsubscribe(IValueSource e)
    {
        // A new delegate for the same method and target compares equal to the one added in
        // Subscribe, so removal works without storing the original delegate.
        e.RemoveValueChangedHandler(new System.EventHandler(this.OnOperandValueChanged));
        e.Dispose();
    }

    /// <summary>
    /// Returns null for an unrecognized fixed field, a missing additional-info item, an unsupported
    /// data type or an unknown operand kind; callers treat null as "this side has no source".
    /// </summary>
    private static IValueSource CreateOperandValue(IExpressionOperand e)
    {
        if (e is SymbolOperand symbolOperand)
        {
            Symbol currentSymbol = symbolOperand.CurrentSymbol;
            TradingPlatform.BusinessLayer.AdditionalInfoItem item;
            // Fixed field names are matched one by one against a set list; each match builds a
            // SymbolValueSource with one or two projections chosen from quote, last, mark and
            // day-bar data.
            if (symbolOperand.IsFixedField(symbolOperand.Field))
            {
                string text = symbolOperand.Field;
                if (text != null)
                {
                    if (text == a.bt.냶냫())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { QuoteToValue = quote => quote.Bid };
                    }
                    if (text == a.bt.넉())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { QuoteToValue = quote => quote.BidSize };
                    }
                    if (text == a.bt.냶넀())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { QuoteToValue = quote => quote.Ask };
                    }
                    if (text == a.bt.냶낥())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { QuoteToValue = quote => quote.AskSize };
                    }
                    if (text == a.bt.냶낼())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { LastToValue = last => last.Price };
                    }
                    if (text == a.bt.냶낝())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { LastToValue = last => last.Size };
                    }
                    if (text == a.bt.냶낪())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { MarkToValue = mark => mark.Price };
                    }
                    if (text == a.bt.냶낹())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { MarkToValue = mark => mark.Size };
                    }
                    if (text == a.bt.냶냓())
                    {
                        // The projection ignores the quote argument and reads Spread from the
                        // symbol captured in the closure; the spread percentage case below does
                        // the same.
                        return new SymbolValueSource<double>(currentSymbol) { QuoteToValue = quote => currentSymbol.Spread };
                    }
                    if (text == a.bt.냶내())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { QuoteToValue = quote => currentSymbol.SpreadPercentage };
                    }
                    if (text == a.bt.냶냷())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => dayBar.Change };
                    }
                    if (text == a.bt.냶낯())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => dayBar.ChangePercentage };
                    }
                    if (text == a.bt.냶냥())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => dayBar.Open };
                    }
                    if (text == a.bt.냶냽())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => dayBar.High };
                    }
                    if (text == a.bt.냶냹())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => dayBar.Low };
                    }
                    if (text == a.bt.냶냛())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => dayBar.PreviousClose };
                    }
                    if (text == a.bt.냶넂())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => dayBar.PrevSettlementPrice };
                    }
                    if (text == a.bt.냶냌())
                    {
                        // Volume has two projections: the symbol's Volume when last data arrives,
                        // and the day bar's Volume for day-bar data.
                        return new SymbolValueSource<double>(currentSymbol) { LastToValue = last => currentSymbol.Volume, DayBarToValue = dayBar => dayBar.Volume };
                    }
                    if (text == a.bt.냶냏())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { LastToValue = last => currentSymbol.QuoteAssetVolume, DayBarToValue = dayBar => dayBar.QuoteAssetVolume };
                    }
                    if (text == a.bt.냶널())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { LastToValue = last => last.OpenInterest, DayBarToValue = dayBar => dayBar.OpenInterest };
                    }
                    if (text == a.bt.냶냢())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => dayBar.FundingRate };
                    }
                    if (text == a.bt.냶냊())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { LastToValue = last => currentSymbol.Trades, DayBarToValue = dayBar => dayBar.Trades };
                    }
                    if (text == a.bt.냶넅())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { QuoteToValue = quote => currentSymbol.Ticks, DayBarToValue = dayBar => dayBar.Ticks };
                    }
                    if (text == a.bt.냶나())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => dayBar.AverageTradedPrice };
                    }
                    if (text == a.bt.냶낧())
                    {
                        // These range and change projections ignore the day bar argument and
                        // compute the value from the symbol through its helper methods.
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => currentSymbol.GetRangeValue() };
                    }
                    if (text == a.bt.냶낱())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => currentSymbol.GetTickRange() };
                    }
                    if (text == a.bt.냶냑())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => currentSymbol.GetRange() };
                    }
                    if (text == a.bt.냶냙())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => currentSymbol.GetChangeValue() };
                    }
                    if (text == a.bt.냶냲())
                    {
                        return new SymbolValueSource<double>(currentSymbol) { DayBarToValue = dayBar => currentSymbol.GetTickChange() };
                    }
                }
                // A null field name, or a fixed name not in the list, yields no source.
                return null;
            }
            // Non-fixed fields are looked up in the symbol's AdditionalInfo; a null symbol, null
            // AdditionalInfo or an unknown item name yields null.
            if (!(currentSymbol?.AdditionalInfo != null && currentSymbol.AdditionalInfo.TryGetItem(symbolOperand.Field, out item)))
            {
                return null;
            }
            // The item's DataType picks the type argument, so the value is read as that type; any
            // other DataType yields null.
            return item.DataType switch
            {
                TradingPlatform.BusinessLayer.ComparingType.String => new AdditionalInfoValueSource<Symbol, string>(currentSymbol, symbolOperand.Field),
                TradingPlatform.BusinessLayer.ComparingType.Int => new AdditionalInfoValueSource<Symbol, int>(currentSymbol, symbolOperand.Field),
                TradingPlatform.BusinessLayer.ComparingType.Double => new AdditionalInfoValueSource<Symbol, double>(currentSymbol, symbolOperand.Field),
                TradingPlatform.BusinessLayer.ComparingType.Long => new AdditionalInfoValueSource<Symbol, long>(currentSymbol, symbolOperand.Field),
                TradingPlatform.BusinessLayer.ComparingType.DateTime => new AdditionalInfoValueSource<Symbol, DateTime>(currentSymbol, symbolOperand.Field),
                _ => null,
            };
        }
        if (e is AccountOperand accountOperand)
        {
            string field = accountOperand.Field;
            TradingPlatform.BusinessLayer.AdditionalInfoItem item2;
            // Only one fixed account field is recognized, mapped to an AccountBalanceValueSource;
            // every other fixed field yields null.
            if (accountOperand.IsFixedField(field))
            {
                if (field == a.bt.냶넍())
                {
                    return new AccountBalanceValueSource(accountOperand.CurrentAccount);
                }
                return null;
            }
            // As with symbols, a null account, null AdditionalInfo or an unknown item name yields
            // null.
            if (accountOperand.CurrentAccount?.AdditionalInfo == null || !accountOperand.CurrentAccount.AdditionalInfo.TryGetItem(field, out item2))
            {
                return null;
            }
            // Same DataType mapping as for symbols, with Account as the owner type.
            return item2.DataType switch
            {
                TradingPlatform.BusinessLayer.ComparingType.String => new AdditionalInfoValueSource<Account, string>(accountOperand.CurrentAccount, field),
                TradingPlatform.BusinessLayer.ComparingType.Int => new AdditionalInfoValueSource<Account, int>(accountOperand.CurrentAccount, field),
                TradingPlatform.BusinessLayer.ComparingType.Double => new AdditionalInfoValueSource<Account, double>(accountOperand.CurrentAccount, field),
                TradingPlatform.BusinessLayer.ComparingType.Long => new AdditionalInfoValueSource<Account, long>(accountOperand.CurrentAccount, field),
                TradingPlatform.BusinessLayer.ComparingType.DateTime => new AdditionalInfoValueSource<Account, DateTime>(accountOperand.CurrentAccount, field),
                _ => null,
            };
        }
        // Custom numeric operands wrap their Value in a FixedValueSource.
        if (e is CustomDoubleOperand customDoubleOperand)
        {
            return new FixedValueSource(customDoubleOperand.Value);
        }
        if (e is CustomIntegerOperand customIntegerOperand)
        {
            return new FixedValueSource(customIntegerOperand.Value);
        }
        // Any other operand kind yields null, which leaves that side without a source.
        return null;
    }

    private void OnStateChanged()
    {
        // The null-conditional call means raising the event with no subscribers does nothing.
        this.StateChanged?.Invoke(this, EventArgs.Empty);
    }
}
