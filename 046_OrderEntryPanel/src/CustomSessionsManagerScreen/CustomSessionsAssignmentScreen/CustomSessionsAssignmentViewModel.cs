/*
 * Backs a form that edits a custom-session assignment: Populate loads an existing Assignment and
 * the candidate containers, the bound properties track the user's choices, and CreateModel builds
 * a new Assignment from them. Changing the connection reloads the exchange and account lists and
 * drops selections they no longer offer, while clearing the exchange or choosing "All" forces the
 * symbol assignment type to All, which clears the symbol. Every property change re-runs Validate
 * into IsValid, except during Populate, which suppresses it and validates once at the end. Save
 * and cancel callbacks come from the caller and are exposed as bound commands.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Abstractions.Misc;
using IContainer = TradingPlatform.BusinessLayer.Abstractions.Misc.IContainer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;

namespace CustomSessionsManagerScreen.CustomSessionsAssignmentScreen
{
    public class CustomSessionsAssignmentViewModel : BindableEntity
    {
        [Bindable("connections")]
        private string[] Connections
        {
            get => connections;
            set => SetValue(ref connections, value);
        }
        private string[] connections;

        [Bindable("connection")]
        public string ConnectionId
        {
            get => connectionId;
            set
            {
                // The cascade below runs only when SetValue reports a change.
                if (!SetValue(ref connectionId, value))
                    return;

                // "All" stands for any connection, so the type is forced to All, which in turn
                // clears Symbol.
                if (ConnectionId == "All")
                    SymbolAssignmentType = SymbolAssignmentType.All;

                // When the lookup yields no connection, provider is null and both lists become
                // empty, which then clears Exchange and Account below.
                var provider = Core.Instance.Connections[ConnectionId]?.BusinessObjects;
                Exchanges = provider?.Exchanges ?? Array.Empty<Exchange>();
                Accounts = provider?.Accounts ?? Array.Empty<Account>();

                // Keeps the current exchange only if the new connection offers it; switching away
                // from its connection resets it to null, which also forces SymbolAssignmentType to
                // All.
                if (!Exchanges.Contains(Exchange))
                    Exchange = null;

                if (!Accounts.Contains(Account))
                    Account = null;
            }
        }
        private string connectionId;

        [Bindable("exchanges")]
        private Exchange[] Exchanges
        {
            get => exchanges;
            set => SetValue(ref exchanges, value);
        }
        private Exchange[] exchanges;

        [Bindable("exchange")]
        public Exchange Exchange
        {
            get => exchange;
            set
            {
                if (!SetValue(ref exchange, value))
                    return;

                // Clearing the exchange resets the symbol type to All, and through that setter the
                // symbol too.
                if (Exchange == null)
                    SymbolAssignmentType = SymbolAssignmentType.All;
            }
        }
        private Exchange exchange;

        [Bindable("accounts")]
        private Account[] Accounts
        {
            get => accounts;
            set => SetValue(ref accounts, value);
        }
        private Account[] accounts;

        [Bindable("account")]
        public Account Account
        {
            get => account;
            set => SetValue(ref account, value);
        }
        private Account account;

        [Bindable("symbolAssignmentType")]
        private SymbolAssignmentType SymbolAssignmentType
        {
            get => symbolAssignmentType;
            set
            {
                if (!SetValue(ref symbolAssignmentType, value))
                    return;

                // Clearing Symbol here means CreateModel sends no symbol id for an All assignment.
                if (SymbolAssignmentType == SymbolAssignmentType.All)
                    Symbol = null;
            }
        }
        private SymbolAssignmentType symbolAssignmentType;

        [Bindable("symbol")]
        private Symbol Symbol
        {
            get => symbol;
            set => SetValue(ref symbol, value);
        }
        private Symbol symbol;

        [Bindable("containers")]
        private IContainer[] Containers
        {
            get => containers;
            set => SetValue(ref containers, value);
        }
        private IContainer[] containers;

        [Bindable("container")]
        private IContainer Container
        {
            get => container;
            set => SetValue(ref container, value);
        }
        private IContainer container;

        [Bindable("isEditing")]
        public bool IsEditing
        {
            get => isEditing;
            set => SetValue(ref isEditing, value);
        }
        private bool isEditing;

        [Bindable("isValid")]
        private bool IsValid
        {
            get => isValid;
            set => SetValue(ref isValid, value);
        }
        private bool isValid;

        /// <summary>
        /// Set by Populate; CreateModel derives the new assignment from it and copies its IsActive
        /// flag, so Populate must run before CreateModel.
        /// </summary>
        private Assignment originalAssignment;

        [Bindable("command")]
        private ICommand AssignCommand
        {
            get => assignCommand;
            set => SetValue(ref assignCommand, value);
        }
        private ICommand assignCommand;

        [Bindable("cancelCommand")]
        private ICommand CancelCommand
        {
            get => cancelCommand;
            set => SetValue(ref cancelCommand, value);
        }
        private ICommand cancelCommand;

        /// <summary>
        /// True only inside Populate, to stop OnPropertyChanged re-validating after each of its
        /// assignments.
        /// </summary>
        private bool isPopulatingNow;

        public CustomSessionsAssignmentViewModel(Action<object> onSave, Action<object> onCancel)
        {
            AssignCommand = new BindingCommand(onSave);
            CancelCommand = new BindingCommand(onCancel);

            // Empty arrays rather than null give the bound lists something to show before
            // Populate.
            Connections = Array.Empty<string>();
            Exchanges = Array.Empty<Exchange>();
            Accounts = Array.Empty<Account>();
            Containers = Array.Empty<IContainer>();
            PropertyChanged += OnPropertyChanged;
            IsValid = Validate();
        }

        public void Populate(Assignment assignment, IContainer[] containers)
        {
            try
            {
                isPopulatingNow = true;
                originalAssignment = assignment;

                Connections = Core.Instance.Connections.All.Select(c => c.Id).ToArray();
                // ConnectionId is set before Exchange and Account because its setter may reset
                // both; assigning them afterwards keeps the assignment's own values.
                ConnectionId = assignment.Connection?.Id;
                Exchange = assignment.Exchange;
                Account = assignment.Account;
                Symbol = assignment.Symbol;
                // Derived after Symbol: a null symbol gives All, otherwise Specific.
                SymbolAssignmentType = Symbol == null ? SymbolAssignmentType.All : SymbolAssignmentType.Specific;
                Containers = containers;
                // Falls back to the first container, or to null when the array is empty, which
                // leaves IsValid false.
                Container = assignment.Container ?? Containers.FirstOrDefault();
            }
            finally
            {
                isPopulatingNow = false;
                IsValid = Validate();
            }
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Ignoring IsValid's own change keeps Validate from being re-entered by its result.
            if (isPopulatingNow || e.PropertyName == nameof(IsValid))
                return;

            IsValid = Validate();
        }

        private bool Validate()
        {
            if (Container == null)
                return false;

            // For example, Specific with no symbol picked gives false, disabling a save that would
            // send no symbol.
            if (SymbolAssignmentType == SymbolAssignmentType.Specific && Symbol == null)
                return false;

            return true;
        }

        public Assignment CreateModel()
        {
            // "All" becomes a null connection id, and each empty selection a null id; e.g. no
            // exchange and no symbol pass null for both.
            var assignment = originalAssignment.Create(
                Container?.Id,
                ConnectionId == "All" ? null : ConnectionId,
                Exchange?.Id,
                Symbol?.Id,
                Account?.Id
            );

            assignment.IsActive = originalAssignment.IsActive;
            return assignment;
        }
    }
}
