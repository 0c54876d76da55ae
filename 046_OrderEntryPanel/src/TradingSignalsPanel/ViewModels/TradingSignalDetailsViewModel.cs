/*
 * Holds the values of one trading signal as bindable properties for a details screen, and exposes
 * two commands: one runs the close action given to the constructor, the other hands the held
 * signal to a caller-supplied action. Populate copies a signal's fields into the properties and
 * keeps the signal itself, and the open-order-entry command later passes that stored signal to
 * OpenOrderEntryAction. The properties are private, and the binding layer reaches them through the
 * key in each Bindable attribute, so those keys must match the ones the view binds to.
 */
using System;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;

namespace TradingSignalsPanel.ViewModels
{
    class TradingSignalDetailsViewModel : BindableEntity
    {
        private string source;
        [Bindable("source")]
        private string Source
        {
            get => source;
            set => SetValue(ref source, value);
        }

        private Side side;
        [Bindable("side")]
        private Side Side
        {
            get => side;
            set => SetValue(ref side, value);
        }

        private string status;
        [Bindable("status")]
        private string Status
        {
            get => status;
            set => SetValue(ref status, value);
        }

        private double confidence;
        [Bindable("confidence")]
        private double Confidence
        {
            get => confidence;
            set => SetValue(ref confidence, value);
        }

        private double entry;
        [Bindable("entry")]
        private double Entry
        {
            get => entry;
            set => SetValue(ref entry, value);
        }

        private double target;
        [Bindable("target")]
        private double Target
        {
            get => target;
            set => SetValue(ref target, value);
        }

        private double stop;
        [Bindable("stop")]
        private double Stop
        {
            get => stop;
            set => SetValue(ref stop, value);
        }

        private DateTime published;
        [Bindable("published")]
        private DateTime Published
        {
            get => published;
            set => SetValue(ref published, value);
        }

        private DateTime expiresAt;
        [Bindable("expiresAt")]
        private DateTime ExpiresAt
        {
            get => expiresAt;
            set => SetValue(ref expiresAt, value);
        }

        private string duration;
        [Bindable("duration")]
        private string Duration
        {
            get => duration;
            set => SetValue(ref duration, value);
        }

        private string details;
        [Bindable("details")]
        private string Details
        {
            get => details;
            set => SetValue(ref details, value);
        }

        private DateTime updatedAt;
        [Bindable("updatedAt")]
        private DateTime UpdatedAt
        {
            get => updatedAt;
            set => SetValue(ref updatedAt, value);
        }

        private string updateComment;
        /// <summary>
        /// The key here is "updatedComment", not the field name, and the view binds its updated-at
        /// label text to this exact string.
        /// </summary>
        [Bindable("updatedComment")]
        private string UpdateComment
        {
            get => updateComment;
            set => SetValue(ref updateComment, value);
        }

        /// <summary>
        /// Exposed under the key "cancelCommand", which is the key the view binds its close button
        /// to.
        /// </summary>
        [Bindable("cancelCommand")]
        private ICommand CloseCommand { get; }

        [Bindable("openOrderEntryCommand")]
        private ICommand OpenOrderEntryCommand { get; }

        /// <summary>
        /// Set by the owner after construction; while it is null, the open-order-entry command does
        /// nothing.
        /// </summary>
        public Action<TradingSignal> OpenOrderEntryAction { get; set; }

        /// <summary>
        /// Set only by Populate, so before the first call it is null and that null is what the
        /// action would receive.
        /// </summary>
        private TradingSignal tradingSignal;

        public TradingSignalDetailsViewModel(Action<object> closeAction)
        {
            // Both commands are created once here and never replaced, which is why these
            // properties have only getters.
            CloseCommand = new BindingCommand(closeAction);
            OpenOrderEntryCommand = new BindingCommand(OnOpenOrderEntry);
        }

        public void Populate(TradingSignal signal)
        {
            // The signal is stored before any field is copied, so a null signal throws at the
            // first field read after this field has already been overwritten with null.
            this.tradingSignal = signal;
            Source = signal.Source;
            Side = signal.Side;
            Status = signal.Status;
            Confidence = signal.Confidence;
            Entry = signal.EntryPrice;
            Target = signal.TargetPrice;
            Stop = signal.StopPrice;
            Published = signal.Published;
            ExpiresAt = signal.ExpiresAt;
            Duration = signal.Duration;
            Details = signal.Details;
            UpdatedAt = signal.Updated;
            UpdateComment = signal.Description;
        }

        private void OnOpenOrderEntry(object obj)
        {
            // Passes the signal from the latest Populate call; the command parameter is ignored.
            OpenOrderEntryAction?.Invoke(tradingSignal);
        }
    }
}
