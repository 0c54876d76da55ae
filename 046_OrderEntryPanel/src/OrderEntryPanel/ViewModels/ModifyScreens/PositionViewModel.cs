/*
 * Base view model for screens that act on one open position. It binds the symbol, account,
 * position, gross, fee and net PnL, and a live current price with an up or down colour, and it
 * exposes submit and cancel commands. Assigning Position moves the Updated subscription to the new
 * position and refreshes PnL. A core PositionRemoved event for the shown position clears it and
 * closes the window. Subclasses implement OnSubmit and may call ShowConfirmation, which can skip
 * the dialog based on a boolean setting.
 */
using System;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.OrderEntry;

namespace OrderEntryPanel.ViewModels.ModifyScreens;

public abstract class PositionViewModel : BindableEntity, IPositionViewModel
{
    private Symbol symbol;
    private Account account;
    private Position position;
    private PnLItem grossPnl;
    private PnLItem fee;
    private PnLItem netPnl;
    private string currentPrice;
    private string currentPriceColor;
    /// <summary>
    /// This is the last price drawn by OnTimerTick. NaN means nothing has been drawn yet for the
    /// current position, so no colour is picked on the first draw.
    /// </summary>
    private double prevPrice;

    protected PositionViewModel()
    {
        SubmitCommand = new BindingCommand(OnSubmit);
        CancelCommand = new BindingCommand(OnCancel);

        // The subscription lasts for the object's lifetime, and Dispose removes it.
        Core.Instance.PositionRemoved += CoreOnPositionRemoved;
    }

    [BindableAttribute("symbol")]
    public Symbol Symbol
    {
        get => symbol;
        set => this.SetValue(ref symbol, value);
    }

    [BindableAttribute("account")]
    public Account Account
    {
        get => account;
        set => this.SetValue(ref account, value);
    }

    [BindableAttribute("position")]
    public Position Position
    {
        get => position;
        set
        {
            var prevPosition = Position;
            // When SetValue returns false because the same position is assigned again, the rest is
            // skipped, so the Updated handler is not attached twice.
            if (!this.SetValue(ref position, value))
                return;

            // The reset makes the first tick for a new position show its price without comparing
            // it against the old position's price.
            prevPrice = double.NaN;

            if (prevPosition != null)
                prevPosition.Updated -= PositionOnUpdated;
            if (Position != null)
                Position.Updated += PositionOnUpdated;

            UpdatePnl();
        }
    }

    [BindableAttribute("grossPnl")]
    private PnLItem GrossPnl
    {
        get => grossPnl;
        set => this.SetValue(ref grossPnl, value);
    }

    [BindableAttribute("fee")]
    private PnLItem Fee
    {
        get => fee;
        set => this.SetValue(ref fee, value);
    }

    [BindableAttribute("netPnl")]
    private PnLItem NetPnl
    {
        get => netPnl;
        set => this.SetValue(ref netPnl, value);
    }

    public bool IsPopulatingNow { get; set; }

    [BindableAttribute("price")]
    private string CurrentPrice
    {
        get => currentPrice;
        set => this.SetValue(ref currentPrice, value);
    }

    [BindableAttribute("color")]
    private string CurrentPriceColor
    {
        get => currentPriceColor;
        set => this.SetValue(ref currentPriceColor, value);
    }

    [BindableAttribute("command")]
    private ICommand SubmitCommand { get; }

    [BindableAttribute("cancelCommand")]
    private ICommand CancelCommand { get; }

    public INativeWindow Window { get; set; }

    /// <summary>
    /// Only the symbol and account come from the model; Position is assigned separately.
    /// </summary>
    public virtual void Populate(OrderEntryModel model)
    {
        Symbol = model.OrderParameters.Symbol;
        Account = model.OrderParameters.Account;
    }

    public void OnTimerTick()
    {
        if (Position == null)
            return;

        // An unchanged price skips the redraw. NaN never equals a number, so the first tick after
        // a reset always draws.
        if (prevPrice == Position.CurrentPrice)
            return;

        CurrentPrice = Position.Symbol.FormatPriceWithMaxPrecision(Position.CurrentPrice);

        // For example, with a previous price of 100.5, a new price of 100.7 gives "greenColor" and
        // 100.3 gives "redColor"; an equal price never reaches here.
        if (!double.IsNaN(prevPrice))
            CurrentPriceColor = prevPrice < Position.CurrentPrice ? "greenColor" : "redColor";

        prevPrice = Position.CurrentPrice;
    }

    public void Dispose()
    {
        Position = null;

        Core.Instance.PositionRemoved -= CoreOnPositionRemoved;
    }

    private void CoreOnPositionRemoved(Position removedPosition)
    {
        if (Position == null)
            return;

        // Positions are matched by Id, not by reference.
        if (Position.Id != removedPosition.Id)
            return;

        Position = null;

        Window.Close(PluginClosingContext.IgnoreUnsavedData);
    }

    private void PositionOnUpdated(Position updatedPosition)
    {
        UpdatePnl();
    }

    private void OnCancel(object obj)
    {
        Window?.Close(PluginClosingContext.IgnoreUnsavedData);
    }

    // update pnl fields
    private void UpdatePnl()
    {
        // A null position clears all three PnL fields.
        GrossPnl = Position?.GrossPnL;
        Fee = Position?.Fee;
        NetPnl = Position?.NetPnL;
    }

    private protected abstract void OnSubmit(object obj);

    private protected void ShowConfirmation(
        string confirmationText,
        MessageBoxCallback callback,
        string relatedSettingItem = null)
    {
        // Empty text shows nothing and never invokes the callback.
        if (string.IsNullOrEmpty(confirmationText))
            return;

        // With no setting name the dialog always appears, without the option to hide it next time.
        if (string.IsNullOrEmpty(relatedSettingItem))
        {
            try
            {
                var messageBoxParameters = new MessageBoxParameters
                {
                    Message = confirmationText,
                    Buttons = MessageBoxButton.YesNo,
                    AllowShowNextTime = false,
                    NotShowNextTime = false,
                    Callback = callback
                };

                Application.Instance.Notifications.ShowMessageBox(messageBoxParameters);
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            return;
        }

        var settingDialogsOn = Application.Instance.Settings.GetSettingValue(relatedSettingItem);
        // Only a stored boolean true shows the dialog. False, a missing value or a non-boolean
        // value counts as already confirmed, and the callback gets Yes at the end.
        if (settingDialogsOn is bool boolValue && boolValue)
        {
            try
            {
                MessageBoxParameters messageBoxParameters = null;

                void SaveCallback(MessageBoxResult result)
                {
                    // The closure reads messageBoxParameters when the box closes, so it sees the
                    // user's choice. The setting is saved as the inverse, so ticking "don't show"
                    // stores false and later calls skip the dialog.
                    Application.Instance.Settings.SetSettingValue(relatedSettingItem, !messageBoxParameters.NotShowNextTime);

                    callback?.Invoke(result);
                }

                messageBoxParameters = new MessageBoxParameters
                {
                    Message = confirmationText,
                    Buttons = MessageBoxButton.YesNo,
                    AllowShowNextTime = true,
                    NotShowNextTime = false,
                    Callback = SaveCallback
                };

                Application.Instance.Notifications.ShowMessageBox(messageBoxParameters);
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }

            return;
        }

        callback(MessageBoxResult.Yes);
    }

    public void OnNeedUpdateSettings()
    {
    }
}
