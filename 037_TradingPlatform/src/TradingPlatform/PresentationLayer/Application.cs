using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using TradingPlatform.BusinessLayer.Licence;
using TradingPlatform.BusinessLayer.Media.Messengers;
using TradingPlatform.BusinessLayer.Settings.OTP;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.BusinessLayer.Utils.Sounds;
using TradingPlatform.PresentationLayer.Exporting;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;
#if AREA_RTD
using TradingPlatform.RTD;
#endif
using Point = System.Drawing.Point;

namespace TradingPlatform.PresentationLayer
{
    /// <summary>
    ///     Entry point to the application.
    /// </summary>
    public partial class Application : IDisposable, IApplication, INotificator, IOAuthBrowserCreator
    {
        #region Static

        /// <summary>
        /// Lazily created singleton; the null-coalescing assignment is not synchronized, so the
        /// first access is expected from one thread.
        /// </summary>
        private static Application instance;

        /// <summary>
        /// Gets instance of application
        /// </summary>
        public static Application Instance => instance ?? (instance = new Application());

        #endregion
        #region Fields
        private IPlugin controlCenter;

        private readonly PluginsManager pluginsManager;
        private readonly SettingsManager settingsManager;
        private readonly SoundsManager soundManager;
        private readonly UpdatesManager updatesManager;
        private readonly CommandsProcessor commandsProcessor;

        /// <summary>
        /// Subscribers of AnimationTimerTick; the timer behind it is created on the first
        /// subscription and never stopped here.
        /// </summary>
        private Action animationTimerTick;
        private Timer animationTimer;
        private readonly ThemesManager themesManager;
        private readonly IAlertsManager alertsManager;
        public List<BusinessLayer.TimeZone> FavoriteTimeZones = new List<BusinessLayer.TimeZone>();

        private IEnvironment environment;
        private readonly WorkspacesManager windowsFormsManager;
        private TemplatesManager templatesManager;
        private IndicatorsTemplatesManager indicatorsTemplatesManager;

        /// <summary>
        /// Subscribers of OnAsyncTimer, invoked every 500 ms from the auto-save timer callback on a
        /// thread-pool thread.
        /// </summary>
        private Action asyncTimer;
        private Timer asyncTimerObj;
        private readonly ExporterManager exporterManager;
        private bool fixedControlCenter;

        private bool allowCloseApplicationWithoutConfirmation;

        /// <summary>
        /// All changes in: publicSettings and workplace(выход из режима true fullscreen, etc) will be ignored
        /// </summary>
        private bool closeWithoutSave;

        private Account lastSelectedAccount;
        private readonly List<Connection> tempRestoreConnections = new List<Connection>();

        private VsConnectionManager vsConnectionManager;

#if AREA_RTD
        public RTDConnectionManager RDPConnectionManager { get; private set; } = new RTDConnectionManager();
#endif
        /// <summary>
        /// Counts 500 ms ticks since the last auto-save; reset to zero after each save.
        /// </summary>
        private int saveSettingTact;
        private ApplicationLocker activityWatcher;

        private bool forceAutorization;

        private bool customLogin;
        private PrivacySettings privacySettings;

        public PrivacySettings PrivacySettings
        {
            get => privacySettings;
            private set => privacySettings = value;
        }

        public LinkingManager LinkingManager { get; }
        /// <summary>
        /// Stays false until Initialize has finished, so update alerts raised during start-up push
        /// no download ticket.
        /// </summary>
        private bool needCheckLicence;

        private bool displayQuantityInLots;
        private bool displayPLInTicks;
        private bool displayBidInCenter;
        private bool displayAskInCenter;
        private Action closed;
        private Action workspaceListChanged;
        private Action updateSettings;
        private Action applicationStarted;
        private Action applicationLoaded;

        public event Action OnAsyncTimer
        {
            add => asyncTimer += value;
            remove => asyncTimer -= value;
        }
        public event Action Closed
        {
            add { closed += value; }
            remove { closed -= value; }
        }
        event Action IApplication.Loaded
        {
            add => ApplicationLoaded += value;
            remove => ApplicationLoaded -= value;
        }

        ///<summary>
        /// Raised when the list of workspaces changed
        ///</summary>
        public event Action WorkspaceListChanged
        {
            add { workspaceListChanged += value; }
            remove { workspaceListChanged -= value; }
        }
        internal void OnWorkspaceListChanged()
        {
            workspaceListChanged?.Invoke();
        }
        public IBrandingInformation BrandingInformation => Core.Instance.BrandingInformation;

        public event Action UpdateSettings
        {
            add => this.updateSettings += value;
            remove => this.updateSettings -= value;
        }

        /// <summary>
        /// Application is ready to show to user. But all plugins may not be visible yet.
        /// For that use <see cref="ApplicationLoaded"/>
        /// </summary>
        public event Action ApplicationStarted
        {
            add => this.applicationStarted += value;
            remove => this.applicationStarted -= value;
        }

        /// <summary>
        /// Application and its workspaces are loaded
        /// </summary>
        public event Action ApplicationLoaded
        {
            add => this.applicationLoaded += value;
            remove => this.applicationLoaded -= value;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets access to native windows management
        /// </summary>
        public INativeScreens Screen => this.windowsFormsManager?.Screen;
        public long GetLastInputTime()=> this.windowsFormsManager.GetLastInputTime();


        /// <summary>
        /// Gets access to notification manager
        /// </summary>
        public INotificator Notifications => this;

        internal IPlugin ControlCenter
        {
            get => this.controlCenter;
            private set => this.controlCenter = value;
        }

        /// <summary>
        /// All plugins
        /// </summary>
        public PluginInfo[] Plugins => pluginsManager.Plugins;

        /// <summary>
        /// Gets settings manager
        /// </summary>
        public SettingsManager SettingsManager => this.settingsManager;

        /// <summary>
        /// Provides access to application settings management
        /// </summary>
        ISettingsProvider IApplication.Settings => SettingsManager;
        internal SoundsManager SoundManager => this.soundManager;
        public UpdatesManager UpdatesManager => this.updatesManager;

        public CommandsProcessor CommandsProcessor => this.commandsProcessor;

        /// <summary>
        /// Provides access to application themes management
        /// </summary>
        IThemesManager IApplication.Themes => this.themesManager;

        /// <summary>
        /// Provides access to alerts management
        /// </summary>
        IAlertsManager IApplication.Alerts => this.alertsManager;

        /// <summary>
        /// Тик таймер для анимации элементов
        /// </summary>
        public event Action AnimationTimerTick
        {
            // Adding a handler starts the shared 25 ms timer if it is not running yet; removing
            // the last handler leaves it running.
            add
            {
                StartTimer();

                this.animationTimerTick += value;
            }
            remove => this.animationTimerTick -= value;
        }

        /// <summary>
        /// User native sreeens dispatcher
        /// </summary>
        public INativeDispatcher Dispatcher => this.windowsFormsManager.Dispatcher;

        /// <summary>
        /// Gets\Sets active workspace in which user work
        /// </summary>
        public Workspace ActiveWorkspace
        {
            get => this.windowsFormsManager.ActiveWorkspace;
            set => this.windowsFormsManager.ActiveWorkspace = value;
        }

        /// <summary>
        /// Existing workspaces
        /// </summary>
        public Workspace[] Workspaces => this.windowsFormsManager.Workspaces.ToArray();

        /// <summary>
        /// Plugin screens collection
        /// </summary>
        public IPlugin[] Screens => this.windowsFormsManager.permanentPluginsCollection.ToArray();

        /// <summary>
        /// Provides access to application environment
        /// </summary>
        public IEnvironment Environment
        {
            get => this.environment;
            private set
            {
                this.environment = value;
            }
        }

        /// <summary>
        /// Gets list of create by user workspaces
        /// </summary>
        IWorkspace[] IApplication.Workspaces => Workspaces;


        /// <summary>
        /// WindowsFormsManager
        /// </summary>
        internal WorkspacesManager WindowsManager => this.windowsFormsManager;

        /// <summary>
        /// Gets current <see cref="TemplatesManager"/>
        /// </summary>
        public TemplatesManager TemplatesManager
        {
            get => this.templatesManager;
            set => this.templatesManager = value;
        }

        /// <summary>
        /// Gets <see cref="IndicatorsTemplatesManager"/>
        /// </summary>
        public IndicatorsTemplatesManager IndicatorsTemplatesManager
        {
            get => this.indicatorsTemplatesManager;
            set => indicatorsTemplatesManager = value;
        }

        public IPluginInfoBase[] PluginsAndTemplates
        {
            get
            {
                // Copies the plugin list so removing the OTP settings entry does not touch the
                // manager's own array.
                var result = new List<IPluginInfoBase>(Plugins);
                try
                {
                    // Without the OTP licence rule the OTP settings plugin is hidden; a failing
                    // licence lookup is only logged and leaves it listed.
                    if (Core.Instance.Licences.GetLicenceRuleItem(LicenceTypeRule.OtpAccountAuthentification) == null)
                    {
                        result.RemoveAll(p => p.Name == Constants.OtpSettingsPluginName);
                    }
                }
                catch (Exception ex)
                {
                    Core.Instance.Loggers.Log(ex);
                }

                // Templates are appended after plugins, so callers see plugins first.
                result.AddRange(TemplatesManager.Templates);
                return result.ToArray();
            }
        }

        internal ExporterManager ExporterManager => this.exporterManager;

        public bool FixedControlCenter
        {
            get => this.fixedControlCenter;
            set
            {
                this.fixedControlCenter = value;
                // The flag is always stored, but the taskbar state can only be applied once a
                // control center exists; until then only the field changes.
                if (ControlCenter == null)
                {
                    return;
                }

                this.windowsFormsManager.SetPluginAsTaskBar(ControlCenter,
                    this.fixedControlCenter ? PluginInTaskBarState.Pinned : PluginInTaskBarState.Default);
            }
        }

        public bool FirstTimeApplicationStarted => this.SettingsManager.FirstTimeApplicationStarted;

        public bool AllowCloseApplicationWithoutConfirmation
        {
            get => this.allowCloseApplicationWithoutConfirmation;
            set => this.allowCloseApplicationWithoutConfirmation = value;
        }

        public bool CloseWithoutSave
        {
            get => this.closeWithoutSave;
            set => this.closeWithoutSave = value;
        }

        public Account LastSelectedAccount
        {
            get => this.lastSelectedAccount;
            set => this.lastSelectedAccount = value;
        }

        internal VsConnectionManager VsConnectionManager
        {
            get => this.vsConnectionManager;
            private set => this.vsConnectionManager = value;
        }

        private bool ForceAutorization
        {
            get => this.forceAutorization;
            set => this.forceAutorization = value;
        }

        private bool CustomLogin
        {
            get => this.customLogin;
            set => this.customLogin = value;
        }

        ILinkingManager IApplication.Linking => this.LinkingManager;

        #endregion

        #region Public nethods

        /// <summary>
        /// Start initialize application
        /// </summary>
        public void Initialize()
        {
            Core.Instance.InitializeBrandingInformation();
            Core.Instance.Loggers.Log(Strings.AppInitialization + Core.Instance.BrandingInformation.ApplicationID);
            Core.Instance.Loggers.Log(Strings.Version + Core.Instance.CurrentVersion);
            var use64BitApp = System.Environment.Is64BitProcess;

            // Memory collection runs in the background so it does not delay start-up.
            Task.Factory.StartNew(MemoryCleaner.Collect);

            // Subscribed before Core.Initialize so state changes raised during core start-up are
            // not missed.
            Core.Instance.Connections.ConnectionStateChanged += ConnectionsConnectionStateChanged;
            Core.Instance.Initialize();
            Core.Instance.Licences.LicenceCheckError += OnLicenceCheckError;
            Core.Instance.Licences.StateChanged += LicencesOnStateChanged;

            //Все для плагинов
            try
            {
                // Publishes this object through the plugin-facing Application.Instance property by
                // reflection; failure is logged and rethrown because plugins cannot work without
                // it.
                typeof(Plugins.Application).GetProperty("Instance").SetValue(null, this);
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                throw;
            }

            // Localization and resources come before themes and plugins, which may read localized
            // strings while initializing.
            loc.InitializeCoreLocalizer();
            Resources.Initialize();

            //Инициализация тем
            themesManager.Initialize();
            alertsManager.Initialize();

            //Создание необходимых вещей для плагинов
            pluginsManager.LoadPlugins();
            windowsFormsManager.Initialize();

            this.TemplatesManager.Initialize();
            this.IndicatorsTemplatesManager.Initialize();

            this.LinkingManager.Initialize();

            // The sound manager needs the player exposed by the windows manager, so it is
            // initialized after it.
            soundManager.Initialize(this.windowsFormsManager.IPlaySound);

            Environment = new ApplicationEnvironment(this.windowsFormsManager.nativeWindowFactory);

            Core.Instance.BrowserFactory = windowsFormsManager;
            Core.Instance.OAuthBrowserCreator = this;

            InitializeHotkeys();

            this.vsConnectionManager.Init();

            // The device id from the instance manager is set as the encryptor's overlay hash
            // before settings load, so settings are handled with that value in place.
            var currentSystemUserName =
                this.windowsFormsManager.nativeWindowFactory.GetDeviceId();
            typeof(Platform.Utils.Encryptor).GetProperty("OverlayHash").SetValue(null, currentSystemUserName);

            //Settings
            this.settingsManager.Initialize();

            //load strategies from historical test and backtest after settings loaded
            Core.Instance.Strategies.LoadStrategies();

            this.settingsManager.LoadSettings();
            // The historical symbols cache backup is processed only when settings existed from an
            // earlier run.
            if (!this.FirstTimeApplicationStarted)
            {
                this.settingsManager.FilesManager.CreateDailyBackup(
                    this.settingsManager.IsBackupHistoricalSymbolsCache);
            }

            Core.Instance.Strategies.OnSettingsLoaded();

            //Updates
            this.updatesManager.Init();
            this.updatesManager.StateChanged += UpdatesManagerStateChanged;
            commandsProcessor.Initialize();

            // Update check is synchronous; the rest of start-up depends on its result.
            this.updatesManager.CheckUpdates();
            if (this.updatesManager.IsCheckUpdateSuccess)
            {
                // If the running version is not among the available versions, or an out-of-support
                // caption is set, only the update popup is shown and initialization stops here.
                if (!this.updatesManager.AllAvailableVersions.Contains(Core.Instance.CurrentVersion) || !string.IsNullOrEmpty(this.updatesManager.OutOfSupportCaption))
                {
                    Dispatcher.Invoke(() =>
                    {
                        CreatePlugin(Constants.CheckUpdatePopupName);
                    });
                    this.applicationStarted?.Invoke();
                    return;
                }
            }
            else
            {
                // A failed update check ends start-up: the message box callback closes the
                // application and exits the process with code 0.
                var parameters = new MessageBoxParameters
                {
                    Message = loc._(Strings.ConnectionFailed, null, Constants.MessageBoxLocalizationGroup),
                    Buttons = MessageBoxButton.Ok,
                    IconType = MessageBoxIconType.Error,
                    Callback = (result) =>
                    {
                        Close();
                        System.Environment.Exit(0);
                    }
                };
                Dispatcher.Invoke(() => this.Notifications.ShowMessageBox(parameters));
                this.applicationStarted?.Invoke();
                return;
            }

            this.exporterManager.Inintialize();

            Core.Instance.Loggers.Log(Strings.ApplicationWasSuccessfullyInitialize, LoggingLevel.Important);

            //авторизация
            ProcessAutorization();

            //таймер для автосохранения настроек
            asyncTimerObj = new Timer(this.OnAsyncTimerFunc, null, 100, 500);

            //ConnectionInfoArgs clone
            tempRestoreConnections.Clear();
            foreach (var connectionInfo in Core.Instance.Connections.ConnectionsInfo)
            {
                if (connectionInfo.ConnectionState == ConnectionState.Connected || connectionInfo.ConnectionState == ConnectionState.Connecting)
                {
                    var connection = Core.Instance.Connections.CreateConnection(connectionInfo);
                    tempRestoreConnections.Add(connection);
                }
            }

            activityWatcher = new ApplicationLocker();

            Core.Instance.OnAlert += OnApplicationAlert;
            Core.Instance.OnRequestOTP += OnOnRequestOTP;
            Core.Instance.OnAskUserConfirmationForTradingWithRunningEmulator += OnOnAskUserConfirmationForTradingWithRunningEmulator;
            Core.Instance.Licences.StateChanged += OnApplicationStateChanged;
            // The same account tracker handles added and removed positions and orders; both just
            // record the account involved.
            Core.Instance.PositionAdded += TradingObjectAdded;
            Core.Instance.PositionRemoved += TradingObjectAdded;
            Core.Instance.OrderAdded += TradingObjectAdded;
            Core.Instance.OrderRemoved += TradingObjectAdded;
            // From here on update notifications may push download tickets.
            this.needCheckLicence = true;
            Core.Instance.Loggers.Log(Strings.Started, LoggingLevel.Important);     // последний при запуске
        }

        /// <summary>
        /// Updates last selected account
        /// </summary>
        /// <param name="e"></param>
        private void TradingObjectAdded(Position e)
        {
            // A null item or account keeps the previous account.
            LastSelectedAccount = e?.Account ?? LastSelectedAccount;
        }
        /// <summary>
        /// Updates last selected account
        /// </summary>
        /// <param name="e"></param>
        private void TradingObjectAdded(Order e)
        {
            LastSelectedAccount = e?.Account ?? LastSelectedAccount;
        }
        private void ProcessAutorization()
        {
            //Регистрация пользователя
            if (this.ForceAutorization)
            {
                // Forced authorization runs on a background task; otherwise the unauthorized path
                // runs synchronously.
                Task.Factory.StartNew(UserAuthorization);
            }
            else
            {
                UserNotAuthorizeYet();
            }
        }

        private void OnApplicationAlert(Alert alert)
        {
            if (alert.PlaySound)
            {
                Instance.SendCommand(new ApplicationCommandPlaySound { SoundName = Sound.DefaultAlert });
            }

            if (alert.AutoOpenAlertsLog || alertsManager.AutoOpenAlertsLog)
            {
                // The alerts log is opened only when there is an active workspace that does not
                // already contain it.
                if ((ActiveWorkspace != null) && ActiveWorkspace.Plugins.All(p => p.Name != Constants.AlertsLogPanelName))
                {
                    SendCommand(new ApplicationCommandOpenPlugin { Name = Constants.AlertsLogPanelName });
                }
            }

            if (settingsManager.UseTelegramAlerts)
            {
                Core.Instance.Messengers.Telegram?.SendMessage(new MessengerMessage
                {
                    Title = "Sterling trader pro notification",
                    Text = alert.Name + (string.IsNullOrEmpty(alert.SymbolName) ? string.Empty : " (" + alert.SymbolName + "):" + System.Environment.NewLine) + alert.Text
                }, CancellationToken.None);
            }
        }
        private void OnOnRequestOTP(OTPHolder otpHolder, string login, string otpMessage)
        {
            Instance.SendCommand(new ApplicationCommandOpenPlugin()
            {
                Name = Constants.ConfirmOtpPluginName,
                Parameters = new PluginParameters()
                {
                    { "OTPHolder",otpHolder },
                    { "Login",login },
                    { "OTPMessage",otpMessage }
                }
            });
        }
        private bool OnOnAskUserConfirmationForTradingWithRunningEmulator(string oldConnectionName, string newConnectionName)
        {
            // With confirmation turned off, connecting is always allowed.
            if (!this.settingsManager.ConfirmTradingOnRealConnectionWithRunningSimulator)
            {
                return true;
            }

            try
            {
                // Blocks the calling thread until the user answers, for at most 60 seconds; on
                // timeout the result stays false and connecting is refused.
                var wait = new ManualResetEventSlim();
                var result = false;

                var parameters = new MessageBoxParameters()
                {
                    Message = loc._($"Confirm connect to {oldConnectionName} while {newConnectionName} is running?",
                        null, Constants.MessageBoxLocalizationGroup),
                    Buttons = MessageBoxButton.YesNo,
                    AllowShowNextTime = true,
                    NotShowNextTime = false,
                };

                parameters.Callback = r =>
                {
                    // The "do not show again" choice is stored inverted as the confirmation
                    // setting.
                    Instance.SettingsManager.SetSettingValue(
                        Constants.ConfirmTradingOnRealConnectionWithRunningSimulatorSetting,
                        !parameters.NotShowNextTime);

                    if (r == MessageBoxResult.Yes)
                    {
                        result = true;
                    }
                    wait.Set();
                };

                Instance.Notifications.ShowMessageBox(parameters);

                wait.Wait(60 * 1000);
                return result;
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
                return false;
            }
        }
        private void OnLicenceCheckError(LicenceType messageCode, string messageContent)
        {
            // Shown on a separate task so the licence manager's event is not blocked by the
            // message.
            Task.Factory.StartNew(() =>
            { SystemMessages.Show(Instance, messageCode, messageContent); });
        }

        private void LicencesOnStateChanged(LicencesManager sender)
        {
            // Items that have started, have not ended, and end within 3 days; e.g. an end date 2
            // days away is reported, 4 days away is not.
            var warningPeriod = TimeSpan.FromDays(3);
            var expiringItems = Core.Instance.Licences.AllLicenceItems
                .Where(i => i.StartDate < Core.Instance.TimeUtils.DateTimeUtcNow)
                .Where(i => i.ExpirationDate > Core.Instance.TimeUtils.DateTimeUtcNow)
                .Where(i => i.ExpirationDate - Core.Instance.TimeUtils.DateTimeUtcNow < warningPeriod)
                .ToArray();

            if (!expiringItems.Any())
            {
                return;
            }

            Core.Instance.PushDealTicket(new LicenceRestrictionDealTicket(expiringItems));
        }

        private void OnApplicationStateChanged(LicencesManager sender)
        {
            Task.Factory.StartNew(() =>
            {
                SendCommand(new ApplicationCommandOpenPlugin { Name = Constants.LicencePluginName });
            });
        }

        private void ConnectionsConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e)
        {
            // Only connection objects are handled; any other sender is ignored.
            if (!(sender is Connection connection))
            {
                return;
            }

            switch (e.NewState)
            {
                case ConnectionState.Disconnected:
                    {
                        Core.Instance.PushDealTicket(
                            connection.Name + Strings.ConnectionClosed,
                            string.Empty, DealTicketType.Information);
                        break;
                    }
                case ConnectionState.Fail:
                    {
                        // The message box appears only if local orders exist on the failed
                        // connection; the error alert is pushed in every case.
                        if (Core.Instance.LocalOrders.Any(n => n.Account?.ConnectionId == connection.Id))
                        {
                            var parameters = new MessageBoxParameters()
                            {
                                Message = connection.Name + Strings.NotReady,
                                Buttons = MessageBoxButton.Ok
                            };
                            this.Notifications.ShowMessageBox(parameters);
                        }
                        Core.Instance.PushDealTicket(new ConnectionErrorDealTicket(connection));
                        break;
                    }
            }
        }
        public IOAuthBrowserControl CreateBrowser(bool showBrowserWindow)
        {
            PluginParameters args = null;
            if (!showBrowserWindow)
            {
                // A hidden browser is placed at -10000,-10000 with background positioning so it
                // stays off screen.
                var positionOutOfScreen = new Point(-10000, -10000);
                args = new PluginParameters
                {
                    { "DefaultPositionType", NativeWindowDefaultPositionType.Background },
                    { "Location", positionOutOfScreen }
                };
            }


            var plugin = Dispatcher.InvokeAsync(() => this.CreatePlugin(Constants.WebBrowsePluginName, args));
            var pluginValue = plugin as Plugin;
            // Polls every 200 ms until the plugin has reached the Loaded state.
            while (pluginValue != null && pluginValue.PluginState < PluginState.Loaded)
            {
                System.Threading.Thread.Sleep(200);
            }


            // With forced authorization, ApplicationStarted is raised once the browser has been
            // created.
            if (this.ForceAutorization)
            {
                Dispatcher.InvokeAsync(() =>
                {
                    this.applicationStarted?.Invoke();
                    return true;
                });
            }

            return plugin as IOAuthBrowserControl;
        }

        private void OnNavigating(NativeWebBrowserEventArgs e)
        {
            Task.Delay(1000).ContinueWith(CheckCanBrowserClose);
        }
        /// <summary>
        /// Raises ApplicationStarted and runs the post-start steps on the dispatcher; always
        /// returns true.
        /// </summary>
        private bool CheckCanBrowserClose(Task obj)
        {
            Dispatcher.InvokeAsync(() =>
            {
                this.applicationStarted?.Invoke();
                this.AfterApplicationStart();
                return true;
            });

            return true;
        }

        private void AfterApplicationStart()
        {
            // Workspaces load first; the wizard, dialogs and reconnection below assume they exist.
            LoadWorkspaces();

            if (FirstTimeApplicationStarted)
            {
                Action<ConnectionInfo, string> connectionCompleted = ConnectionsOnConnectionCompleted;
                CreatePlugin(Constants.SettingsWizardPluginName,
                    new PluginParameters { { "OnCompleteCallback", connectionCompleted } });
            }

            if (!this.SettingsManager.IsPrivacyPoliciesAccepted)
            {
                // The privacy policies dialog is opened 40 seconds after start if the policies are
                // not accepted yet.
                Task.Delay(TimeSpan.FromSeconds(40)).ContinueWith(_ =>
                {
                    SendCommand(new ApplicationCommandOpenPlugin { Name = Constants.PrivacyPoliciesDialogPluginName });
                });
            }

            //вывод сообщения о последней ошибке лицензии
            if (Core.Instance.Licences.State == ConnectionState.Disconnected && !string.IsNullOrEmpty(Core.Instance.Licences.LastErrorText))
            {
                Task.Factory.StartNew(() =>
                {
                    SendCommand(new ApplicationCommandOpenPlugin { Name = Constants.LicencePluginName });
                });
            }

            try
            {
                // Region lookup errors are swallowed; the recording tip is optional.
                if (System.Globalization.RegionInfo.CurrentRegion.TwoLetterISORegionName.ToLower() == "us")
                {
                    CreatePlugin(Constants.RecordingTipPluginName);
                }
            }
            catch { }

            // Reconnection is delayed by 500 ms so it starts after this method returns.
            Task.Delay(500).ContinueWith(_ => RestoreConnectedConnections());

            // ApplicationLoaded handlers are invoked through InvokeSafely.
            applicationLoaded?.InvokeSafely();
        }

        /// <summary>
        /// Restore connections
        /// </summary>
        public void RestoreConnectedConnections()
        {
            foreach (var connection in tempRestoreConnections)
            {
                // A connection is skipped if branding hides its vendor, its vendor's
                // sub-connections or its own name.
                if (!Instance.BrandingInformation.IsItemHidden(Constants.ConnectionsGroup, connection.VendorName) &&
                    !Instance.BrandingInformation.IsItemHidden(Constants.ConnectionsGroup,
                        connection.VendorName + Constants.ConnectionsGroupSubConnectionsPostfix) &&
                    !Instance.BrandingInformation.IsItemHidden(Constants.ConnectionsGroup, connection.Name))
                {
                    // Each connection connects on its own task; the sound plays only after a
                    // successful connect, and errors are only logged.
                    Task.Run(() =>
                    {
                        try
                        {
                            var result = connection.Connect();
                            if (result.State == ConnectionState.Connected != true)
                            {
                                return;
                            }

                            this.soundManager.PlaySound(Sound.ConnectionFinished);
                        }
                        catch (Exception exception)
                        {
                            Core.Instance.Loggers.Log(exception);
                        }
                    });
                }
            }
            // The list is cleared at once, while the connect tasks may still be running, so
            // restore happens only once per start.
            tempRestoreConnections.Clear();
        }

        /// <summary>
        /// Load stored workspaces
        /// </summary>
        public void LoadWorkspaces()
        {
            try
            {
                this.windowsFormsManager.SyncWorkspacesWithFilesystem();
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, Strings.WorkspaceLoadingError);
            }

        }

        /// <summary>
        /// Creates plugin without binding to user interface
        /// </summary>
        /// <param name="pluginName">Название плагина для создания</param>
        /// <param name="populateArgs">Аргументы для создания плагина</param>
        /// <param name="pluginReadyToUseCallback">Колбэк после построения плагина</param>
        /// <param name="CreatePluginInitialInfo">
        /// Используется для создания плагина с заранее заданными параметрами.
        /// Так же использется чтобы передавать некоторые данные между плагинами.
        /// </param>
        /// <param name="wrToAdd">Workspace, в который добавляется плагин</param>
        /// <param name="owner"> В случае если создаем child plugin</param>
        /// <returns>Созданный плагин</returns>
        public IPlugin CreatePlugin(
            string pluginName,
            PluginParameters populateArgs = null,
            Action<IPlugin> pluginReadyToUseCallback = null,
            CreatePluginInitialInfo CreatePluginInitialInfo = null,
            Workspace wrToAdd = null,
            IPlugin owner = null)
        {
            return this.windowsFormsManager.Add(pluginName, populateArgs, pluginReadyToUseCallback, CreatePluginInitialInfo, wrToAdd, owner);
        }

        /// <summary>
        /// Process main actions on close application
        /// </summary>
        public void Close()
        {
            // Without auto-save on close, only licence settings are saved.
            if (this.settingsManager.AutoSaveSettingsAfterClosing)
            {
                Save();
            }
            else
            {
                this.settingsManager.SaveLicenceSettings();
            }
            // Resources are disposed before Closed is raised, so Closed handlers must not rely on
            // the managers.
            Dispose();
            this.InvokeClosed();
        }

        /// <summary>
        /// Disposes all resources
        /// </summary>
        public void Dispose()
        {
            asyncTimerObj?.Dispose();
            activityWatcher?.Dispose();

            settingsManager.Dispose();
            pluginsManager.Dispose();
            windowsFormsManager.Dispose();
            templatesManager.Dispose();
            ((IDisposable)alertsManager).Dispose();
            indicatorsTemplatesManager.Dispose();
            themesManager.Dispose();
            // Unsubscribed before the updates manager is disposed so no state change reaches a
            // disposed application.
            this.updatesManager.StateChanged -= UpdatesManagerStateChanged;
            updatesManager.Dispose();

            LinkingManager.Dispose();

            // Detaches every Core handler added in Initialize before Core itself is disposed last.
            Core.Instance.Licences.LicenceCheckError -= OnLicenceCheckError;
            Core.Instance.Licences.StateChanged -= LicencesOnStateChanged;
            Core.Instance.Connections.ConnectionStateChanged -= ConnectionsConnectionStateChanged;
            Core.Instance.OnAlert -= OnApplicationAlert;
            Core.Instance.OnRequestOTP -= OnOnRequestOTP;
            Core.Instance.OnAskUserConfirmationForTradingWithRunningEmulator -= OnOnAskUserConfirmationForTradingWithRunningEmulator;
            Core.Instance.PositionAdded -= TradingObjectAdded;
            Core.Instance.PositionRemoved -= TradingObjectAdded;
            Core.Instance.OrderAdded -= TradingObjectAdded;
            Core.Instance.OrderRemoved -= TradingObjectAdded;
            if(vsConnectionManager!=null)
            {
                vsConnectionManager.Dispose();
                vsConnectionManager = null;
            }
#if AREA_RTD
            RDPConnectionManager.Dispose();
#endif
            Core.Instance.Dispose();
        }

        public void ChangeCulture(CultureInfo culture)
        {
            // Sets the default UI culture for new threads and the culture of the current thread,
            // then refreshes time formats, localizer and windows in that order.
            CultureInfo.DefaultThreadCurrentUICulture = culture;
            Thread.CurrentThread.CurrentUICulture = culture;

            Core.Instance.TimeUtils.UpdateCurrentUICultureInfo();

            loc.OnLocaleChanged();

            this.windowsFormsManager.Localize();
        }

        #region Save Layout

        /// <summary>
        /// Save current UI layout and settings
        /// </summary>
        public void Save()
        {
            // With CloseWithoutSave set, settings, layout and strategy state are all left unsaved.
            if (!closeWithoutSave)
            {
                this.settingsManager.SaveSettings();
                this.windowsFormsManager.SaveWorkspaces();
                // save the current state of all strategies on advanced calculation or emulator
                Core.Instance.Strategies.SaveStrategies();
            }
        }

        #endregion

        /// <summary>
        /// Добавить Workspace
        /// </summary>
        /// <param name="Name">Название Workspace. Пустое - имя по умолчанию</param>
        public void AddWorkspace(string Name)
        {
            // An empty or null name lets the windows manager choose the default name.
            if (string.IsNullOrEmpty(Name))
            {
                this.windowsFormsManager.AddWorkspace(true, WorkspaceState.Initialized);
            }
            else
            {
                this.windowsFormsManager.AddWorkspace(Name, true, WorkspaceState.Initialized);
            }
        }

        /// <summary>
        /// Добавить Workspace
        /// </summary>
        /// <param name="baseWorkspacePath">Название файла стартового лейаута</param>
        /// <param name="Name">Название Workspace</param>
        /// <returns>New workspace</returns>
        public Workspace AddWorkspace(string baseWorkspacePath, string Name)
        {
            // The workspace file is copied under the given name; File.Copy throws if that file
            // already exists.
            string newWorkspacePath = System.IO.Path.Combine(FilesHelper.PathWorkspacesFolder, Name);
            System.IO.File.Copy(baseWorkspacePath, newWorkspacePath);

            Workspace newWorkspace = this.windowsFormsManager.AddWorkspace(Name, false, WorkspaceState.NotInitialized);
            // Loaded with its connections and without the licence prompt, then made active.
            newWorkspace.Load(newWorkspacePath);
            newWorkspace.Name = Name;
            ActiveWorkspace = newWorkspace;
            return newWorkspace;
        }

        /// <summary>
        /// Удалить Workspace
        /// </summary>
        /// <param name="id"></param>
        public void RemoveWorkspace(string id)
        {
            WindowsManager.RemoveWorkspace(id);
        }

        /// <summary>
        /// Update settings
        /// </summary>
        public void OnUpdateSettings()
        {
            // Устанавливаем для доступа всем плагинам
            displayQuantityInLots = (bool)this.settingsManager.GetSettingValue(Constants.WorkspaceDisplayQuantityInLots);
            // The settings are cast straight to bool, so each must exist and be a boolean or this
            // throws.
            displayPLInTicks = (bool)this.settingsManager.GetSettingValue(Constants.WorkspaceDisplayPLInTicks);
            displayBidInCenter = (bool)this.settingsManager.GetSettingValue(Constants.WorkspaceDisplayBidInCenter);
            displayAskInCenter = (bool)this.settingsManager.GetSettingValue(Constants.WorkspaceDisplayAskInCenter);

            this.updateSettings?.Invoke();
        }

        /// <summary>
        /// Sends application command
        /// </summary>
        /// <param name="command">Команда для отправки</param>
        public void SendCommand(ApplicationCommand command)
        {
            this.commandsProcessor.ProcessApplicationCommand(command);
        }

        private void UpdatesManagerStateChanged()
        {
            switch (this.updatesManager.State)
            {
                case VersionManagerState.NewVersionIsAvailable:
                    {
                        // The update sound plays only once per session and only if the user has
                        // not been told already.
                        if (!this.updatesManager.UserInformedAboutUpdate && !this.needInformAboutUpdate)
                        {
                            this.soundManager.PlaySound(Sound.UpdateAvailable);
                            needInformAboutUpdate = true;
                        }

                        if (needCheckLicence)
                        {
                            Core.Instance.PushDealTicket(new NewVersionDealTicket(this.updatesManager.LatestAvailableVersion));
                        }

                        if (this.SettingsManager.UseAutoUpdate)
                        {
                            // With auto-update on, downloading starts on a background task; null
                            // is passed as the version.
                            Task.Factory.StartNew(() => { this.updatesManager.UpdateToSpecificVersion(null); });
                        }

                        break;
                    }
                case VersionManagerState.Downloading:
                    {
                        if (this.SettingsManager.UseAutoUpdate)
                        {
                            Core.Instance.PushDealTicket(Strings.AutoUpdate, $"Update to: {this.updatesManager.LatestAvailableVersion}",
                                DealTicketType.UpdateVersion);
                        }
                        break;
                    }
                case VersionManagerState.Extracting:
                    {
                        Core.Instance.PushDealTicket(Strings.AutoUpdate, Strings.Preparing, DealTicketType.UpdateVersion);
                        break;
                    }
                case VersionManagerState.ReadyForUpdate:
                    {
                        if (this.SettingsManager.UseAutoUpdate)
                        {
                            var parameters = new MessageBoxParameters()
                            {
                                Message = loc._("New version has been successfully downloaded. Restart now?",
                                    null, Constants.MessageBoxLocalizationGroup),
                                Buttons = MessageBoxButton.YesNo,
                                Callback = result =>
                                {
                                    if (result == MessageBoxResult.Yes)
                                    {
                                        this.updatesManager.ApplyUpdates();
                                    }
                                }
                            };
                            // The restart prompt is shown from a separate task; Yes applies the
                            // downloaded update.
                            Task.Factory.StartNew(() => { this.Notifications.ShowMessageBox(parameters); });
                        }

                        break;
                    }
            }
        }

        private void InvokeClosed()
        {
            closed?.Invoke();
        }

        private void OnAsyncTimerFunc(object state)
        {
            try
            {
                saveSettingTact++;

                // Saves once the tick count exceeds AutoSaveSettingsValue × 120; with 500 ms ticks
                // that is AutoSaveSettingsValue minutes, e.g. 5 → after 601 ticks, about 5
                // minutes.
                if (this.settingsManager.AutoSaveSettings && saveSettingTact > this.settingsManager.AutoSaveSettingsValue * 120)
                {
                    saveSettingTact = 0;

                    Core.Instance.Loggers.Log(Strings.SavingUIState, LoggingLevel.System);
                    // A failed save is logged and the "saved" message is still written.
                    try
                    {
                        Save();
                    }
                    catch (Exception exception)
                    {
                        Core.Instance.Loggers.Log(exception);
                    }

                    Core.Instance.Loggers.Log(Strings.UIStateSaved, LoggingLevel.System);
                }

                // OnAsyncTimer subscribers run even when no save happens; their errors are caught
                // and logged by the outer handler.
                asyncTimer?.Invoke();
            }
            catch (Exception exception)
            {
                Core.Instance.Loggers.Log(exception);
            }
        }

        /// <summary>
        /// Create and save link to file
        /// </summary>
        /// <param name="folderForShortCut"></param>
        /// <param name="shortCutName"></param>
        /// <param name="shortCutTarget"></param>
        /// <param name="iconPath"></param>
        public string CreateRelativeShortcut(string folderForShortCut, string shortCutName, string shortCutTarget, string iconPath)
        {
            return windowsFormsManager.CreateRelativeShortcut(folderForShortCut, shortCutName, shortCutTarget, iconPath);
        }

        /// <summary>
        /// Create link to file
        /// </summary>
        /// <param name="targetObject"></param>
        /// <param name="shortCutPath"></param>
        /// <param name="iconPath"></param>
        /// <param name="arguments"></param>
        public void CreateShortcut(string targetObject, string shortCutPath, string iconPath, string arguments = "")
        {
            windowsFormsManager.CreateShortcut(targetObject, shortCutPath, iconPath, arguments);
        }

        internal void RestartActivityWatcher()
        {
            activityWatcher.Dispose();
            activityWatcher = new ApplicationLocker();
        }
        #endregion
        #region private

        private void StartTimer()
        {
            // Only one animation timer is ever created.
            if (animationTimer != null)
            {
                return;
            }

            animationTimer = new Timer(AnimationTimerFunc);
            // Fires every 25 ms, about 40 times a second.
            animationTimer.Change(25, 25);
        }

        private void AnimationTimerFunc(object state)
        {
            try
            {
                // Exceptions from subscribers are dropped so one failing animation cannot stop the
                // timer.
                animationTimerTick?.Invoke();
            }
            catch
            {
                // skip any exception
            }
        }

        /// <summary>
        /// Asks user to confirm a trading hotkey action if confirmation is enabled
        /// </summary>
        private void ShowTradingHotkeyConfirmation(string message, MessageBoxCallback callback, string settingName)
        {
            var confirmSetting = Instance.SettingsManager.GetSettingValue(Constants.ConfirmTradingHotkeysSetting);
            // Confirmation is asked only when the setting holds the boolean true; otherwise the
            // callback gets Yes at once.
            if (confirmSetting is bool needConfirmation && needConfirmation)
            {
                try
                {
                    var parameters = new MessageBoxParameters()
                    {
                        Message = message,
                        Buttons = MessageBoxButton.YesNo,
                        AllowShowNextTime = true,
                        NotShowNextTime = false
                    };
                    parameters.Callback = result =>
                    {
                        // Ticking "do not show again" turns hotkey confirmation off for all
                        // trading hotkeys.
                        Instance.SettingsManager.SetSettingValue(Constants.ConfirmTradingHotkeysSetting, !parameters.NotShowNextTime);
                        callback?.Invoke(result);
                    };
                    Instance.Notifications.ShowMessageBox(parameters);
                }
                catch (Exception exception)
                {
                    Core.Instance.Loggers.Log(exception);
                }
            }
            else
            {
                // This path has no null check, so callers must pass a callback.
                callback.Invoke(MessageBoxResult.Yes);
            }
        }
        #endregion
    }

}
