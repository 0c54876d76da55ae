/*
 * Holds the rollover dialog's state: the chosen price adjustment, the offset, the error text and
 * the progress text, each exposed to the view under a bindable name, plus the rollover and cancel
 * commands. Populate stores the caller's callback, clears the error, selects CurrentPrice and sets
 * the offset to zero. Rollover calls the callback synchronously with the current adjustment and
 * offset, then runs the cancel command, which closes the dialog through the host's action. If the
 * callback throws, the dialog stays open and shows the error message.
 */
using System;
using System.Threading;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.PresentationLayer.Plugins;

namespace ChartPanel.AdditionalScreens.FuturesRolloverScreen
{
    internal class ChartFuturesRolloverViewModel : BindableEntity
    {
        #region Properties

        private RolloverPriceAdjustment drawingsPriceAdjustment;
        [Bindable("drawingsPriceAdjustment")]
        private RolloverPriceAdjustment DrawingsPriceAdjustment
        {
            get => drawingsPriceAdjustment;
            set => SetValue(ref drawingsPriceAdjustment, value);
        }

        private int drawingsPriceAdjustmentOffset;

        [Bindable("drawingsPriceAdjustmentOffset")]
        private int DrawingsPriceAdjustmentOffset
        {
            get => drawingsPriceAdjustmentOffset;
            set => SetValue(ref drawingsPriceAdjustmentOffset, value);
        }

        private string errorText;
        [Bindable("error")]
        private string ErrorText
        {
            get => errorText;
            set => SetValue(ref errorText, value);
        }

        private string progress;

        [Bindable("progress")]
        private string Progress
        {
            get => progress;
            set => SetValue(ref progress, value);
        }

        private ICommand rolloverCommand;
        [Bindable("command")]
        private ICommand RolloverCommand
        {
            get => rolloverCommand;
            set => SetValue(ref rolloverCommand, value);
        }

        private ICommand cancelCommand;
        [Bindable("cancelCommand")]
        private ICommand CancelCommand
        {
            get => cancelCommand;
            set => SetValue(ref cancelCommand, value);
        }
        #endregion

        #region Fields
        private Action<RolloverPriceAdjustment, int> onRollover;
        private readonly Action<object> onCancel;

        private CancellationTokenSource tokenSource;
        #endregion
        public ChartFuturesRolloverViewModel(Action<object> onCancel) : base()
        {
            this.onCancel = onCancel;
            RolloverCommand = new BindingCommand(OnRollover);
            CancelCommand = new BindingCommand(OnCancel);
        }

        public void Populate(Action<RolloverPriceAdjustment, int> callback)
        {
            onRollover = callback;

            ErrorText = null;
            // These defaults are applied on every Populate, so a reused dialog does not keep the
            // previous choice.
            DrawingsPriceAdjustment = RolloverPriceAdjustment.CurrentPrice;
            DrawingsPriceAdjustmentOffset = 0;
        }

        #region Private methods
        private void OnRollover(object obj)
        {
            try
            {
                // Progress is set before the callback runs and cleared in finally, whether the
                // callback succeeds or throws.
                Progress = "Processing...";
                // If no callback was populated, nothing runs here, yet the next line still closes
                // the dialog.
                onRollover?.Invoke(drawingsPriceAdjustment, drawingsPriceAdjustmentOffset);
                // This is reached only when the callback returns without throwing.
                CancelCommand.Execute(null);
            }
            catch (Exception ex)
            {
                // The error text stays set until the next Populate, and while it is set the view
                // keeps the rollover button disabled.
                ErrorText = ex.GetMessageRecursive();
                Core.Instance.Loggers.Log(ex, "Chart futures rollover");
            }
            finally
            {
                tokenSource = null;
                Progress = null;
            }
        }

        private void OnCancel(object obj)
        {
            tokenSource?.Cancel();
            onCancel?.Invoke(obj);
        }
        #endregion
    }
}
