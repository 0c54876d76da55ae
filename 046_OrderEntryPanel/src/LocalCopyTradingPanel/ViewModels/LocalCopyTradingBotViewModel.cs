/*
 * Backs the editor for one local copy-trading bot. Populate copies a bot's name, description,
 * visible settings, main connection and account, dependent rows and symbol map into bindable
 * properties, and OnSave writes the edited values back onto that same bot object before passing it
 * to OnSaveCallback. A change to the view model's own properties, to any dependency row, or to the
 * bot's IsActive flag re-runs Validate, and its first failing message becomes Warning. Save is
 * enabled only while Warning is empty and WasChanged is set. Populate must run before the commands
 * are used, and Clear and Dispose detach the handlers it attaches.
 */
using LocalCopyTradingPanel.BusinessLayer;
using LocalCopyTradingPanel.BusinessLayer.SymbolsMapping;
using LocalCopyTradingPanel.Models;
using LocalCopyTradingPanel.ViewControllers;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Commands;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using Connection = TradingPlatform.BusinessLayer.ConnectionInfo;

namespace LocalCopyTradingPanel.ViewModels
{
    internal class LocalCopyTradingBotViewModel : BindableEntity, ICustomizable, IDisposable
    {
        private string name;
        private string description;
        private Connection[] connections;
        private Connection selectedConnection;
        private Account[] accounts;
        private Account selectedAccount;
        private ObservableCollection<LocalCopyTradingDependencyModel> dependencies;
        private string warning;
        private string botNameError;
        private bool isSaveAllowed;
        private string mapsButtonText;
        private LocalCopyTradingBot currentBot;
        private IList<SettingItem> settings;
        private bool wasChanged;
        /// <summary>
        /// Vendor names Validate accepts for the main connection; List.Contains compares VendorName
        /// exactly, so case and spacing must match.
        /// </summary>
        private readonly List<string> supportedVendors = new()
        {
            "Binance", "Bitfinex", "Welteno", "Bybit", "BitMEX", "Interactive Brokers",
            "OKEx", "Huobi Global", "QUAREVIA", "Bybit V5", "miriNexV20Vendor", "TheTradingPit dxFeed",
            "ProjectX", "GateIO", "WELVANIX", "Oanda", "Valvatix", "Trading Simulator", "Hyperliquid", "Alpaca", "Zalvimex Futures"
        };

        [Bindable("name")]
        public string Name
        {
            get => this.name;
            set { this.SetValue(ref this.name, value); }
        }

        [Bindable("description")]
        public string Description
        {
            get => this.description;
            set { this.SetValue(ref this.description, value); }
        }

        [Bindable("connections")]
        public Connection[] Connections
        {
            get => this.connections;
            set { this.SetValue(ref this.connections, value); }
        }

        [Bindable("connection")]
        public Connection SelectedConnection
        {
            get => this.selectedConnection;
            set
            {
                // Setting the connection reloads Accounts, which resets SelectedAccount to the
                // first account by name, so a specific account must be assigned after the
                // connection, as Populate does.
                this.SetValue(ref this.selectedConnection, value);
                this.UpdateAvailableAccounts();
            }
        }

        [Bindable("accounts")]
        public Account[] Accounts
        {
            get => this.accounts;
            set
            {
                // SetValue reports whether the value changed; assigning the same array keeps the
                // current selection, while a new array (or null) replaces it with its first
                // element (or null).
                if (!this.SetValue(ref this.accounts, value))
                    return;
                this.SelectedAccount = this.Accounts?.FirstOrDefault();
            }
        }

        [Bindable("account")]
        public Account SelectedAccount
        {
            get => this.selectedAccount;
            set { this.SetValue(ref this.selectedAccount, value); }
        }

        [Bindable("items")]
        public ObservableCollection<LocalCopyTradingDependencyModel> Dependencies
        {
            get => this.dependencies;
            set { this.SetValue(ref this.dependencies, value); }
        }

        [Bindable("warning")]
        public string Warning
        {
            get => this.warning;
            set
            {
                this.SetValue(ref this.warning, value);
                // Every Warning change recomputes IsSaveAllowed, so validation results reach the
                // Save button immediately.
                this.UpdateIsSaveAllowed();
            }
        }

        [Bindable("botNameError")]
        public string BotNameError
        {
            get => this.botNameError;
            set { this.SetValue(ref this.botNameError, value); }
        }

        [Bindable("isAllowed")]
        public bool IsSaveAllowed
        {
            get => this.isSaveAllowed;
            set { this.SetValue(ref this.isSaveAllowed, value); }
        }

        [Bindable("mapsButtonText")]
        public string MapsButtonText
        {
            get => this.mapsButtonText;
            set { this.SetValue(ref this.mapsButtonText, value); }
        }

        /// <summary>
        /// Working copy of the bot's mapper: the mapping screen and new rows read from it, and
        /// OnSave clones it back onto the bot.
        /// </summary>
        public ICopyTradingSymbolsMapper SymbolsMap { get; private set; }

        /// <summary>
        /// Invoked at the end of OnSave with the updated bot.
        /// </summary>
        public Action<LocalCopyTradingBot> OnSaveCallback { get; set; }

        [Bindable("editCommand")] private System.Windows.Input.ICommand EditCommand { get; }

        [Bindable("changedCommand")] private System.Windows.Input.ICommand SettingsChangedCommand { get; }

        [Bindable("addCommand")] private System.Windows.Input.ICommand AddDependencyCommand { get; }

        [Bindable("deleteCommand")] private System.Windows.Input.ICommand DeleteDependencyCommand { get; }

        [Bindable("openSymbolsMappingScreenCommand")]
        private System.Windows.Input.ICommand OpenSymbolsMappingScreenCommand { get; }

        [Bindable("command")] private System.Windows.Input.ICommand SaveCommand { get; }

        [Bindable("cancelCommand")] private System.Windows.Input.ICommand CancelCommand { get; }

        /// <summary>
        /// The getter returns the working list built by Populate; the setter never replaces that
        /// list, it copies values into its existing items through UpdateValues and ignores null.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get => this.settings;
            set
            {
                if (value == null) return;

                this.settings.UpdateValues(value);
            }
        }

        /// <summary>
        /// Each assignment refreshes IsSaveAllowed, so setting it to false in Clear also disables
        /// Save.
        /// </summary>
        private bool WasChanged
        {
            get => this.wasChanged;
            set
            {
                this.wasChanged = value;
                this.UpdateIsSaveAllowed();
            }
        }

        /// <summary>
        /// Set while Populate loads a bot so the change handlers do not mark the freshly loaded
        /// values as user edits.
        /// </summary>
        private bool isPopulatingNow;

        public LocalCopyTradingBotViewModel(Action<object> onCancel)
        {
            this.EditCommand = new BindingCommand(OnEdit);
            this.SettingsChangedCommand = new BindingCommand(OnSettingsChanged);
            this.AddDependencyCommand = new BindingCommand(OnAddDependency);
            this.DeleteDependencyCommand = new BindingCommand(OnDeleteDependency);
            this.OpenSymbolsMappingScreenCommand = new BindingCommand(OnOpenSymbolsMappingScreen);
            this.SaveCommand = new BindingCommand(OnSave);
            // Cancel goes straight to the caller-supplied action; nothing in this class reverts
            // the working copies.
            this.CancelCommand = new BindingCommand(onCancel);

            // This self-subscription is what turns any bindable edit into WasChanged plus
            // revalidation.
            this.PropertyChanged += OnPropertyChanged;

            this.settings = new List<SettingItem>();
        }

        public void Populate(LocalCopyTradingBot bot)
        {
            this.isPopulatingNow = true;

            // Distinguishes editing a registered bot from creating a new one: a new bot gets the
            // first connected connection preselected and starts with WasChanged true, so it can be
            // saved without further edits.
            var alreadyExists =
                LocalCopyTradingManager.Instance.Any(b => b.UniqueId == bot
                    .UniqueId);
            this.currentBot = bot;
            this.Name = bot?.Name;
            this.Description = bot?.Description;
            // Only visible settings are taken, and they are deep-copied, so edits on the settings
            // screen reach the bot only through OnSave.
            this.settings = bot?.Settings?.Where(s => s.VisibilityMode == VisibilityMode.Visible)?.DeepCopy()?.ToList() ??
                            new List<SettingItem>();
            // Choices are limited to currently connected connections; entries with null Info are
            // dropped.
            this.Connections = Core.Instance.Connections.Connected.Select(c => c.Info).Where(i => i != null)
                .ToArray();
            // For a new bot with no connection the first connected one is chosen; an existing bot
            // with no connection stays null and then fails validation with the missing-connection
            // warning.
            this.SelectedConnection = bot?.Connection?.Info ?? (alreadyExists ? null : this.Connections?.FirstOrDefault());
            // Runs after SelectedConnection has already picked the first account, and overrides it
            // with the bot's own account when it has one.
            this.SelectedAccount = bot?.Account ?? this.Accounts?.FirstOrDefault();
            this.Dependencies = new ObservableCollection<LocalCopyTradingDependencyModel>(
                (bot?.Dependencies ?? Array.Empty<LocalCopyTradingDependency>()).Select(d => new LocalCopyTradingDependencyModel(d)));
            // The bot's mapper is cloned so edits stay local; without one an empty mapper is used.
            this.SymbolsMap = bot?.SymbolsMapper?.Clone() as ICopyTradingSymbolsMapper ??
                              new CopyTradingSymbolsMapper(null);

            foreach (var dependency in this.Dependencies)
                dependency.PropertyChanged += DependencyOnPropertyChanged;

            this.UpdateMapsButtonText();

            // Cleared before validation so the Warning and WasChanged setters below take effect
            // normally.
            this.isPopulatingNow = false;

            this.MakeValidation();
            // Assigned after MakeValidation so IsSaveAllowed ends up computed from both final
            // values.
            this.WasChanged = !alreadyExists;

            if (this.currentBot != null)
            {
                // Activating or deactivating the bot re-runs validation, because an active bot
                // blocks saving.
                this.currentBot.PropertyChanged += this.CurrentBotOnPropertyChanged;
            }
        }

        /// <summary>
        /// Refreshes the button summary from SymbolsMap and marks the editor changed.
        /// </summary>
        internal void OnSymbolsMappingUpdated()
        {
            this.UpdateMapsButtonText();
            this.WasChanged = true;
        }

        private void OnEdit(object obj)
        {
            // Opens the settings screen with this view model as the ICustomizable source; the
            // screen reports edits back through SettingsChangedCommand, which sets WasChanged.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "SettingsScreenPlugin",
                Parameters = new PluginParameters("ICUSTOMIZABLE", this)
                    .Add("TITLE", this.Name + " settings").Add("COMMAND", this.SettingsChangedCommand),
                Marker = this.currentBot.GetHashCode().ToString(),
            });
        }

        private void OnSettingsChanged(object obj)
        {
            this.WasChanged = true;
        }

        private void OnAddDependency(object obj)
        {
            // Picks, by name order, the first connected connection sharing the main connection's
            // vendor and group; it is null when none exists, leaving the row without a connection.
            var anyConnection = Core.Instance.Connections.Connected
                .Where(c => c.VendorName == this.SelectedConnection.VendorName &&
                            c.Info.Group == this.SelectedConnection.Group)
                .MinBy(i => i.Name);

            // The default account is the first by name among that connection's accounts not used
            // by the main account or another row. Example: accounts A, B, C with main A and one
            // row on B gives C; if all are used, MinBy yields null and validation asks for an
            // account.
            var newDependency = new LocalCopyTradingDependencyModel(this.SymbolsMap)
            {
                IsActive = true,
                ConnectionId = anyConnection?.Id,
                Account = anyConnection?.BusinessObjects?.Accounts?.Except(
                        this.Dependencies?.Select(d => d.Account)
                            .Concat([this.SelectedAccount])
                    ).MinBy(a => a.Name),
                QuantityMode = LocalCopyTradingQuantityMode.Multiplier,
                QuantityMultiplier = 1d
            };
            // The new row gets one disabled entry per parent symbol in the main map, keyed by
            // ComplexId; ToDictionary throws if two maps share a ComplexId.
            newDependency.SymbolsMapper.SetSymbolsMap(this.SymbolsMap.Maps.ToDictionary(m => m.ParentSymbol.ComplexId,
                m => new LocalCopySymbolMap { Enabled = false, ParentSymbol = m.ParentSymbol }));

            this.Dependencies.Add(newDependency);

            newDependency.PropertyChanged += DependencyOnPropertyChanged;

            this.WasChanged = true;
            this.MakeValidation();
        }

        private void OnDeleteDependency(object obj)
        {
            // Expects the row's view controller whose context is a dependency view controller
            // bound to the model; any other argument is ignored.
            if (obj is not ViewController {BindingContext: LocalCopyTradingDependencyViewController {BindingContext: LocalCopyTradingDependencyModel model}})
                return;

            this.Dependencies.Remove(model);
            // Detaching keeps the removed row's later changes from marking the editor changed.
            model.PropertyChanged -= DependencyOnPropertyChanged;

            this.WasChanged = true;
            this.MakeValidation();
        }

        private void OnOpenSymbolsMappingScreen(object obj)
        {
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = "LocalCopySymbolsMappingScreen",
                Parameters = new PluginParameters("PARAMETER", this),
            });
        }

        private void OnSave(object obj)
        {
            // OnSave mutates the existing bot object in place rather than creating a new one.
            this.currentBot.Name = this.Name;
            this.currentBot.Description = this.Description;
            this.currentBot.Settings = this.settings;
            this.currentBot.ConnectionId = this.SelectedConnection?.ConnectionId;
            this.currentBot.Account = this.SelectedAccount;
            // If SymbolsMap is not ICloneable the bot ends up with a null mapper.
            this.currentBot.SymbolsMapper = (this.SymbolsMap as ICloneable)?.Clone() as ICopyTradingSymbolsMapper;
            // Rows are rebuilt as new dependency objects owned by currentBot, and each symbol map
            // entry is copied field by field, including ChildSymbol.
            this.currentBot.Dependencies = this.Dependencies.Select(d =>
            {
                var dep = new LocalCopyTradingDependency(this.currentBot)
                {
                    IsActive = d.IsActive,
                    ConnectionId = d.ConnectionId,
                    Account = d.Account,
                    QuantityMode = d.QuantityMode,
                    QuantityMultiplier = d.QuantityMultiplier,
                };
                dep.SymbolsMapper.SetSymbolsMap(d.SymbolsMapper.Maps.ToDictionary(m => m.ParentSymbol.ComplexId,
                    m => new LocalCopySymbolMap
                    {
                        Enabled = m.Enabled, ParentSymbol = m.ParentSymbol, ChildSymbol = m.ChildSymbol
                    }));
                return dep;
            })
                .ToArray();

            this.OnSaveCallback?.Invoke(this.currentBot);
        }

        private void UpdateAvailableAccounts()
        {
            // An unknown or null connection id leaves Accounts null, which also clears
            // SelectedAccount; otherwise accounts are sorted by name.
            this.Accounts = Core.Instance.Connections[this.SelectedConnection?.ConnectionId]?.BusinessObjects?
                .Accounts.OrderBy(a => a.Name).ToArray();
        }

        private void MakeValidation()
        {
            this.Warning = Validate();
        }

        /// <summary>
        /// Returns the first failing check's message or null, so earlier checks hide later ones; as
        /// a side effect it sets or clears BotNameError, which is left untouched when the name is
        /// empty.
        /// </summary>
        private string Validate()
        {
            if (string.IsNullOrEmpty(this.Name))
            {
                return loc._("Name is empty");
            }

            this.BotNameError = null;
            // Example: a name containing '/' fails here, and BotNameError lists each offending
            // character separated by commas.
            var allInvalidChars = Path.GetInvalidFileNameChars();
            var disallowed = this.Name.Where(i => allInvalidChars.Contains(i)).ToArray();
            if (disallowed.Length > 0)
            {
                this.BotNameError = loc._("Name must not contain characters:") + " " +
                                    string.Join(", ", disallowed).TrimEnd(',', ' ');
                return loc._("Name contains forbidden symbols");
            }

            if (LocalCopyTradingManager.Instance.Any(b =>
                    b.Name == this.Name && b != this.currentBot)) // currentBot.Name is this.Name, so we need reference equality check
            {
                return loc._("Name should be unique");
            }

            if (this.SelectedConnection == null)
            {
                return loc._("Main connection not selected");
            }

            if (!this.supportedVendors.Contains(this.selectedConnection.VendorName))
            {
                return loc._("Selected connection is not supported for copy trading");
            }

            if (this.SelectedAccount == null)
            {
                return loc._("Main account not selected");
            }

            // Example: rows 1 and 3 lacking a connection give "2 items…"; only row 2 lacking one
            // gives "#2 item…", using a one-based position.
            var noConnectionDependencies = this.Dependencies.Where(d => d.Connection == null).ToArray();
            if (noConnectionDependencies.Length > 1)
            {
                return $"{noConnectionDependencies.Length} {loc._(" items have the wrong connection")}";
            }
            else if (noConnectionDependencies.Length == 1)
            {
                return $"#{Dependencies.IndexOf(noConnectionDependencies[0]) + 1} {loc._(" item have the wrong connection")}";
            }

            // A row on the same connection and account as the main one would copy the account onto
            // itself.
            if (this.Dependencies.Any(d => d.Connection?.Info == this.SelectedConnection && d.Account == this.SelectedAccount))
            {
                return "Main and dependent accounts can't be the same";
            }

            if (this.Dependencies.Any(d => d.Account == null))
            {
                return "Account selection required";
            }

            if (this.Dependencies.Count > 1)
            {
                // Reports the first account that appears in more than one row.
                var accountDuplication = this.Dependencies.GroupBy(d => d.Account).FirstOrDefault(g => g.Count() > 1)?.Key;
                if (accountDuplication != null)
                    return $"Account duplication founded ({accountDuplication})";
            }

            // Checked last, so other problems are reported first; an active bot blocks saving even
            // when everything else is valid.
            if (this.currentBot.IsActive)
            {
                return loc._("Changes can't be saved while bot is active");
            }

            return null;
        }

        private void OnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Validation outputs are excluded so that setting Warning, BotNameError or
            // IsSaveAllowed does not count as an edit or re-trigger validation from its own
            // results.
            if (this.isPopulatingNow || e.PropertyName == nameof(this.IsSaveAllowed) || e.PropertyName == nameof(this.Warning) || e.PropertyName == nameof(this.BotNameError))
            {
                return;
            }

            this.WasChanged = true;
            this.MakeValidation();
        }

        private void CurrentBotOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only IsActive matters, and it revalidates without setting WasChanged, since a state
            // change of the bot is not an edit.
            if (this.isPopulatingNow || e.PropertyName != nameof(LocalCopyTradingBot.IsActive))
            {
                return;
            }

            this.MakeValidation();
        }

        /// <summary>
        /// Any property change in any subscribed row counts as an edit.
        /// </summary>
        private void DependencyOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (this.isPopulatingNow)
            {
                return;
            }

            this.WasChanged = true;
            this.MakeValidation();
        }

        private void UpdateIsSaveAllowed()
        {
            IsSaveAllowed = string.IsNullOrEmpty(Warning) && WasChanged;
        }

        private void UpdateMapsButtonText()
        {
            // Example: three maps with two enabled show "2/3 custom-mapped symbols".
            if (this.SymbolsMap.Maps.Length == 0)
                this.MapsButtonText = loc._("No custom-mapped symbols");
            else
                this.MapsButtonText =
                    $"{this.SymbolsMap.Maps.Count(m => m.Enabled)}/{this.SymbolsMap.Maps.Length} custom-mapped symbols";
        }

        /// <summary>
        /// Resets the change flag (disabling Save) and detaches the bot handler; dependency
        /// handlers are detached only by Dispose.
        /// </summary>
        public void Clear()
        {
            this.WasChanged = false;

            if (this.currentBot != null)
                this.currentBot.PropertyChanged -= this.CurrentBotOnPropertyChanged;
        }

        public void Dispose()
        {
            if (this.Dependencies != null)
            {
                foreach (var dependency in this.Dependencies)
                    dependency.PropertyChanged -= DependencyOnPropertyChanged;
            }
        }
    }
}
