using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using System.Globalization;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer
{
    /// <summary>
    /// Represents platform settings controller
    /// </summary>
    public sealed partial class SettingsManager : ICustomizable, ICustomizableVisualGroups, ISettingsProvider, IDisposable
    {
        internal ValueChangedHandler WorkspacesRenameFolder;
        #region Fields

        #region Application

        /// <summary>
        /// Gets or sets whether settings should be saved after closing application, plugin or e.t.c.
        /// </summary>
        [SharedMember(nameof(AutoSaveSettingsAfterClosing))]
        public bool AutoSaveSettingsAfterClosing
        {
            get => autoSaveSettingsAfterClosing; private set => autoSaveSettingsAfterClosing = value;
        }
        private bool autoSaveSettingsAfterClosing;

        /// <summary>
        /// Gets or sets whether settings auto save is active
        /// </summary>
        [SharedMember(nameof(AutoSaveSettings))]
        public bool AutoSaveSettings
        {
            get => autoSaveSettings; private set => autoSaveSettings = value;
        }
        private bool autoSaveSettings;

        /// <summary>
        /// Gets or sets value of settings auto save value in minutes
        /// </summary>
        [SharedMember(nameof(AutoSaveSettingsValue))]
        public int AutoSaveSettingsValue
        {
            get => autoSaveSettingsValue; private set => autoSaveSettingsValue = value;
        }
        private int autoSaveSettingsValue;

        /// <summary>
        /// Gets or sets whether historical symbols disk cache should be saved after closing application, plugin or e.t.c
        /// </summary>
        [SharedMember(nameof(IsBackupHistoricalSymbolsCache))]
        public bool IsBackupHistoricalSymbolsCache
        {
            get => isBackupHistoricalSymbolsCache; private set => isBackupHistoricalSymbolsCache = value;
        }
        private bool isBackupHistoricalSymbolsCache;

        /// <summary>
        /// Gets or sets version type of the application
        /// </summary>
        [SharedMember(nameof(UserVersionType))]
        public VersionType UserVersionType { get; set; }

        /// <summary>
        /// Gets a flag indicating whether to display quantity in lots or not
        /// </summary>
        [SharedMember(nameof(DisplayQuantityInLots))]
        public bool DisplayQuantityInLots
        {
            get => displayQuantityInLots; private set => displayQuantityInLots = value;
        }
        private bool displayQuantityInLots;

        /// <summary>
        /// Gets a flag indicating whether to display quantity in lots or not - for Equities/ETF's
        /// </summary>
        [SharedMember(nameof(DisplayQuantityInLotsEquitiesETF))]
        public bool DisplayQuantityInLotsEquitiesETF
        {
            get => displayQuantityInLotsEquitiesETF; private set => displayQuantityInLotsEquitiesETF = value;
        }
        private bool displayQuantityInLotsEquitiesETF;

        /// <summary>
        /// Gets a flag indicating whether to display quantity in lots or not - for Forex
        /// </summary>
        [SharedMember(nameof(DisplayQuantityInLotsForex))]
        public bool DisplayQuantityInLotsForex
        {
            get => displayQuantityInLotsForex; private set => displayQuantityInLotsForex = value;
        }
        private bool displayQuantityInLotsForex;

        /// <summary>
        /// Gets a flag indicating whether to display quantity in lots or not - for Crypto Spot
        /// </summary>
        [SharedMember(nameof(DisplayQuantityInLotsCryptoSwap))]
        public bool DisplayQuantityInLotsCryptoSwap
        {
            get => displayQuantityInLotsCryptoSwap; private set => displayQuantityInLotsCryptoSwap = value;
        }
        private bool displayQuantityInLotsCryptoSwap;

        /// <summary>
        /// Gets a flag indicating whether to display multiplier Ks or not
        /// </summary>
        [SharedMember(nameof(AbbreviateVolumes))]
        public bool AbbreviateVolumes
        {
            get => abbreviateVolumes; private set => abbreviateVolumes = value;
        }
        private bool abbreviateVolumes;

        /// <summary>
        /// Determine whether Ping is hidden in the top right corner
        /// </summary>
        [SharedMember(nameof(HidePing))]
        public bool HidePing
        {
            get => hidePing; private set => hidePing = value;
        }
        private bool hidePing;

        /// <summary>
        /// Determine if default symbol should be applied
        /// </summary>
        [SharedMember(nameof(IsDefaultSymbolActive))]
        public bool IsDefaultSymbolActive
        {
            get => isDefaultSymbolActive; private set => isDefaultSymbolActive = value;
        }
        private bool isDefaultSymbolActive;

        /// <summary>
        /// Default symbol target to open
        /// </summary>
        [SharedMember(nameof(DefaultSymbol))]
        public Symbol DefaultSymbol
        {
            get => defaultSymbol; private set => defaultSymbol = value;
        }
        private Symbol defaultSymbol;

        /// <summary>
        /// Determine if default account should be applied
        /// </summary>
        [SharedMember(nameof(IsDefaultAccountActive))]
        public bool IsDefaultAccountActive
        {
            get => isDefaultAccountActive; private set => isDefaultAccountActive = value;
        }
        private bool isDefaultAccountActive;

        /// <summary>
        /// Default account target to select
        /// </summary>
        [SharedMember(nameof(DefaultAccount))]
        public Account DefaultAccount
        {
            get => defaultAccount; private set => defaultAccount = value;
        }
        private Account defaultAccount;

        /// <summary>
        /// Determine is user accepted any privacy policies
        /// </summary>
        [SharedMember(nameof(IsPrivacyPoliciesAccepted))]
        public bool IsPrivacyPoliciesAccepted
        {
            get => isPrivacyPoliciesAccepted; private set => isPrivacyPoliciesAccepted = value;
        }
        private bool isPrivacyPoliciesAccepted;

        /// <summary>
        /// Gets or sets a flag indicating whether to unload inactive workspaces during session
        /// </summary>
        public bool UnloadInactiveWorkspaces
        {
            get => unloadInactiveWorkspaces;
            set => unloadInactiveWorkspaces = value;
        }

        /// <summary>
        /// This is on by default and is not a shared member, so it is reachable only through the
        /// property and the settings tree.
        /// </summary>
        private bool unloadInactiveWorkspaces = true;

        /// <summary>
        /// Gets or sets a flag indicating whether to remove drawings with lock flag or not
        /// </summary>
        [SharedMember(nameof(IsLockedDrawingsRemoveAllowed))]
        public bool IsLockedDrawingsRemoveAllowed
        {
            get => isLockedDrawingsRemoveAllowed;
            private set => isLockedDrawingsRemoveAllowed = value;
        }
        private bool isLockedDrawingsRemoveAllowed;

        /// <summary>
        /// Gets the data latency limit in milliseconds
        /// </summary>
        [SharedMember(nameof(DataLatencyLimitMs))]
        public int DataLatencyLimitMs
        {
            get => dataLatencyLimitMs;
            private set => dataLatencyLimitMs = value;
        }
        private int dataLatencyLimitMs;

        private bool moveOldDrawingDefaults = true;
        /// <summary>
        /// Gets or sets a flag indicating if we should move defaults from indicator to drawings
        /// </summary>
        private bool MoveOldDrawingDefaults
        {
            get => moveOldDrawingDefaults;
            set => moveOldDrawingDefaults = value;
        }

        /// <summary>
        /// Gets or sets a flag whether to update the trading platform automatically or not.
        /// </summary>
        public bool UseAutoUpdate
        {
            get => useAutoUpdate;
            set => useAutoUpdate = value;
        }
        private bool useAutoUpdate;

        /// <summary>
        /// Gets the default slippage used for trading
        /// </summary>
        [SharedMember(nameof(Slippage))]
        public int Slippage
        {
            get => slippage; private set => slippage = value;
        }
        private int slippage;

        /// <summary>
        /// Gets or sets a flag indicating if transparent background of the order window should be applied or not
        /// </summary>
        [SharedMember(nameof(UseTransparentBackgroundForConfirmation))]
        public bool UseTransparentBackgroundForConfirmation
        {
            get => useTransparentBackgroundForConfirmation;
            private set => useTransparentBackgroundForConfirmation = value;
        }
        private bool useTransparentBackgroundForConfirmation;

        /// <summary>
        /// Gets or sets a warning message if try to place order. Show window before placing order
        /// </summary>
        [SharedMember(nameof(ConfirmOrderPlacement))]
        public bool ConfirmOrderPlacement
        {
            get => confirmOrderPlacement;
            private set => confirmOrderPlacement = value;
        }
        private bool confirmOrderPlacement;

        /// <summary>
        /// Gets or sets a confirmation message on trading errors
        /// </summary>
        [SharedMember(nameof(ConfirmTradingErrors))]
        public bool ConfirmTradingErrors
        {
            get => confirmTradingErrors;
            private set => confirmTradingErrors = value;
        }
        private bool confirmTradingErrors;

        /// <summary>
        /// Gets or sets a confirmation message if try to cancel order
        /// </summary>
        [SharedMember(nameof(ConfirmOrderCancellation))]
        public bool ConfirmOrderCancellation
        {
            get => confirmOrderCancellation;
            private set => confirmOrderCancellation = value;
        }
        private bool confirmOrderCancellation;

        /// <summary>
        /// Gets or sets a confirmation message if try to modify order or position
        /// </summary>
        [SharedMember(nameof(ConfirmOrderPositionModification))]
        public bool ConfirmOrderPositionModification
        {
            get => confirmOrderPositionModification;
            private set => confirmOrderPositionModification = value;
        }
        private bool confirmOrderPositionModification;

        /// <summary>
        /// Gets or sets a confirmation message if try to close position
        /// </summary>
        [SharedMember(nameof(ConfirmPositionClosing))]
        public bool ConfirmPositionClosing
        {
            get => confirmPositionClosing;
            private set => confirmPositionClosing = value;
        }
        private bool confirmPositionClosing;

        /// <summary>
        /// Gets or sets a confirmation message if try to reverse position
        /// </summary>
        [SharedMember(nameof(ConfirmPositionReversing))]
        public bool ConfirmPositionReversing
        {
            get => confirmPositionReversing;
            private set => confirmPositionReversing = value;
        }
        private bool confirmPositionReversing;

        /// <summary>
        /// Gets or sets a confirmation message if try to reverse position and cancel all orders
        /// </summary>
        [SharedMember("ConfirmPositionReversing&OrdersCancellation")]
        public bool ConfirmPositionReversingOrdersCancellation
        {
            get => confirmPositionReversingOrdersCancellation;
            private set => confirmPositionReversingOrdersCancellation = value;
        }
        private bool confirmPositionReversingOrdersCancellation;

        /// <summary>
        /// Gets or sets a confirmation message if try to close application
        /// </summary>
        [SharedMember(nameof(ConfirmApplicationClose))]
        public bool ConfirmApplicationClose
        {
            get => confirmApplicationClose;
            private set => confirmApplicationClose = value;
        }
        private bool confirmApplicationClose;


        /// <summary>
        /// Gets or sets a confirmation message on close command from LINK
        /// </summary>
        [SharedMember(nameof(ConfirmBindClose))]
        public bool ConfirmBindClose
        {
            get => confirmBindClose;
            private set => confirmBindClose = value;
        }
        private bool confirmBindClose;

        /// <summary>
        /// Gets or sets a confirmation message on close command from room
        /// </summary>
        [SharedMember(nameof(ConfirmGroupClose))]
        public bool ConfirmGroupClose
        {
            get => confirmGroupClose;
            private set => confirmGroupClose = value;
        }
        private bool confirmGroupClose;

        /// <summary>
        /// Gets or sets a warning message if try to close TSL with active strategies
        /// </summary>
        [SharedMember(nameof(WarnIfCloseTSLWithActiveStrategies))]
        public bool WarnIfCloseTSLWithActiveStrategies
        {
            get => warnIfCloseTSLWithActiveStrategies;
            private set => warnIfCloseTSLWithActiveStrategies = value;
        }
        private bool warnIfCloseTSLWithActiveStrategies;

        /// <summary>
        /// Gets or sets a warning message if quantity are too big
        /// </summary>
        [SharedMember(nameof(WarnIfOrderQuantityExceeds))]
        public bool WarnIfOrderQuantityExceeds
        {
            get => warnIfOrderQuantityExceeds;
            private set => warnIfOrderQuantityExceeds = value;
        }
        private bool warnIfOrderQuantityExceeds;

        /// <summary>
        /// Gets or sets a confirmation message on Hot Buttons actions
        /// </summary>
        [SharedMember(nameof(ConfirmHotButtonAction))]
        public bool ConfirmHotButtonAction
        {
            get => confirmHotButtonAction;
            private set => confirmHotButtonAction = value;
        }
        private bool confirmHotButtonAction;

        /// <summary>
        /// Gets or sets a confirmation message if place multiple orders or positions
        /// </summary>
        [SharedMember(nameof(ConfirmMultiplePlaceOrderStrategies))]
        public bool ConfirmMultiplePlaceOrderStrategies
        {
            get => confirmMultiplePlaceOrderStrategies;
            private set => confirmMultiplePlaceOrderStrategies = value;
        }
        private bool confirmMultiplePlaceOrderStrategies;

        /// <summary>
        /// Gets or sets a confirmation message if try to place order/update actions by TSL/TS with real connection while simulator is working
        /// </summary>
        [SharedMember(nameof(ConfirmTradingOnRealConnectionWithRunningSimulator))]
        public bool ConfirmTradingOnRealConnectionWithRunningSimulator
        {
            get => confirmTradingOnRealConnectionWithRunningSimulator;
            private set => confirmTradingOnRealConnectionWithRunningSimulator = value;
        }
        private bool confirmTradingOnRealConnectionWithRunningSimulator;

        /// <summary>
        /// Gets or sets a confirmation message if try to remove locked drawings
        /// </summary>
        [SharedMember(nameof(ConfirmToRemoveLockedDrawings))]
        public bool ConfirmToRemoveLockedDrawings
        {
            get => confirmToRemoveLockedDrawings;
            private set => confirmToRemoveLockedDrawings = value;
        }
        private bool confirmToRemoveLockedDrawings;

        /// <summary>
        /// Gets or sets a confirmation message if try to remove alerts
        /// </summary>
        [SharedMember(nameof(ConfirmToRemoveAlerts))]
        public bool ConfirmToRemoveAlerts
        {
            get => confirmToRemoveAlerts;
            private set => confirmToRemoveAlerts = value;
        }
        private bool confirmToRemoveAlerts;

        /// <summary>
        /// Globally enable external integration using protocol (RTD)
        /// </summary>
        [SharedMember(nameof(EnableRTD))]
        public bool EnableRTD
        {
            // An assignment of the same value returns early, so the RTD connection is not
            // restarted or disposed again.
            get => enableRTD;
            private set
            {
                if (enableRTD == value)
                {
                    return;
                }

                enableRTD = value;

#if AREA_RTD
                if (enableRTD)
                {
                    Application.Instance.RDPConnectionManager.StartConnection();
                }
                else
                {
                    Application.Instance.RDPConnectionManager.Dispose();
                }
#endif
            }
        }
        private bool enableRTD = false;

        /// <summary>
        /// Custom formula to be use separators among elements of excel query in order to distinguish properties
        /// </summary>
        [SharedMember(nameof(RtdCustomFormula))]
        public string RtdCustomFormula
        {
            // A null or empty value reads back as the default formula. Clearing the field
            // therefore restores the default rather than storing a blank.
            get => string.IsNullOrEmpty(rtdCustomFormula) ? Constants.DefaultRtdCustomFormula : rtdCustomFormula;
            set => rtdCustomFormula = value;
        }

        private string rtdCustomFormula;

        /// <summary>
        /// Custom formula to be use separators among elements of excel query in order to distinguish properties
        /// </summary>
        [SharedMember(nameof(RtdCustomSeparator))]
        public string RtdCustomSeparator
        {
            // A null or empty separator also falls back to its default.
            get => string.IsNullOrEmpty(rtdCustomSeparator) ? Constants.DefaultRtdCustomSeparator : rtdCustomSeparator;
            set => rtdCustomSeparator = value;
        }

        private string rtdCustomSeparator;

        /// <summary>
        /// Globally enable Telegram alerts
        /// </summary>
        [SharedMember("useTelegramAlerts")]
        public bool UseTelegramAlerts
        {
            get => useTelegramAlerts;
            private set => useTelegramAlerts = value;
        }
        private bool useTelegramAlerts = false;

        /// <summary>
        /// Gets a flag indicating whether startup wizard should be shown or not
        /// </summary>
        internal bool FirstTimeApplicationStarted
        {
            get => firstTimeApplicationStarted;
            private set => firstTimeApplicationStarted = value;
        }
        private bool firstTimeApplicationStarted = false;

        private readonly SharedMembersContainer sharedMembersContainer;

        #endregion Application
        #endregion

        #region Properties


        /// <summary>
        /// Headers of the separator groups that are expanded
        /// </summary>
        public readonly HashSet<string> ExpandedSeparators = new HashSet<string>();

        #region Application

        private const string LicenceSettings = "Licence settings";
        private const string GeneralSettings = "General settings";
        private const string ConnectionSettings = "Connection settings";
        private const string PluginSettings = "Plugin settings";
        private const string SeparatorsStates = "Separators states";
        private const string TimeZoneSettings = "Time zone settings";
        private const string DateFormat = "Date format";
        private const string UseSystemDateTimeFormat = "Use system date time format";
        private const string TimeFormat = "Time format";
        private const string SymbolsLists = "Symbols lists";
        private const string Templates = "Templates";
        private const string Linking = "Linking";
        private const string Synthetic = "Synthetic";
        private const string Watchers = "Watchers";
        private const string AlertMonitors = "AlertMonitors";
        private const string Sounds = "Sounds";

        private const string TabGeneral = "General";
        private const string TabControlCenter = "Control center";
        private const string TabTradingDefaults = "Trading defaults";
        private const string TabConfirmations = "Confirmations & Warnings";
        private const string TabTimeZoneOldVersions = "Time zone settings";

        private const string TabMailServer = "Mail server";
        private const string TabRTD = "Excel RTD";
        private const string TabAlgo = "Algo";
        private const string TabMessengers = "Messengers";
        private const string TabHotkeys = "Hotkeys";
        private const string TabPLAlerts = "P/L alerts";
        private const string TabTradingProtection = "Trading protection";

        #endregion Application

        #region Registry

        private const string CustomAccountNameProvider = "CustomAccountNameProvider";

        #endregion Registry

        #region Applicationxx



        private const string EnambleRTD = "EnambleRTD";
        private const string RTDCustomFormula = "RTDCustomFormula";
        private const string RTDCustomSeparator = "RTDCustomSeparator";



        private const string EnambleVsInteraction = "EnambleVsInteraction";
        private const string VsInteractionSocketPort = "VsInteractionSocketPort";
        private const string UseTelegramAlertsKey = "useTelegramAlerts";

        private const string pnlAlerts = "pnlAlerts";
        #endregion

        #region Host

        private const string timeInTrade = "timeInTrade";
        #endregion Host

        #region

        private const string Default = "Default";

        #endregion

        #region Setting item names

        private const string ColorThemeItemName = "Color theme";
        private const string ManageThemesItemName = "Manage themes";
        private const string LanguageItemName = "Language";
        private const string ClearCacheItemName = "Clear application cache";
        private const string DataLatencyLimitItemName = "Latency limit";
        private const string AutoSaveSettingsPeriodItemName = "Period";
        private const string SaveOnCloseItemName = "Save on close";
        private const string AutoDeleteLogsItemName = "logs auto deleting period";
        private const string SaveSymbolCacheItemName = "Save symbol cache";
        private const string DisplayQuantityInLotsItemName = "Display quantity in lots";
        private const string AbbreviateCryptoPricesItemName = "Abbreviate cryptocurrency prices";
        private const string UnloadInactiveWorkspacesItemName = "Send inactive Workspaces to Inactive page";
        private const string SoftwareRenderingItemName = "Software rendering";
        private const string IndependentWindowsItemName = "Independent windows";
        private const string HideAccountNameItemName = "Hide account name";
        private const string HidingDirectionItemName = "Hiding direction";
        private const string HiddenSymbolsCountItemName = "Number of symbol characters to display";
        private const string BetaVersionItemName = "Receive beta version of the terminal";
        private const string AutoUpdateItemName = "Perform automatic downloading of available updates";
        private const string TargetSymbolItemName = "Target symbol";
        private const string TargetAccountItemName = "Target account";
        private const string PrivacyPoliciesItemName = "Privacy Policies accepted";
        private const string MoveOldDefaultsItemName = "Move old indicators defaults";
        private const string RemoveLockedDrawingsItemName = "Remove locked drawings";

        private const string SlippageItemName = "Slippage";

        private const string TransparentBackgroundItemName = "Transparent background";
        private const string ConfirmOrderPlacementItemName = "Confirmation on an order placement";
        private const string ConfirmOrderCancellationItemName = "Confirmation on an order cancellation";
        private const string ConfirmModificationItemName = "Confirmation on order/position modification";
        private const string ConfirmPositionClosingItemName = "Confirmation on position closing";
        private const string ConfirmPositionReversingItemName = "Confirmation on position reversing";
        private const string CancelOrdersOnReversalItemName = "Cancelling orders during position reversal";
        private const string ConfirmTradingErrorsItemName = "Confirmation on trading errors";
        private const string ConfirmApplicationCloseItemName = "Confirmation on application close";
        private const string ConfirmBindCloseItemName = "Confirmation on close command from LINK";
        private const string ConfirmGroupCloseItemName = "Confirmation on close command from room";
        private const string WarnCloseTslItemName = "Warning if attempting to close TSL with active strategies";
        private const string WarnQuantityItemName = "Warning if quantity of order and position is too big";
        private const string ConfirmHotButtonsItemName = "Confirmation on Hot Buttons actions";
        private const string ConfirmMultipleOrdersItemName = "Confirmation on multiple orders/position performing by TS";
        private const string ConfirmSimulatorTradingItemName = "Confirmation on placing an order on live connection using simulator";
        private const string ConfirmRemoveLockedDrawingsItemName = "Confirmation on removing locked drawings";
        private const string ConfirmRemoveAlertsItemName = "Confirmation on removing alerts";

        private const string WindowPositionXItemName = "Window position X";
        private const string WindowPositionYItemName = "Window position Y";
        private const string WindowWidthItemName = "Window size width";
        private const string WindowHeightItemName = "Window size height";
        private const string FixedControlCenterItemName = "Blue application vertical dock";
        private const string ApplicationTimeZoneItemName = "Application time zone";
        private const string TradingStatusItemName = "Trading Status";
        private const string VersionTypeItemName = "Version type";

        private const string TimeZoneGroupName = "Time zone";
        private const string PluginsGroupName = "Plugins";
        private const string HotkeysListItemName = "Hotkeys";
        private const string TradingProtectionSeparatorName = "Trading Protection";
        private const string ApplicationLockSeparatorName = "Application Lock";

        #endregion

        public IList<SettingItem> Settings
        {
            get
            {
                #region General settings

                List<SettingItem> generalSettings = new List<SettingItem>();

                List<SelectItem> availableColorThemes = TradingPlatform.PresentationLayer.Plugins.Application.Instance.Themes.AvailableThemes.Select(e => new SelectItem(e.Name)
                {
                    SeparatorGroup = e.GetSeparatorGroup(),
                    SelectConfirmation = new MessageBoxParameters()
                    {
                        Message = loc._("The theme will be applied after restarting the terminal, do you want to restart the terminal now?"),
                        Buttons = MessageBoxButton.YesNo,
                        SuccessButtonCustomText = "Yes",
                        RefuseButtonCustomText = "No"
                    }
                }).ToList();

                // "Manage themes" is not a theme but an entry whose Action opens the themes
                // manager plugin. It sits in its own separator group with index 15.
                availableColorThemes.Add(new SelectItem(loc._(ManageThemesItemName))
                {
                    SeparatorGroup = new SettingItemSeparatorGroup(ManageThemesItemName, 15),
                    Action = delegate { TradingPlatform.PresentationLayer.Plugins.Application.Instance.SendCommand(new ApplicationCommandOpenPlugin() { Name = $"Themes { Constants.Manager }" }); },
                });

                // Only neutral cultures, such as "fr" rather than "fr-CA", are offered, minus
                // those that the branding hides. The stored value is the culture name.
                List<SelectItem> cultureInfos = CultureInfo.GetCultures(CultureTypes.NeutralCultures)
                    .Select(e => e.Name)
                    .Where(e => !Application.Instance.BrandingInformation.IsItemHidden(HostPluginRegistry.BrandingInformationCategories.PlatformLanguages, e))
                    .Select(e => new SelectItem(CultureInfo.GetCultureInfo(e).NativeName, e)).ToList();

                // The direction and character count items are shown only while "Hide account name"
                // is on.
                var relation = new SettingItemRelationVisibility(HideAccountNameItemName, true);

                List<SelectItem> timeFormats = new List<SelectItem>()
                {
                    new SelectItem(CountdownDirection.RemovingLeft.GetDescription(), (int)CountdownDirection.RemovingLeft),
                    new SelectItem(CountdownDirection.RemovingRight.GetDescription(), (int)CountdownDirection.RemovingRight),
                };

                List<SettingItem> appearanceSettings = new List<SettingItem>
                {
                    new SettingItemSelectorLocalized(ColorThemeItemName,
                        new SelectItem(Plugins.Application.Instance.Themes.SelectedTheme.Name), availableColorThemes)
                    {
                        Text = loc._("Appearance"), SortIndex = 1
                    },
                    new SettingItemSelectorLocalized(LanguageItemName,
                        new SelectItem(CultureInfo.DefaultThreadCurrentUICulture.DisplayName, CultureInfo.DefaultThreadCurrentUICulture.Name), cultureInfos)
                    {
                        Text = loc._("Localization"), SortIndex = 5
                    },
                    new SettingItemAction(ClearCacheItemName, (o) =>
                    {
                        Application.Instance.ClearCache();
                        return null;
                    })
                    {
                        Text = loc._("Cache options"), LabelText = loc._("Cache options"), SortIndex = 6
                    },
                    new SettingItemInteger(DataLatencyLimitItemName, DataLatencyLimitMs)
                    {
                        Text = loc._("Data Flow"), SortIndex = 10,
                        Minimum = 1, Increment = 1,
                    },
                    new SettingItemInteger(AutoSaveSettingsPeriodItemName, AutoSaveSettingsValue)
                    {
                        Text = loc._("Settings automatic saving"), SortIndex = 11,
                        Minimum = 1, Increment = 1, Maximum = 90, UseEnabilityToggler = true, Enabled = AutoSaveSettings
                    },
                    new SettingItemBoolean(SaveOnCloseItemName, AutoSaveSettingsAfterClosing)
                    {
                        Text = loc._("Settings - only when closing the application"), SortIndex = 12
                    },
                    new SettingItemInteger(AutoDeleteLogsItemName, Core.Instance.Loggers.AutoDeletePeriod)
                    {
                        Text = loc._("Auto log-deletion"), SortIndex = 13, Minimum = 1, Increment = 1, Maximum = 90,
                        UseEnabilityToggler = true, Enabled = Core.Instance.Loggers.EnableAutoDeleting
                    },
                    new SettingItemBoolean(SaveSymbolCacheItemName, IsBackupHistoricalSymbolsCache)
                    {
                        Text = loc._("Save on close"), SortIndex = 20
                    },
                    new SettingItemBoolean(DisplayQuantityInLotsItemName, DisplayQuantityInLots)
                    {
                        Text = loc._("Quantity in lots"), SortIndex = 30
                    },
                    new SettingItemBoolean(AbbreviateCryptoPricesItemName, TradingPlatform.BusinessLayer.Utils.GlobalSettings.AbbreviateCryptoPrices)
                    {
                        Text = loc._("Abbreviate prices like BTCUSD"), SortIndex = 50
                    },
                    new SettingItemBoolean(UnloadInactiveWorkspacesItemName, UnloadInactiveWorkspaces)
                    {
                        Text = loc._("Loading Workspaces"), SortIndex = 55
                    },
                    new SettingItemBoolean(SoftwareRenderingItemName, Application.Instance.WindowsManager.UseSoftwareRenderMode)
                    {
                        Text = loc._("Application startup options"), SortIndex = 57
                    },
                    new SettingItemBoolean(IndependentWindowsItemName, Application.Instance.WindowsManager.IndependentWindows)
                    {
                        Text = loc._("Application startup options"), SortIndex = 58
                    },
                    new SettingItemBoolean(HideAccountNameItemName, Application.Instance.PrivacySettings.HideAccountName)
                    {
                        Text = loc._("Privacy preferences"), SortIndex = 60
                    },
                    new SettingItemSelectorLocalized(HidingDirectionItemName, timeFormats.FirstOrDefault(e=>e.Value.Equals((int)Application.Instance.PrivacySettings.HideAccountNameDirection)),timeFormats)
                    {
                        Text = loc._("Direction"), SortIndex = 65, Relation = relation
                    },
                    new SettingItemInteger(HiddenSymbolsCountItemName, Application.Instance.PrivacySettings.HideAccountNameSymbolsCount)
                    {
                        Text = loc._("Number of characters"), SortIndex = 70, Minimum = 1, Maximum = 1000, Increment = 1, Relation = relation
                    },


                    new SettingItemBoolean(BetaVersionItemName,
                        Application.Instance.UpdatesManager.SelectedVersionType == VersionType.Beta)
                    {
                        SortIndex = 70
                    },
                    new SettingItemBoolean(AutoUpdateItemName, UseAutoUpdate)
                    {
                        SortIndex = 71
                    },
                    new SettingItemSymbol(TargetSymbolItemName, DefaultSymbol)
                    {
                        Text = loc._("Symbol chart"), UseEnabilityToggler = true, Enabled = IsDefaultSymbolActive, SortIndex = 7
                    },
                    new SettingItemAccount(TargetAccountItemName, DefaultAccount)
                    {
                        Text = loc._("Account connection"), UseEnabilityToggler = true, Enabled = IsDefaultAccountActive, SortIndex = 7
                    },
                    new SettingItemBoolean(PrivacyPoliciesItemName, IsPrivacyPoliciesAccepted)
                    {VisibilityMode = VisibilityMode.Invisible},
                    new SettingItemBoolean(MoveOldDefaultsItemName, MoveOldDrawingDefaults)
                    {VisibilityMode = VisibilityMode.Invisible},
                    new SettingItemBoolean(RemoveLockedDrawingsItemName, IsLockedDrawingsRemoveAllowed)
                    {
                        VisibilityMode = VisibilityMode.Invisible
                    }
                };

                SettingItemGroup appearanceSettingItemGroup = new SettingItemGroup(TabGeneral,appearanceSettings, 10);

                generalSettings.Add(appearanceSettingItemGroup);

                ICustomizable controlCenter = Application.Instance.ControlCenter;
                if (controlCenter != null)
                {
                    generalSettings.Add(new SettingItemGroup(TabControlCenter, controlCenter.Settings, 15));
                }
                generalSettings.Add(new SettingItemGroup(Sounds, new List<SettingItem>(Application.Instance.SoundManager.Settings), 20));



                #endregion General settings

                #region Trading settings

                {
                    List<SettingItem> orderSettings = new List<SettingItem>
                    {
                        new SettingItemInteger(SlippageItemName, Slippage)
                        {
                            Text = loc._("Slippage"),
                            SortIndex = 10,Minimum=0,Maximum=int.MaxValue,Increment=1
                        }
                    };

                    var orderSettingItemGroup = new SettingItemGroup(TabTradingDefaults, orderSettings, 30);

                    // This group stays in the tree so that Slippage is still saved and loaded, but
                    // it is never shown.
                    orderSettingItemGroup.VisibilityMode = VisibilityMode.Invisible;    //displaying only in old settings
                    generalSettings.Add(orderSettingItemGroup);
                }

                // One separator with an empty header groups every confirmation except the
                // transparent background option, which has SortIndex -10 and so sorts first.
                SettingItemSeparatorGroup orderConfirmationSeparator = new SettingItemSeparatorGroup(string.Empty, 0);

                List<SettingItem> confirmationSettings = new List<SettingItem>
                {
                    new SettingItemBoolean(TransparentBackgroundItemName, UseTransparentBackgroundForConfirmation)
                    {
                        Text = loc._("Appearance"), SortIndex = -10
                    },
                    new SettingItemBoolean(ConfirmOrderPlacementItemName, ConfirmOrderPlacement)
                    {
                        Text = loc._("Order placement mode"), SortIndex = 00,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmOrderCancellationItemName, ConfirmOrderCancellation)
                    {
                        Text = loc._("Order confirmation"), SortIndex = 10,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmModificationItemName, ConfirmOrderPositionModification)
                    {
                        Text = loc._("Order/Position modification"), SortIndex = 20,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmPositionClosingItemName, ConfirmPositionClosing)
                    {
                        Text = loc._("Close Position"), SortIndex = 25,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmPositionReversingItemName, ConfirmPositionReversing)
                    {
                        Text = loc._("Position reverse"), SortIndex = 30,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(CancelOrdersOnReversalItemName, ConfirmPositionReversingOrdersCancellation)
                    {
                        Text = loc._("Cancelling orders during position reversal"), SortIndex = 31,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmTradingErrorsItemName, ConfirmTradingErrors)
                    {
                        Text = loc._("Trading error"), SortIndex = 35,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmApplicationCloseItemName, ConfirmApplicationClose)
                    {
                        Text = loc._("Close application"), SortIndex = 40,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmBindCloseItemName, ConfirmBindClose)
                    {
                        Text = loc._("Close LINK"), SortIndex = 45,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmGroupCloseItemName, ConfirmGroupClose)
                    {
                        Text = loc._("Close room"), SortIndex = 47,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(WarnCloseTslItemName, WarnIfCloseTSLWithActiveStrategies)
                    {
                        Text = loc._("Close Trading Strategy Language"), SortIndex = 50,VisibilityMode = VisibilityMode.Invisible,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(WarnQuantityItemName, WarnIfOrderQuantityExceeds)
                    {
                        Text = loc._("Volume warning"), SortIndex = 60,VisibilityMode = VisibilityMode.Invisible,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmHotButtonsItemName, ConfirmHotButtonAction)
                    {
                        Text = loc._("Hot Buttons actions"), SortIndex = 80,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmMultipleOrdersItemName, ConfirmMultiplePlaceOrderStrategies)
                    {
                        Text = loc._("Multiple orders using Trading Settings"), SortIndex = 90,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmSimulatorTradingItemName, ConfirmTradingOnRealConnectionWithRunningSimulator)
                    {
                        Text = loc._("Send orders from simulator"), SortIndex = 100,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmRemoveLockedDrawingsItemName, ConfirmToRemoveLockedDrawings)
                    {
                        Text = loc._("Removal of locked drawings"), SortIndex = 110,SeparatorGroup= orderConfirmationSeparator
                    },
                    new SettingItemBoolean(ConfirmRemoveAlertsItemName, ConfirmToRemoveAlerts)
                    {
                        Text = loc._("Removing alerts"), SortIndex = 120,SeparatorGroup= orderConfirmationSeparator
                    }
                };

                generalSettings.Add(new SettingItemGroup(TabConfirmations, confirmationSettings, 40));
                #endregion Trading settings

                #region Mail server
                generalSettings.Add(new SettingItemGroup(TabMailServer, Core.Instance.MailUtils.Settings, 60)
                {
                    VisibilityMode = VisibilityMode.Invisible,
                });
                #endregion Mail server

                #region Time zone settings
                {
                    // These values are invisible and kept here only so that they travel with the
                    // settings file.
                    List<SettingItem> subTimeZoneSettings = new List<SettingItem>
                    {
                        new SettingItemInteger(WindowPositionXItemName, ActiveWindowBound.X),
                        new SettingItemInteger(WindowPositionYItemName, ActiveWindowBound.Y),
                        new SettingItemInteger(WindowWidthItemName, ActiveWindowBound.Width),
                        new SettingItemInteger(WindowHeightItemName, ActiveWindowBound.Height),
                        new SettingItemBoolean(FixedControlCenterItemName, Application.Instance.FixedControlCenter),
                        new SettingItemTimeZone(ApplicationTimeZoneItemName, Core.Instance.TimeUtils.SelectedTimeZone),
                        new SettingItemString(TradingStatusItemName, Core.Instance.TradingStatus.ToString()),
                        new SettingItemInteger(VersionTypeItemName, (int)UserVersionType),
                    };

                    SettingItemGroup sig = new SettingItemGroup(TimeZoneSettings, subTimeZoneSettings)
                    {
                        VisibilityMode = VisibilityMode.Invisible
                    };
                    generalSettings.Add(sig);
                }

                {
                    List<SettingItem> subDateFormatSettings = new List<SettingItem>
                    {
                        new SettingItemBoolean(UseSystemDateTimeFormat,
                            Core.Instance.TimeUtils.UseUICultureInfo)
                        {
                            Text = loc._(UseSystemDateTimeFormat)
                        }
                    };

                    List<SelectItem> availableTimeFormats = new()
                    {
                        new SelectItem(loc._("western format"), (int)TimeUtils.TimeFormat.Standard),
                        new SelectItem(loc._("Military/24-Hour"), (int)TimeUtils.TimeFormat.MilitaryOrInternationalStandard),
                    };

                    // The stored value is cast back to TimeFormat for comparison. If no entry
                    // matches the current format, the selection is null.
                    subDateFormatSettings.Add(new SettingItemSelectorLocalized(TimeFormat, availableTimeFormats.Find(e => (TimeUtils.TimeFormat)(object)e.Value == Core.Instance.TimeUtils.TimeHoursFormat), availableTimeFormats)
                    {
                        Text = TimeFormat,
                        Relation = new SettingItemRelationEnability(UseSystemDateTimeFormat, false)
                    });

                    // The sample date is 27 January of the current year. A day above 12 keeps day
                    // and month apart in every preview: "dd/MM" shows 27/01, while "MM/dd" shows
                    // 01/27.
                    DateTime d = DateTime.Now;
                    d = new DateTime(d.Year, 1, 27);
                    List<SelectItem> availableDateFormats = TradingPlatform.BusinessLayer.TimeUtils.AvailableDateFormats.Select(e => new SelectItem(d.ToString(e, Core.Instance.TimeUtils.CultureInfo), e)).ToList();

                    subDateFormatSettings.Add(new SettingItemSelectorLocalized(DateFormat,
                        availableDateFormats.Find(e => (string)(object)e.Value == Core.Instance.TimeUtils.DateFormatPattern), availableDateFormats)
                    {
                        Text = DateFormat,
                        Relation = new SettingItemRelationEnability(UseSystemDateTimeFormat, false)
                    });

                    #region Favorite time zones

                    List<SettingItem> subFavoriteTimeZonesSettings = new List<SettingItem>();
                    foreach (TradingPlatform.BusinessLayer.TimeZone item in Application.Instance.FavoriteTimeZones)
                    {
                        // The local zone is left out of the editable favorites, and the setter
                        // always puts it back at index 0.
                        if (item.TimeZoneType == TimeZoneType.Local)
                        {
                            continue;
                        }
                        subFavoriteTimeZonesSettings.Add(new SettingItemTimeZone(item.TimeZoneInfo.Id, item));
                    }

                    subDateFormatSettings.Add(new SettingItemTimeZoneManager(TimeZoneGroupName, subFavoriteTimeZonesSettings));
                    #endregion

                    SettingItemGroup sig = new (TimeZoneGroupName, subDateFormatSettings, 80);

                    generalSettings.Add(sig);
                }
                #endregion Time zone settings

                #region RTDSettingsTab
                {

                    // The formula and separator fields are enabled only while the RTD switch is
                    // on.
                    SettingItemRelationEnability rtdRelation = new SettingItemRelationEnability(EnambleRTD, true);

                    List<SettingItem> list = new List<SettingItem>
                    {
                        new SettingItemBooleanSwitcher(EnambleRTD, EnableRTD)
                        {
                            Text = loc._("Enable data transfer via RTD"), SortIndex = 10
                        },
                        new SettingItemString(RTDCustomFormula, RtdCustomFormula)
                        {
                            Text = loc._("Custom formula"),
                            SortIndex = 20,
                            Relation = rtdRelation
                        },
                        new SettingItemString(RTDCustomSeparator, RtdCustomSeparator)
                        {
                            Text = loc._("Custom separator"),
                            SortIndex = 20,
                            Relation = rtdRelation
                        }
                    };

                    generalSettings.Add(new SettingItemGroup(TabRTD, list, 90));
                }
                #endregion RTDSettingsTab

                #region Visual Studio integration

                {
                    var list = new List<SettingItem>
                    {
                        new SettingItemInteger(VsInteractionSocketPort, Application.Instance.VsConnectionManager.PortNumber)
                        {
                            Text = loc._("Port number"),
                            SortIndex = 10,Minimum=0,Maximum=ushort.MaxValue
                        },
                        new SettingItemBoolean(EnambleVsInteraction, Application.Instance.VsConnectionManager.Enable)
                        {
                            Text = loc._("Enable Visual Studio integration"),
                            SortIndex = 20
                        }
                    };

                    generalSettings.Add(new SettingItemGroup(TabAlgo, list,91));
                }
                #endregion Visual Studio integration

                #region ExtensionsSettings
                IList<SettingItem> ExtensionsSettings = Core.Instance.Messengers.Settings;
                List<SettingItem> integrationSettings = new List<SettingItem>();

                foreach (SettingItem item in ExtensionsSettings)
                {
                    // Only group items whose value is a list are carried into the Plugins tab. Any
                    // other top-level messenger item is dropped from the tree.
                    if (item is SettingItemGroup genericConstructorSettingItemGroup && genericConstructorSettingItemGroup.Value is IList<SettingItem> subGroupSettings)
                    {
                        if (genericConstructorSettingItemGroup.Name == TabMessengers)
                        {
                            // Every item of the Messengers group is moved under one separator
                            // headed with the localized group name.
                            SettingItemSeparatorGroup tab = new SettingItemSeparatorGroup(loc._(TabMessengers), 0);

                            foreach (SettingItem subGroupSetting in subGroupSettings)
                            {
                                subGroupSetting.SeparatorGroup = tab;
                            }

                            // The Telegram switch is enabled only while the useTelegramAlerts item
                            // is on.
                            genericConstructorSettingItemGroup.AddItem(
                                new SettingItemBoolean(Constants.EnableUseTelegramAlerts, UseTelegramAlerts)
                                {
                                    Text = loc._(Constants.UseTelegramAlerts),
                                    SeparatorGroup = tab,
                                    Relation = new SettingItemRelationEnability(UseTelegramAlertsKey, true)
                                });
                        }

                        if (genericConstructorSettingItemGroup.Name == Constants.AlertMonitor)
                        {
                            SettingItemSeparatorGroup tab = new SettingItemSeparatorGroup(loc._(Constants.AlertMonitor), 0);

                            foreach (SettingItem subGroupSetting in subGroupSettings)
                            {
                                subGroupSetting.SeparatorGroup = tab;
                            }
                        }

                        // Groups of every name are kept, including those that get no separator.
                        integrationSettings.Add(genericConstructorSettingItemGroup);
                    }
                }

                generalSettings.Add(new SettingItemGroup(PluginsGroupName, integrationSettings, 0));
                #endregion

                #region Platform Hotkeys
                {
                    generalSettings.Add(new SettingItemGroup(TabHotkeys, new List<SettingItem>
                    {
                        new SettingItemHotkeyList(HotkeysListItemName,
                            Application.Instance.Hotkeys.Select(e => e.Information).ToList(),
                            Application.Instance.CustomHotkeysContainer, 0)
                    }, 0));
                }
                #endregion

                #region Trading Protection

                {
                    SettingItemSeparatorGroup tradingProtectionSeparator = new SettingItemSeparatorGroup(TradingProtectionSeparatorName, 0);
                    IList<SettingItem> tradingProtectionSettingItems = Core.Instance.TradingProtection.Settings;
                    // The protection items get their separator assigned here, on the same item
                    // objects that the component returned.
                    foreach (SettingItem setting in tradingProtectionSettingItems)
                    {
                        setting.SeparatorGroup = tradingProtectionSeparator;
                    }
                    List<SettingItem> settings = new List<SettingItem>();

                    #region General TradingProtection settings

                    settings.AddRange(tradingProtectionSettingItems);

                    #endregion

                    #region App lock

                    {
                        // The lock timeout (at least 1 minute) and the PIN share one separator
                        // inside the Trading protection tab.
                        var applicationLockSeparator = new SettingItemSeparatorGroup(ApplicationLockSeparatorName, 0);

                        settings.Add(new SettingItemInteger(nameof(ApplicationLockTimeoutMin), ApplicationLockTimeoutMin)
                        {
                            Minimum = 1, Increment = 1,
                            Text = loc._($"Inactivity time (min)"),
                            SortIndex = 52,
                            SeparatorGroup = applicationLockSeparator
                        });

                        settings.Add(new SettingItemString(nameof(ApplicationLockPIN), ApplicationLockPIN)
                        {
                            Text = loc._($"PIN-code"), SortIndex = 54,
                            SeparatorGroup = applicationLockSeparator
                        });
                    }

                    #endregion

                    generalSettings.Add(new SettingItemGroup(TabTradingProtection, settings, 100));
                }

                #endregion

                // A new tree is built on every read, so editing a returned item changes nothing
                // until the list is passed back to the setter.
                return generalSettings;
            }
            set
            {
                // A null list is ignored. Any group or item missing from a non-null list leaves
                // the matching current value unchanged, because every branch below is guarded by
                // TryGetValue.
                if (value == null)
                {
                    return;
                }

                // Items are looked up by their Name, not by position. Renaming any of the
                // *ItemName constants breaks reading of files that were saved with the old name.
                SettingsHolder settingsHolder = new SettingsHolder(value);
                SettingsHolder items;

                #region General settings
                if (settingsHolder.TryGetValue(TabGeneral, out SettingItem appearanceSettingItem))
                {
                    items = new SettingsHolder(appearanceSettingItem.Value as IList<SettingItem>);

                    #region Application interface
                    if (items.TryGetValue(AutoSaveSettingsPeriodItemName, out SettingItem autoSaveSettingsValueItem))
                    {
                        AutoSaveSettingsValue = (int)autoSaveSettingsValueItem.Value;
                        // The period and its on/off state share one item. Enabled carries the
                        // toggle and Value carries the minutes, in the range 1 to 90 set in the
                        // getter.
                        AutoSaveSettings = autoSaveSettingsValueItem.Enabled;
                    }
                    if (items.TryGetValue(SaveOnCloseItemName, out SettingItem autoSaveSettingsAfterClosingItem))
                    {
                        AutoSaveSettingsAfterClosing = (bool)autoSaveSettingsAfterClosingItem.Value;

                        // When the user changes "Save on close", that single item is written into
                        // the existing settings file at General settings / General right away. The
                        // choice is kept even if the application later exits without a full save.
                        if (autoSaveSettingsAfterClosingItem.ValueChangingReason == SettingItemValueChangingReason.User)
                        {
                            SaveSettings(autoSaveSettingsAfterClosingItem, GeneralSettings, TabGeneral);
                        }
                    }
                    if (items.TryGetValue(AutoDeleteLogsItemName, out SettingItem autoDeleteLoggerItemsSettingItem))
                    {
                        Core.Instance.Loggers.EnableAutoDeleting = autoDeleteLoggerItemsSettingItem.Enabled;
                        Core.Instance.Loggers.AutoDeletePeriod = (int)autoDeleteLoggerItemsSettingItem.Value;
                    }
                    if (items.TryGetValue(SaveSymbolCacheItemName, out SettingItem isBackupHistoricalSymbolsCacheItem))
                    {
                        IsBackupHistoricalSymbolsCache = (bool)isBackupHistoricalSymbolsCacheItem.Value;
                    }
                    if (items.TryGetValue(DisplayQuantityInLotsItemName, out SettingItem displayQuantityInLotsItem))
                    {
                        DisplayQuantityInLots = (bool)displayQuantityInLotsItem.Value;
                    }
                    if (items.TryGetValue(nameof(DisplayQuantityInLotsEquitiesETF), out SettingItem displayQuantityInLotsEquitiesETFItem))
                    {
                        DisplayQuantityInLotsEquitiesETF = (bool)displayQuantityInLotsEquitiesETFItem.Value;
                    }
                    if (items.TryGetValue(nameof(DisplayQuantityInLotsForex), out SettingItem displayQuantityInLotsForexItem))
                    {
                        DisplayQuantityInLotsForex = (bool)displayQuantityInLotsForexItem.Value;
                    }
                    if (items.TryGetValue(nameof(DisplayQuantityInLotsCryptoSwap), out SettingItem displayQuantityInLotsCryptoSwapItem))
                    {
                        DisplayQuantityInLotsCryptoSwap = (bool)displayQuantityInLotsCryptoSwapItem.Value;
                    }
                    if (items.TryGetValue(UnloadInactiveWorkspacesItemName, out SettingItem unloadInactiveWorkspacesItem))
                    {
                        UnloadInactiveWorkspaces = (bool)unloadInactiveWorkspacesItem.Value;
                    }
                    if (items.TryGetValue(DataLatencyLimitItemName, out SettingItem DataLatencyLimitMsItem))
                    {
                        DataLatencyLimitMs = (int)DataLatencyLimitMsItem.Value;
                    }
                    if (items.TryGetValue(SoftwareRenderingItemName, out SettingItem useSoftwareRenderModeItem))
                    {
                        Application.Instance.WindowsManager.UseSoftwareRenderMode = (bool)useSoftwareRenderModeItem.Value;
                    }
                    if (items.TryGetValue(IndependentWindowsItemName, out SettingItem independentWindowsItem))
                    {
                        Application.Instance.WindowsManager.IndependentWindows = (bool)independentWindowsItem.Value;
                    }
                    if (items.TryGetValue(HideAccountNameItemName, out SettingItem hideAccountNameItem))
                    {
                        Application.Instance.PrivacySettings.HideAccountName = (bool)hideAccountNameItem.Value;
                    }
                    if (items.TryGetValue(HidingDirectionItemName, out SettingItem hideAccountNameDirectionItem))
                    {
                        Application.Instance.PrivacySettings.HideAccountNameDirection = (CountdownDirection)hideAccountNameDirectionItem.GetValue<int>();
                    }
                    if (items.TryGetValue(HiddenSymbolsCountItemName, out SettingItem hideAccountNameSymbolsCountItem))
                    {
                        Application.Instance.PrivacySettings.HideAccountNameSymbolsCount = (int)hideAccountNameSymbolsCountItem.Value;
                    }
                    if (items.TryGetValue(AbbreviateCryptoPricesItemName, out SettingItem abbreviateCryptoPricesItem))
                    {
                        TradingPlatform.BusinessLayer.Utils.GlobalSettings.AbbreviateCryptoPrices = (bool)abbreviateCryptoPricesItem.Value;
                    }

                    if (items.TryGetValue(LanguageItemName, out SettingItem culture))
                    {
                        // The item holds a SelectItem whose Value is a neutral culture name such
                        // as "de". CultureInfo.GetCultureInfo throws on an unknown name, and that
                        // throw ends the rest of this setter.
                        CultureInfo ci = CultureInfo.GetCultureInfo((culture.Value as SelectItem).Value.ToString());
                        Application.Instance.ChangeCulture(ci);
                    }
                    if (items.TryGetValue(ColorThemeItemName, out SettingItem newSelectedColorThemeItem))
                    {
                        string themeName = newSelectedColorThemeItem.GetValue<string>();
                        ITheme selectedTheme = Plugins.Application.Instance.Themes.AvailableThemes.FirstOrDefault(e => e.Name == themeName);
                        // An unknown theme name falls back to the first available theme. That
                        // fallback is null only if no themes exist.
                        Plugins.Application.Instance.Themes.SelectedTheme = selectedTheme ?? Plugins.Application.Instance.Themes.AvailableThemes.FirstOrDefault();
                    }
                    if (items.TryGetValue(BetaVersionItemName, out SettingItem newVersionTypeItem))
                    {
                        Application.Instance.UpdatesManager.SelectedVersionType = (bool)newVersionTypeItem.Value ? VersionType.Beta : VersionType.Stable;
                    }
                    if (items.TryGetValue(AutoUpdateItemName, out SettingItem useAutoUpdateItem))
                    {
                        UseAutoUpdate = (bool)useAutoUpdateItem.Value;
                    }
                    if (items.TryGetValue(TargetSymbolItemName, out SettingItem tryDefaultSymbol))
                    {
                        IsDefaultSymbolActive = tryDefaultSymbol.Enabled;
                        // Unlike the account, the symbol is taken as is, so a null value clears
                        // the default symbol.
                        DefaultSymbol = (Symbol)tryDefaultSymbol.Value;
                    }

                    if (items.TryGetValue(TargetAccountItemName, out SettingItem tryDefaultAccount))
                    {
                        IsDefaultAccountActive = tryDefaultAccount.Enabled;

                        // The default account is replaced only by an Account that has a connection
                        // id. Otherwise the previous account is kept, while the enabled flag is
                        // still updated.
                        if (tryDefaultAccount.Value is Account defaultAccount && !string.IsNullOrEmpty(defaultAccount.ConnectionId))
                            DefaultAccount = defaultAccount;
                    }

                    if (items.TryGetValue(PrivacyPoliciesItemName, out SettingItem isPrivacyPoliciesAccepted))
                    {
                        IsPrivacyPoliciesAccepted = (bool)isPrivacyPoliciesAccepted.Value;
                    }

                    if (items.TryGetValue(MoveOldDefaultsItemName, out SettingItem moveOldSettingsDefaultItem))
                    {
                        MoveOldDrawingDefaults = (bool)moveOldSettingsDefaultItem.Value;
                    }

                    if (items.TryGetValue(RemoveLockedDrawingsItemName, out SettingItem isLockedDrawingsRemoveAllowedItem))
                    {
                        IsLockedDrawingsRemoveAllowed = (bool)isLockedDrawingsRemoveAllowedItem.Value;
                    }
                    #endregion Application interface
                }
                #endregion General settings

                #region Control center settings
                if (settingsHolder.TryGetValue(TabControlCenter, out SettingItem controlCenterSettingGroup))
                {
                    // The control center group is applied only when its value is a concrete
                    // List<SettingItem>, not just any IList.
                    if (controlCenterSettingGroup.Value is List<SettingItem> controlCenterSettings)
                    {
                        ICustomizable launchpanelContainer = Application.Instance.ControlCenter;
                        if (launchpanelContainer != null)
                        {
                            launchpanelContainer.Settings = controlCenterSettings;
                        }
                    }
                }
                #endregion Control center settings

                #region Sounds
                if (settingsHolder.TryGetValue(Sounds, out SettingItem soundsGroup))
                {
                    Application.Instance.SoundManager.Settings = soundsGroup.Value as IList<SettingItem>;
                }
                #endregion Sounds

                #region Trading settings
                if (settingsHolder.TryGetValue(TabTradingDefaults, out SettingItem orderSettingsGroup))
                {
                    items = new SettingsHolder(orderSettingsGroup.Value as IList<SettingItem>);

                    #region Orders settings
                    if (items.TryGetValue(SlippageItemName, out SettingItem slippageItem))
                    {
                        Slippage = (int)slippageItem.Value;
                    }
                    #endregion Orders settings
                }

                #region Orders confirmation
                if (settingsHolder.TryGetValue(TabConfirmations, out SettingItem confirmationGroup))
                {
                    items = new SettingsHolder(confirmationGroup.Value as IList<SettingItem>);

                    if (items.TryGetValue(TransparentBackgroundItemName, out SettingItem useTransparentBackgroundForConfirmationItem))
                    {
                        UseTransparentBackgroundForConfirmation = (bool)useTransparentBackgroundForConfirmationItem.Value;
                    }

                    if (items.TryGetValue(ConfirmOrderPlacementItemName, out SettingItem confirmOrderPlacementItem))
                    {
                        ConfirmOrderPlacement = (bool)confirmOrderPlacementItem.Value;
                    }
                    if (items.TryGetValue(ConfirmOrderCancellationItemName, out SettingItem confirmOrderCancellationItem))
                    {
                        ConfirmOrderCancellation = (bool)confirmOrderCancellationItem.Value;
                    }
                    if (items.TryGetValue(ConfirmModificationItemName, out SettingItem confirmOrderPositionModificationItem))
                    {
                        ConfirmOrderPositionModification = (bool)confirmOrderPositionModificationItem.Value;
                    }
                    if (items.TryGetValue(ConfirmPositionReversingItemName, out SettingItem confirmPositionReversingItem))
                    {
                        ConfirmPositionReversing = (bool)confirmPositionReversingItem.Value;
                    }
                    if (items.TryGetValue(CancelOrdersOnReversalItemName, out SettingItem confirmPositionReversingOrdersCancellationItem))
                    {
                        ConfirmPositionReversingOrdersCancellation = (bool)confirmPositionReversingOrdersCancellationItem.Value;
                    }
                    if (items.TryGetValue(ConfirmPositionClosingItemName, out SettingItem confirmPositionClosingItem))
                    {
                        ConfirmPositionClosing = (bool)confirmPositionClosingItem.Value;
                    }
                    if (items.TryGetValue(ConfirmTradingErrorsItemName, out SettingItem confirmTradingErrorsItem))
                    {
                        ConfirmTradingErrors = (bool)confirmTradingErrorsItem.Value;
                    }
                    if (items.TryGetValue(ConfirmApplicationCloseItemName, out SettingItem confirmationApplicationCloseItem))
                    {
                        ConfirmApplicationClose = (bool)confirmationApplicationCloseItem.Value;
                    }
                    if (items.TryGetValue(ConfirmBindCloseItemName, out SettingItem confirmBindCloseItem))
                    {
                        ConfirmBindClose = (bool)confirmBindCloseItem.Value;
                    }
                    if (items.TryGetValue(ConfirmGroupCloseItemName, out SettingItem confirmGroupCloseItem))
                    {
                        ConfirmGroupClose = (bool)confirmGroupCloseItem.Value;
                    }
                    if (items.TryGetValue(WarnCloseTslItemName, out SettingItem warnIfCloseTSLWithActiveStrategiesItem))
                    {
                        WarnIfCloseTSLWithActiveStrategies = (bool)warnIfCloseTSLWithActiveStrategiesItem.Value;
                    }
                    if (items.TryGetValue(WarnQuantityItemName, out SettingItem warnIfOrderQuantityExceedsItem))
                    {
                        WarnIfOrderQuantityExceeds = (bool)warnIfOrderQuantityExceedsItem.Value;
                    }

                    if (items.TryGetValue(ConfirmHotButtonsItemName, out SettingItem confirmHotButtonActionItem))
                    {
                        ConfirmHotButtonAction = (bool)confirmHotButtonActionItem.Value;
                    }

                    if (items.TryGetValue(ConfirmMultipleOrdersItemName, out SettingItem confirmMultiplePlaceOrderStrategiesItem))
                    {
                        ConfirmMultiplePlaceOrderStrategies = (bool)confirmMultiplePlaceOrderStrategiesItem.Value;
                    }

                    if (items.TryGetValue(ConfirmSimulatorTradingItemName, out SettingItem confirmTradingOnRealConnectionWithRunningSimulatorItem))
                    {
                        ConfirmTradingOnRealConnectionWithRunningSimulator = (bool)confirmTradingOnRealConnectionWithRunningSimulatorItem.Value;
                    }

                    if (items.TryGetValue(ConfirmRemoveLockedDrawingsItemName, out SettingItem confirmToRemoveLockedDrawingsItem))
                    {
                        ConfirmToRemoveLockedDrawings = (bool)confirmToRemoveLockedDrawingsItem.Value;
                    }

                    if (items.TryGetValue(ConfirmRemoveAlertsItemName, out SettingItem confirmToRemoveAlertsItem))
                    {
                        ConfirmToRemoveAlerts = (bool)confirmToRemoveAlertsItem.Value;
                    }
                }
                #endregion Orders confirmation
                #endregion Trading settings

                #region Mail server
                if (settingsHolder.TryGetValue(TabMailServer, out SettingItem mailServerCourierManagerGroup))
                {
                    Core.Instance.MailUtils.Settings = mailServerCourierManagerGroup.Value as IList<SettingItem>;
                }
                #endregion Mail server

                #region Time zone settings
                if (settingsHolder.TryGetValue(TimeZoneSettings, out SettingItem timeZoneGroup))
                {
                    items = new SettingsHolder(timeZoneGroup.Value as IList<SettingItem>);
                    // Each window coordinate missing from the file stays 0.
                    Rectangle rect = new();
                    if (items.TryGetValue(WindowPositionXItemName, out SettingItem appWindowBoundSettingItem))
                    {
                        rect.X = (int)appWindowBoundSettingItem.Value;
                    }
                    if (items.TryGetValue(WindowPositionYItemName, out appWindowBoundSettingItem))
                    {
                        rect.Y = (int)appWindowBoundSettingItem.Value;
                    }
                    if (items.TryGetValue(WindowWidthItemName, out appWindowBoundSettingItem))
                    {
                        rect.Width = (int)appWindowBoundSettingItem.Value;
                    }
                    if (items.TryGetValue(WindowHeightItemName, out appWindowBoundSettingItem))
                    {
                        rect.Height = (int)appWindowBoundSettingItem.Value;
                    }

                    if (items.TryGetValue(FixedControlCenterItemName, out SettingItem fixedControlCenterItemItem))
                    {
                        Application.Instance.FixedControlCenter = (bool)fixedControlCenterItemItem.Value;
                    }

                    if (items.TryGetValue(ApplicationTimeZoneItemName, out SettingItem selectedTimeZoneItem))
                    {
                        Core.Instance.TimeUtils.SelectedTimeZone = (TradingPlatform.BusinessLayer.TimeZone)selectedTimeZoneItem.Value;
                    }

                    if (items.TryGetValue(TradingStatusItemName, out SettingItem tradingStatusItem))
                    {
                        // Enum.Parse throws on an unknown status name. The rest of the setter is
                        // then skipped.
                        Core.Instance.TradingStatus = (TradingStatus)Enum.Parse(typeof(TradingStatus), tradingStatusItem.Value.ToString());
                    }

                    if (items.TryGetValue(VersionTypeItemName, out SettingItem versionTypeItem))
                    {
                        UserVersionType = (VersionType)(int)versionTypeItem.Value;
                    }


                    // An all-zero rectangle is not applied, so the current bound is kept. A
                    // non-empty one goes through the ActiveWindowBound setter, which snaps it to a
                    // known screen.
                    if (!rect.IsEmpty) ActiveWindowBound = rect;
                }

                // The date, time and time zone group is stored under the "Time zone" name. The
                // separate "Time zone settings" group above holds the hidden window and version
                // values.
                if (settingsHolder.TryGetValue(TimeZoneGroupName, out SettingItem timeZoneGroupOldVersions))
                {
                    items = new SettingsHolder(timeZoneGroupOldVersions.Value as IList<SettingItem>);
                    if (items.TryGetValue(UseSystemDateTimeFormat, out SettingItem useUiCultureInfo))
                    {
                        Core.Instance.TimeUtils.UseUICultureInfo = (bool)useUiCultureInfo.Value;
                    }

                    if (items.TryGetValue(DateFormat, out SettingItem dataFormat))
                    {
                        var selectedDateFormat = dataFormat.Value as SelectItem;
                        // A non-SelectItem value is skipped, so the current date pattern stays.
                        if (selectedDateFormat != null) Core.Instance.TimeUtils.DateFormatPattern = (string)(object)selectedDateFormat.Value;
                    }
                    if (items.TryGetValue(TimeFormat, out SettingItem timeFormat))
                    {
                        var selectedTimeFormat = (timeFormat.Value as SelectItem);
                        if (selectedTimeFormat != null) Core.Instance.TimeUtils.TimeHoursFormat = (TimeUtils.TimeFormat)(object)selectedTimeFormat.Value;
                    }

                    if (items.TryGetValue(TimeZoneGroupName, out SettingItem favoriteTimeZonesGroup))
                    {
                        // The favorites list is replaced as a whole by the manager item's list.
                        Application.Instance.FavoriteTimeZones = (favoriteTimeZonesGroup as SettingItemTimeZoneManager).FavoriteTimeZones;
                    }

                    // The local zone must always sit at index 0. It is inserted when the list is
                    // empty or starts with another zone, while the getter leaves it out of the
                    // editable list.
                    if (Application.Instance.FavoriteTimeZones.Count == 0 || Application.Instance.FavoriteTimeZones[0].TimeZoneType != TimeZoneType.Local)
                    {
                        Application.Instance.FavoriteTimeZones.Insert(0, new TradingPlatform.BusinessLayer.TimeZone(TimeZoneType.Local, null));
                    }
                }
                #endregion Time zone settings

                #region RTDSettingsTab
                if (settingsHolder.TryGetValue(TabRTD, out SettingItem genericConstructorRTDSettingItemGroup))
                {
                    items = new SettingsHolder(genericConstructorRTDSettingItemGroup.Value as IList<SettingItem>);

                    if (items.TryGetValue(EnambleRTD, out SettingItem enableRTDItem))
                    {
                        // Assigning EnableRTD starts or disposes the RTD connection right away,
                        // but only when the value actually changes.
                        EnableRTD = (bool)enableRTDItem.Value;
                    }

                    if (items.TryGetValue(RTDCustomFormula, out SettingItem rtdCustomFormulaItem))
                    {
                        // A non-string or empty value is stored as is, and the getter then reports
                        // the default formula.
                        RtdCustomFormula = rtdCustomFormulaItem.Value as string;
                    }

                    if (items.TryGetValue(RTDCustomSeparator, out SettingItem customSeparatorItem))
                    {
                        RtdCustomSeparator = customSeparatorItem.Value as string;
                    }
                }
                #endregion RTDSettingsTab

                #region Visual Studio integration
                if (settingsHolder.TryGetValue(TabAlgo, out SettingItem genericConstructorVSSettingItemGroup))
                {
                    items = new SettingsHolder(genericConstructorVSSettingItemGroup.Value as IList<SettingItem>);

                    if (items.TryGetValue(VsInteractionSocketPort, out SettingItem vsPortNumber))
                    {
                        Application.Instance.VsConnectionManager.PortNumber = (int)vsPortNumber.Value;
                    }

                    if (items.TryGetValue(EnambleVsInteraction, out SettingItem enableVsStudioConnection))
                    {
                        Application.Instance.VsConnectionManager.Enable = (bool)enableVsStudioConnection.Value;
                    }
                }
                #endregion Visual Studio integration

                #region Extensions Settings
                {
                    if (settingsHolder.TryGetValue(PluginsGroupName,
                        out SettingItem extensionsSettings))
                    {
                        if (extensionsSettings.Value is IList<SettingItem> ExtensionsSettings)
                        {
                            // The Telegram switch is added to the Messengers group by the getter,
                            // so it is read back from that same path before the whole list goes to
                            // the messengers component.
                            SettingItem messengersSettingItem = ExtensionsSettings.GetItemByPath(TabMessengers, Constants.EnableUseTelegramAlerts);

                            if (messengersSettingItem != null)
                            {
                                UseTelegramAlerts = (bool)messengersSettingItem.Value;
                            }

                            // The messengers component receives the full plugin list, including
                            // the added Telegram item.
                            Core.Instance.Messengers.Settings = ExtensionsSettings;
                        }
                    }
                }
                #endregion Extensions Settings

                #region Platform Hotkeys
                {
                    if (settingsHolder.TryGetValue(TabHotkeys, out SettingItem hotkeysGroup))
                    {
                        if (hotkeysGroup.Value is IList<SettingItem> hotkeysSettings)
                        {
                            SettingItem hotkeysListItem = hotkeysSettings.GetItemByPath(HotkeysListItemName);

                            // Hotkeys are updated only when the list item holds a
                            // List<HotkeyInformation>. Any other shape leaves the current bindings
                            // as they are.
                            if (hotkeysListItem?.Value is List<HotkeyInformation> hotkeyInformation)
                            {
                                Application.Instance.Hotkeys.UpdateHotkeys(hotkeyInformation);
                            }

                            if (hotkeysListItem is SettingItemHotkeyList itemHotkeyList && itemHotkeyList.CustomHotkeysContainer != null)
                            {
                                Application.Instance.CustomHotkeysContainer?.Populate(itemHotkeyList.CustomHotkeysContainer.CustomHotkeys);
                            }
                        }
                    }
                }
                #endregion

                #region Trading Protection
                {
                    if (settingsHolder.TryGetValue(TabTradingProtection, out SettingItem tradingProtectionSettings))
                    {
                        if (tradingProtectionSettings.Value is IList<SettingItem> tradingProtectionSettingItems)
                        {
                            //providing backwards compatibility
                            if (tradingProtectionSettingItems.TryGetValue(Core.Instance.TradingProtection.Constants.GroupFilterSettingsName, out IList<SettingItem> settings))
                            {
                                Core.Instance.TradingProtection.Settings = settings;
                            }
                            else
                            {
                                Core.Instance.TradingProtection.Settings = tradingProtectionSettingItems;
                            }
                            // GetValueOrDefault is given the current value as the fallback, so a
                            // missing lock timeout or PIN keeps what is already set.
                            ApplicationLockTimeoutMin = tradingProtectionSettingItems.GetValueOrDefault(ApplicationLockTimeoutMin, nameof(ApplicationLockTimeoutMin));
                            ApplicationLockPIN = tradingProtectionSettingItems.GetValueOrDefault(ApplicationLockPIN, nameof(ApplicationLockPIN));
                        }
                    }
                }
                #endregion

                // Listeners are told about the change once, after every group has been applied.
                Application.Instance.OnUpdateSettings();
            }
        }

        public void ProcessSettingsVisualGroups(IList<SettingItem> settings)
        {
            // Tabs are ordered by the second argument, from 0 to 75. Messengers and alert monitor
            // both sit under the Plugins header at 60.
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(TabGeneral), 0, null),
                TabGeneral);
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(TabControlCenter), 10, null),
                TabControlCenter);
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(Sounds), 20, null),
                Sounds);
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(TabConfirmations), 30, null),
                TabConfirmations);
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(TimeZoneGroupName), 40, null),
                TimeZoneGroupName);
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(TabRTD), 50, null),
                TabRTD);
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(TabAlgo), 51, null),
                TabAlgo);
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(PluginsGroupName), 60, null),
                PluginsGroupName, TabMessengers);
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(PluginsGroupName), 60, null),
                PluginsGroupName, Constants.AlertMonitor);
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(TabHotkeys), 65, null),
                TabHotkeys);
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._("Web Internals"), 70, null),
                "Web Internals");
            settings.ApplyVisualGroup(new SettingItemVisualGroup(loc._(TabTradingProtection), 75, null),
                TabTradingProtection);
        }
        #endregion

        #region Constructors

        /// <summary>
        /// The constructor sets only in-memory defaults. Settings loaded from disk later overwrite
        /// them through the Settings setter.
        /// </summary>
        public SettingsManager()
        {
            AutoSaveSettings = true;
            // Auto save defaults to every 5 minutes, within the 1 to 90 range offered in the tree.
            AutoSaveSettingsValue = 5;
            AutoSaveSettingsAfterClosing = true;
            IsBackupHistoricalSymbolsCache = true;
            // This sets the process-wide default UI culture for new threads to neutral English
            // until a stored language is applied.
            CultureInfo.DefaultThreadCurrentUICulture = CultureInfo.GetCultureInfo("en");

            DisplayQuantityInLots = true;
            DisplayQuantityInLotsEquitiesETF = false;
            DisplayQuantityInLotsForex = false;
            DisplayQuantityInLotsCryptoSwap = false;

            Slippage = 10;
            ConfirmOrderPlacement = true;
            ConfirmOrderCancellation = true;
            ConfirmOrderPositionModification = true;
            ConfirmPositionClosing = true;
            ConfirmPositionReversing = true;
            ConfirmPositionReversingOrdersCancellation = true;
            ConfirmTradingErrors = true;
            ConfirmApplicationClose = true;
            WarnIfCloseTSLWithActiveStrategies = true;
            ConfirmApplicationClose = true;
            ConfirmBindClose = true;
            ConfirmGroupClose = true;
            ConfirmHotButtonAction = true;
            ConfirmMultiplePlaceOrderStrategies = true;
            ConfirmTradingOnRealConnectionWithRunningSimulator = true;
            ConfirmToRemoveLockedDrawings = true;
            ConfirmToRemoveAlerts = true;
            UseTransparentBackgroundForConfirmation = true;

            // The container is built from this class's type, so GetSettingValue and
            // SetSettingValue work with the SharedMember keys declared on its properties.
            sharedMembersContainer = new SharedMembersContainer(this.GetType());

            DataLatencyLimitMs = 1000;
            HidePing = false;

            WorkspacesRenameFolder = new ValueChangedHandler();
        }

        #endregion Constructors

        #region Methods

        #region Instance methods
        /// <summary>
        /// Initializes settings manager and loads common settings
        /// </summary>
        public void Initialize()
        {
            Core.Instance.Loggers.Log(Constants.StartSynthetic, LoggingLevel.System);

            // The bound is checked against the current screens once at startup, since the stored
            // monitor may no longer be attached.
            FixActiveWindowBound();

            // The cache handlers stay subscribed until Dispose, which removes these same three
            // handlers.
            Core.Instance.HistoricalSymbolAdded += Instance_HistoricalSymbolAdded;
            Core.Instance.HistoricalSymbolRemoved += Instance_HistoricalSymbolRemoved;
            Core.Instance.HistoricalSymbolUpdated += Instance_HistoricalSymbolUpdated;
            // Only volume analysis presets are seeded from the shipped defaults at startup.
            CheckDefaultPresetsFolder(TemplateType.Volume);

            Core.Instance.Loggers.Log(Constants.EndSynthetic, LoggingLevel.System);
        }

        public void SaveLicenceSettings()
        {
            try
            {
                SaveSettings(new SettingItemGroup(LicenceSettings, Core.Instance.Licences.Settings));
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.SafeLicenseToLocalFile, LoggingLevel.Error);
            }
        }

        /// <summary>
        /// Save settings
        /// </summary>
        public void SaveSettings()
        {
            // The full save writes every section into one file, while SaveSettings(SettingItem,
            // ...) patches a single item inside the existing file.
            try
            {
                string filePath = Path.Combine(FilesHelper.PathSettingsFolder, Constants.SessionsFileName);
                FilesHelper.CheckFilePath(filePath);
                List<SettingItemGroup> settings = new List<SettingItemGroup>();

                try
                {
                    // Each section is collected inside its own try block. A section that throws is
                    // logged and left out, and the other sections are still written.
                    settings.Add(new SettingItemGroup(AlertMonitors, ((ICustomizable)TradingPlatform.PresentationLayer.Plugins.Application.Instance.Alerts).Settings));
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc, Constants.SafeMonitoringToLocalFile, LoggingLevel.Error);
                }

                try
                {
                    settings.Add(new SettingItemGroup(LicenceSettings, Core.Instance.Licences.Settings));
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc, Constants.SafeLicenseToLocalFile, LoggingLevel.Error);
                }

                try
                {
                    settings.Add(new SettingItemGroup(GeneralSettings, Settings));
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc, Constants.SafeGeneralSettingsToLocalFile, LoggingLevel.Error);
                }

                try
                {
                    settings.Add(new SettingItemGroup(ConnectionSettings, Core.Instance.Connections.Settings));
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc, Constants.SafeConnectionSettingsToLocalFile, LoggingLevel.Error);
                }

                try
                {
                    List<SettingItem> pluginSettings = new List<SettingItem>();

                    // Plugins are also wrapped one by one, so a plugin whose Settings getter
                    // throws loses only its own group.
                    foreach (PluginInfo plugin in Application.Instance.Plugins)
                    {
                        try
                        {
                            pluginSettings.Add(new SettingItemGroup(plugin.Name, plugin.Settings));
                        }
                        catch (Exception exc)
                        {
                            Core.Instance.Loggers.Log(exc, plugin.Name, LoggingLevel.Error);
                        }
                    }
                    settings.Add(new SettingItemGroup(PluginSettings, pluginSettings));
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc, Constants.SafeExtensionsSettingsToLocalFile, LoggingLevel.Error);
                }

                try
                {
                    settings.Add(new SettingItemGroup(Templates, Application.Instance.TemplatesManager.Settings));
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc, Constants.SafeTemplatesToLocalFile, LoggingLevel.Error);
                }

                try
                {
                    settings.Add(new SettingItemGroup(Linking, Application.Instance.LinkingManager.Settings));
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc, Constants.SafeSyncGroupToLocalFile, LoggingLevel.Error);
                }

                try
                {
                    settings.Add(new SettingItemGroup(CustomAccountNameProvider, Core.Instance.CustomAccountPropertiesProvider.Settings));
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc, Constants.CustomAccountNameProviderSaveError, LoggingLevel.Error);
                }

                // Saving FilterGroup SettingItemGroups that were expanded before
                try
                {
                    // Only expanded separators are stored. Any header missing from this group
                    // loads as collapsed.
                    SettingItemGroup expandedSeparatorsSaver = new SettingItemGroup(SeparatorsStates, new List<SettingItem>());
                    foreach (string expanded in ExpandedSeparators)
                    {
                        // Each expanded separator header is stored both as name and as value
                        expandedSeparatorsSaver.AddItem(new SettingItemString(expanded, expanded));
                    }
                    settings.Add(expandedSeparatorsSaver);
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc, Constants.ErrorWhileSavingCollapsedFilterGroups, LoggingLevel.Error);
                }
                // The combined file is first written to the sessions path and only moved over the
                // real settings file when SerializeXML reports success. A failed write therefore
                // leaves the previous settings file untouched.
                if (Serializer.SerializeXML(filePath, new List<IXElementSerialization>(settings)))
                {
                    string oldPath = FilesHelper.PathSettingsFile;
                    if (File.Exists(oldPath))
                    {
                        string backUpPath = filePath + Constants.Backup;
                        // File.Replace swaps the new file into place in one step and leaves the
                        // old contents at the backup path. The backup is removed right away, so
                        // only the current settings file remains afterwards.
                        File.Replace(filePath, oldPath, backUpPath);
                        File.Delete(backUpPath);
                    }
                    else
                    {
                        // On the first save there is no settings file to replace, so the freshly
                        // written file is simply renamed into place.
                        File.Move(filePath, oldPath);
                    }
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.SaveSettings, LoggingLevel.Error);
            }

            // The synthetic, symbol map, session, symbol list and risk files are saved even when
            // the main settings save failed, because each of these methods catches its own errors.
            SaveSyntheticSettings();
            SaveSymbolMapSetting();
            SaveCustomSessionSetting();
            SaveSymbolListsSettings();
            SaveRiskManagerSetting();
        }

        private void SaveSymbolListsSettings()
        {
            try
            {
                string folder = FilesHelper.PathSymbolListsFolder;
                FilesHelper.CheckFolder(folder);
                List<string> fileNames = new List<string>();

                foreach (SymbolList symbolList in Core.Instance.SymbolList)
                {
                    // Only lists that the user may modify are written, one file per list named
                    // after it plus the config extension.
                    if (symbolList.AllowToModify)
                    {
                        try
                        {
                            string filePath = Path.Combine(folder, symbolList.Name + Constants.ConfigExtension);
                            Serializer.SerializeXML(filePath, new List<IXElementSerialization>(symbolList.Settings));
                            fileNames.Add(filePath);
                        }
                        catch (Exception)
                        {
                            Core.Instance.Loggers.Log("Symbol list '" + symbolList.Name + "' could not be saved", LoggingLevel.Error);
                        }
                    }
                }

                // Files in the folder that were not written during this save are deleted, so
                // removed or renamed lists do not come back on the next load.
                foreach (string file in Directory.GetFiles(folder, Constants.FileMask))
                {
                    if (!fileNames.Contains(file))
                    {
                        File.Delete(file);
                    }
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.SaveWorkspacesLog, LoggingLevel.Error);
            }
        }

        private void SaveSyntheticSettings()
        {
            try
            {
                string filePath = FilesHelper.PathSyntheticFile;
                FilesHelper.CheckFilePath(filePath);
                List<SettingItemGroup> settings = new List<SettingItemGroup>();

                // Each synthetic becomes its own group named "Synthetic". The loader accepts only
                // groups with that name.
                for (int i = 0; i < Core.Instance.Synthetics.Count; i++)
                {
                    settings.Add(new SettingItemGroup(Synthetic, Core.Instance.Synthetics[i].Settings));
                }

                Serializer.SerializeXML(filePath, new List<IXElementSerialization>(settings));
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.SaveWorkspacesLog, LoggingLevel.Error);
            }
        }

        private void SaveSymbolMapSetting()
        {
            try
            {
                string filePath = FilesHelper.PathSymbolsMapsFile;
                IList<SettingItem> settings = Core.Instance.SymbolsMapping.Settings;

                Serializer.SerializeXML(filePath, new List<IXElementSerialization>(settings));
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.SafeSesionSettingsError, LoggingLevel.Error);
            }
        }

        private void SaveCustomSessionSetting()
        {
            try
            {
                string filePath = FilesHelper.PathCustomSessionsFile;
                IList<SettingItem> settings = Core.Instance.CustomSessions.Settings;

                Serializer.SerializeXML(filePath, new List<IXElementSerialization>(settings));
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.SafeSesionSettingsError, LoggingLevel.Error);
            }
        }

        private void SaveRiskManagerSetting()
        {
            try
            {
                string filePath = FilesHelper.PathRiskManagerFile;
                IList<SettingItem> settings = Core.Instance.RiskManager.Settings;

                Serializer.SerializeXML(filePath, new List<IXElementSerialization>(settings));
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.SafeRiskManagerSettings, LoggingLevel.Error);
            }
        }

        /// <summary>
        /// Load settings
        /// </summary>
        public void LoadSettings()
        {
            double currentVersion = 0;
            try
            {
                Core.Instance.Loggers.Log(Constants.StartLoadSettings, LoggingLevel.System);

                string filePath = FilesHelper.PathSettingsFile;

                // If the user settings file is missing, the bundled defaults file is read instead
                // and the run is marked as the first start.
                if (!File.Exists(filePath))
                {
                    filePath = FilesHelper.PathDefaultsSettingsFile;
                    FirstTimeApplicationStarted = true;
                    Core.Instance.Loggers.Log(Constants.UploadSettingsFileFailed, LoggingLevel.Information);
                }

                // If neither file exists, nothing is applied here. The sibling files further down
                // are still loaded.
                if (!File.Exists(filePath)) return;

                List<SettingItemGroup> groups = Serializer.DeserializeXML(filePath, ref currentVersion, GUISettingsItemsFabric.DesserrializationFabric).ConvertAll(item => (SettingItemGroup)item);

                if (groups != null)
                {
                    Core.Instance.Loggers.Log(String.Format(Constants.NumberOfSettingGroupsLoaded, groups.Count), LoggingLevel.System);

                    // The licence group is applied before the loop, so licences are in place
                    // before general, connection and plugin settings, whatever order the groups
                    // have in the file. The switch below has no case for this group, so it is
                    // applied only once.
                    SettingItemGroup licenceGroup = groups.FirstOrDefault(item => item.Name == LicenceSettings);

                    if (licenceGroup != null)
                    {
                        try
                        {
                            Core.Instance.Licences.Settings = licenceGroup.Value as IList<SettingItem>;
                        }
                        catch (Exception exc)
                        {
                            Core.Instance.Loggers.Log(exc, Constants.LicenceManagerSettingsInitialize, LoggingLevel.Error);
                        }
                    }

                    foreach (SettingItemGroup item in groups)
                    {
                        IList<SettingItem> values = item.Value as IList<SettingItem>;
                        // Every group is applied in its own try block, so one failing consumer
                        // does not stop the groups that follow.
                        try
                        {
                            switch (item.Name)
                            {
                                case GeneralSettings:
                                    // Applying the general group goes through the Settings setter.
                                    // A "Save on close" item is written back to disk from there
                                    // only when its change reason is User, so a plain load does
                                    // not trigger a write.
                                    Settings = values;
                                    break;

                                case ConnectionSettings:
                                    // Connection settings are ignored in files whose stored
                                    // version is below 1.1.
                                    if (currentVersion >= 1.1)
                                    {
                                        Core.Instance.Connections.Settings = values;
                                    }
                                    break;

                                case PluginSettings:
                                    // The first plugin group with a given name wins.
                                    // Dictionary.Add throws on a duplicate name, and that throw is
                                    // swallowed.
                                    Dictionary<string, List<SettingItem>> extension = new Dictionary<string, List<SettingItem>>();
                                    foreach (SettingItem setting in values)
                                    {
                                        try
                                        {
                                            extension.Add(setting.Name, setting.Value as List<SettingItem>);
                                        }
                                        catch { }
                                    }

                                    foreach (PluginInfo plugin in Application.Instance.Plugins)
                                    {
                                        List<SettingItem> settings;
                                        if (!extension.TryGetValue(plugin.Name, out settings))
                                        {
                                            // The plugin named "Account Fraction Tracer" also
                                            // accepts settings stored under "Account Return
                                            // Tracker" when no group under its own name exists.
                                            if (plugin.Name == "Account Fraction Tracer")
                                                extension.TryGetValue("Account Return Tracker", out settings);
                                        }
                                        // A plugin with no stored group keeps its current
                                        // settings.
                                        if (settings != null)
                                        {
                                            plugin.Settings = settings;
                                        }
                                    }
                                    break;

                                case SymbolsLists:
                                    Core.Instance.SymbolListManager.Settings = values;
                                    break;

                                case Templates:
                                    Application.Instance.TemplatesManager.Settings = values;
                                    break;

                                case Linking:
                                    Application.Instance.LinkingManager.Settings = values;
                                    break;

                                case AlertMonitors:
                                // Groups named "Watchers" and "AlertMonitors" are both fed to the
                                // alerts component. Whichever of them comes later in the file
                                // wins.
                                case Watchers:
                                    ((ICustomizable)TradingPlatform.PresentationLayer.Plugins.Application.Instance.Alerts).Settings = values;
                                    break;

                                case CustomAccountNameProvider:
                                    Core.Instance.CustomAccountPropertiesProvider.Settings = values;
                                    break;

                                case SeparatorsStates:
                                    // A malformed entry stops reading the remaining headers of
                                    // this group. The rest of the file is still loaded.
                                    try
                                    {
                                        foreach (SettingItem separatorGroupSetting in values)
                                        {
                                            string tabHeader = (string)separatorGroupSetting.Value;
                                            // HashSet.Add already ignores duplicates; the Contains
                                            // check keeps the set unchanged when a header is
                                            // already present.
                                            if (!ExpandedSeparators.Contains(tabHeader))
                                            {
                                                ExpandedSeparators.Add(tabHeader);
                                            }
                                        }
                                    }
                                    catch
                                    {
                                    }

                                    break;

                            }
                        }
                        catch (Exception exc)
                        {
                            Core.Instance.Loggers.Log(exc, null, LoggingLevel.Error);
                        }
                    }
                }
                else
                {
                    Core.Instance.Loggers.Log(Constants.SettingsFileIsCurrupt, LoggingLevel.System);
                }

                Core.Instance.Loggers.Log(Constants.EndLoadSettings, LoggingLevel.System);
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.FailureOccurredSettings, LoggingLevel.Error);
            }

            // These loads run even when the main settings file was missing or failed, since each
            // method catches its own errors.
            LoadSyntheticSettings();
            LoadSavedHistoricalSymbols();
            LoadSymbolMapSettings();
            LoadCustomSessionSetting();
            LoadSymbolSettings();
            LoadRiskManagerSetting();

            // This flag is restored from the general settings applied above. It must therefore be
            // checked only after the main file has been read.
            if (MoveOldDrawingDefaults)
            {
                // Drawing and indicator default templates that still lie as flat files are moved
                // into one folder per template.
                MoveTemplatesIntoFolders(GetUserDefaultsFolder(TemplateType.Drawing));
                MoveTemplatesIntoFolders(GetUserDefaultsFolder(TemplateType.Indicator));
            }
        }

        private void LoadSymbolSettings()
        {
            double version = 0;
            try
            {
                Core.Instance.Loggers.Log(Constants.StartSymbolLoadLog, LoggingLevel.System);

                string folder = FilesHelper.PathSymbolListsFolder;

                // Without a user folder the shipped default lists are read. A missing default
                // folder simply means no lists.
                if (!Directory.Exists(folder))
                {
                    folder = FilesHelper.PathDefaultsSymbolsListsFolder;

                    if (!Directory.Exists(folder)) return;
                }

                foreach (string file in Directory.GetFiles(folder, Constants.FileMask))
                {
                    List<SettingItem> symbolGroupList = Serializer.DeserializeXML(file, ref version, SettingItem.DesserrializationFabric).ConvertAll(x => (SettingItem)x);

                    // A file that deserializes to nothing is logged and skipped. The other files
                    // are still read.
                    if (symbolGroupList != null && symbolGroupList.Count > 0)
                    {
                        // The "Default" name and the empty symbol list only seed the object.
                        // Assigning Settings supplies the real name and symbols before the list is
                        // registered.
                        SymbolList symbolGroup = new SymbolList(Constants.Default, new List<Symbol>()) { Settings = symbolGroupList };

                        Core.Instance.AddSymbolList(symbolGroup.Name, symbolGroup.Symbols);
                    }
                    else
                    {
                        Core.Instance.Loggers.Log(Constants.EmptySymbolListSettings, LoggingLevel.System);
                    }
                }

                Core.Instance.Loggers.Log(Constants.EndSymbolLoadLog, LoggingLevel.System);
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.LoadingSymbolListSettingsLog, LoggingLevel.Error);
            }
        }

        private void LoadSyntheticSettings()
        {
            double version = 0;
            try
            {
                Core.Instance.Loggers.Log(Constants.StartSyntheticSettingLoad, LoggingLevel.System);

                string filePath = FilesHelper.PathSyntheticFile;

                if (!File.Exists(filePath)) return;

                var groups = Serializer
                    .DeserializeXML(filePath, ref version, SettingItem.DesserrializationFabric)
                    .ConvertAll(item => (SettingItemGroup)item);

                if (groups != null)
                {
                    Core.Instance.Loggers.Log(String.Format(Constants.NumberOfSettingGroupsLoaded, groups.Count), LoggingLevel.System);

                    foreach (SettingItemGroup group in groups)
                    {
                        try
                        {
                            if (group.Name == Synthetic)
                            {
                                // The name and modifier given here are placeholders that the
                                // stored Settings replace.
                                Synthetic syntheticItem = new Synthetic(string.Empty, SyntheticPriceModifierType.Addition) { Settings = group.Value as List<SettingItem> };

                                Core.Instance.AddSynthetic(syntheticItem);
                            }
                        }
                        catch (Exception exc)
                        {
                            Core.Instance.Loggers.Log(exc, null, LoggingLevel.Error);
                        }
                    }
                }
                else
                {
                    Core.Instance.Loggers.Log(Constants.SettingsFileLoadFail, LoggingLevel.System);
                }

                Core.Instance.Loggers.Log(Constants.EndSyntheticSettingsLoad, LoggingLevel.System);
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.LoadSynthethicSettings, LoggingLevel.Error);
            }
        }

        private void LoadSymbolMapSettings()
        {
            double version = 0;
            try
            {
                string filePath = FilesHelper.PathSymbolsMapsFile;

                if (!File.Exists(filePath)) return;

                List<SettingItem> settings = Serializer
                    .DeserializeXML(filePath, ref version, SettingItem.DesserrializationFabric)
                    .ConvertAll(item => item as SettingItem);

                if (settings != null)
                {
                    Core.Instance.SymbolsMapping.Settings = settings;
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.MapSymbolSettingsLoading, LoggingLevel.Error);
            }
        }

        private void LoadCustomSessionSetting()
        {
            double version = 0;
            try
            {
                string filePath = FilesHelper.PathCustomSessionsFile;

                // Without user sessions the shipped default sessions file is used. If that is
                // missing too, the current sessions are kept.
                if (!File.Exists(filePath))
                {
                    Core.Instance.Loggers.Log(Constants.LoadCustomSessionSettingsLog, LoggingLevel.Information);
                    filePath = FilesHelper.PathDefaultSessionsFile;
                }

                if (!File.Exists(filePath)) return;

                List<SettingItem> settings = Serializer.DeserializeXML(filePath, ref version, SettingItem.DesserrializationFabric).ConvertAll(item => item as SettingItem);

                Core.Instance.CustomSessions.Settings = settings;
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.SafeSessionSettingLoadError, LoggingLevel.Error);
            }
        }

        private void LoadRiskManagerSetting()
        {
            double version = 0;
            try
            {
                string filePath = FilesHelper.PathRiskManagerFile;

                // A missing risk file leaves the risk manager's current settings untouched.
                if (!File.Exists(filePath))
                {
                    return;
                }

                var settings = Serializer.DeserializeXML(filePath, ref version, SettingItem.DesserrializationFabric).ConvertAll(item => item as SettingItem);

                Core.Instance.RiskManager.Settings = settings;
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.LoadRiskManagerHistory, LoggingLevel.Error);
            }
        }

        /// <summary>
        /// Save settings to local file.
        /// </summary>
        private void SaveSettings(SettingItem setting, params string[] pathLevelsGroup)
        {
            // Only an existing settings file is patched. If there is none, the call does nothing,
            // and the next full save will write the item anyway.
            double version = 0;
            try
            {
                string filePath = FilesHelper.PathSettingsFile;
                FilesHelper.CheckFilePath(filePath);

                if (!File.Exists(filePath)) return;

                List<SettingItem> settings = Serializer.DeserializeXML(filePath, ref version, GUISettingsItemsFabric.DesserrializationFabric)?.ConvertAll(item => (SettingItem)item);

                // With no path the top-level list is patched; otherwise the item at that path. For
                // example, "General settings", "General" reaches the General tab inside the
                // general group. A missing path is logged and nothing is written.
                IList<SettingItem> groupSetting = (pathLevelsGroup.Length == 0 ? settings : settings?.GetItemByPath(pathLevelsGroup)?.Value) as IList<SettingItem>;

                if (groupSetting == null)
                {
                    Core.Instance.Loggers.Log(Constants.RestoringSettingFileFaileLog, LoggingLevel.Error);
                    return;
                }

                SettingItem oldSetting = groupSetting.GetItemByName(setting.Name);

                if (oldSetting != null)
                {
                    // An item that already exists keeps its place and only gets the new value. A
                    // missing one is appended to the group.
                    oldSetting.Value = setting.Value;
                }
                else
                {
                    groupSetting.Add(setting);
                }

                // The whole file is written back, with every other item as it was read.
                Serializer.SerializeXML(filePath, new List<IXElementSerialization>(settings));

                Core.Instance.Loggers.Log(String.Format(Constants.SavedSettingOnDiskLog, setting.Text), LoggingLevel.Information);
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.SavingGeneralSettingsLog, LoggingLevel.Error);
            }
        }

        #endregion Instance methods

        #region General settings

        /// <summary>
        /// The key is the SharedMember name, which differs from the property name in two places.
        /// "ConfirmPositionReversing&amp;OrdersCancellation" maps to
        /// ConfirmPositionReversingOrdersCancellation, and "useTelegramAlerts" is lower case.
        /// </summary>
        public object GetSettingValue(string settingKey)
        {
            return sharedMembersContainer.GetPropertyValue(this, settingKey);
        }

        public void SetSettingValue(string settingKey, Object value)
        {
            sharedMembersContainer.SetPropertyValue(this, settingKey, value);
        }

        public void Dispose()
        {
            Core.Instance.HistoricalSymbolAdded -= Instance_HistoricalSymbolAdded;
            Core.Instance.HistoricalSymbolRemoved -= Instance_HistoricalSymbolRemoved;
            Core.Instance.HistoricalSymbolUpdated -= Instance_HistoricalSymbolUpdated;
        }
        #region Historical symbols


        /// <summary>
        /// Gets folder with historical symbols for specified entity
        /// </summary>
        private string GetCacheFolderForHistoricalSymbol(string entityName)
        {
            // The folder is created on every call, including calls made only to find a folder that
            // is about to be deleted.
            string directoryPath = Path.Combine(FilesHelper.PathHistoricalSymbolsFolderFolder, entityName);

            FilesHelper.CheckFolder(directoryPath);

            return directoryPath;
        }


        private string GetDirectoryNameOfHistoricalSymbol(HistoricalSymbol entity)
        {
            // A null Id is treated as empty. Characters that are invalid in file names or paths
            // are removed, for example "ES/H5:X" becomes "ESH5X", so ids that differ only in such
            // characters share one folder.
            string symbol = entity.Id ?? String.Empty;

            //remove characters that are not allowed in a directory name
            string chars = new string(Path.GetInvalidFileNameChars()) +
                new string(Path.GetInvalidPathChars());

            for (int i = 0; i < chars.Length; i++)
            {
                var item = chars[i];
                symbol = symbol.Replace(item.ToString(), String.Empty);
            }

            return symbol;
        }

        /// <summary>
        /// Load historical symbols
        /// </summary>
        private void LoadSavedHistoricalSymbols()
        {
            double version = 0;
            try
            {
                Core.Instance.Loggers.Log(Constants.StartSymbolLoadLog, LoggingLevel.System);

                DirectoryInfo symbolsDirectory = new DirectoryInfo(FilesHelper.PathHistoricalSymbolsFolderFolder);

                // The DirectoryInfo constructor never returns null. The Exists check below is the
                // one that stops the load when the cache folder is absent.
                if (symbolsDirectory == null) return;

                if (!symbolsDirectory.Exists) return;

                foreach (var symbolDirectory in symbolsDirectory.GetDirectories())
                {
                    if (symbolDirectory != null && symbolDirectory.Exists)
                    {
                        // Only the first object in each file is read, and it is always built as a
                        // HistoricalSymbol.
                        foreach (FileInfo symbolItem in symbolDirectory.GetFiles(Constants.FileMask))
                        {
                            var symbol = Serializer.DeserializeXML(symbolItem.FullName, ref version, item => { return new HistoricalSymbol(); })?.FirstOrDefault()

                                as HistoricalSymbol;

                            if (symbol != null)
                            {
                                Core.Instance.AddHistoricalSymbol(symbol);
                            }
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc, Constants.LoadSynthethicSettings, LoggingLevel.Error);
            }
        }

        /// <summary>
        /// Add existing historical symbol
        /// </summary>
        private void Instance_HistoricalSymbolAdded(HistoricalSymbol symbol)
        {
            try
            {
                string directoryName = GetDirectoryNameOfHistoricalSymbol(symbol);

                string folderPath = GetCacheFolderForHistoricalSymbol(directoryName);

                // The symbol's local storage path is set before it is serialized, so the saved
                // copy points into its own cache folder.
                symbol.SetLocalStoragePath(Path.Combine(folderPath, Constants.Symbol));

                // The file name is the ApplicationDataFolder value with its extension replaced by
                // the one taken from the file mask. Despite the variable name, this is a file
                // name, not a folder.
                directoryName = Path.ChangeExtension($"{Core.Instance.ApplicationDataFolder}", Constants.FileMask);

                Serializer.SerializeXML(Path.Combine(folderPath, directoryName), new List<IXElementSerialization>() { symbol });
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
        }

        /// <summary>
        /// Update existing historical symbol
        /// </summary>
        private void Instance_HistoricalSymbolUpdated(HistoricalSymbol symbol)
        {
            try
            {
                string directoryName = GetDirectoryNameOfHistoricalSymbol(symbol);

                string folderPath = GetCacheFolderForHistoricalSymbol(directoryName);

                symbol.SetLocalStoragePath(Path.Combine(folderPath, Constants.Symbol));


                directoryName = Path.ChangeExtension($"{Core.Instance.ApplicationDataFolder}", Constants.FileMask);

                string filePath = Path.Combine(folderPath, directoryName);

                // After a rename the symbol's folder name changes. The loop below looks for a
                // cache folder that matches no known symbol and moves it to the new name, so the
                // cached data follows the symbol.
                DirectoryInfo symbolsDirectory = new DirectoryInfo(FilesHelper.PathHistoricalSymbolsFolderFolder);

                if (!symbolsDirectory.Exists) return;

                var subDirectories = symbolsDirectory.GetDirectories();

                var symbols = Core.Instance.HistoricalSymbols;
                //comparing existing directory names with the directory names of known symbols


                foreach (var symbolDirectory in subDirectories)
                {
                    string oldDirectoryName = string.Empty;

                    // oldDirectoryName stays non-empty only when no known symbol maps to this
                    // folder. A matching symbol resets it to empty.
                    foreach (var item in symbols)
                    {
                        oldDirectoryName = GetDirectoryNameOfHistoricalSymbol(item);
                        if (oldDirectoryName == symbolDirectory.Name)
                        {
                            oldDirectoryName = string.Empty;
                            break;
                        }
                    }

                    //if directory belongs to no known symbol, moving it to the new directory name
                    if (!string.IsNullOrEmpty(oldDirectoryName))
                    {
                        // At most one orphan folder is moved per update, and the first one found
                        // is taken. Directory.Move needs a free target name, so the empty folder
                        // that GetCacheFolderForHistoricalSymbol created above is removed first.
                        // A target that already holds data is kept and nothing is moved.
                        if (!Directory.EnumerateFileSystemEntries(folderPath).Any())
                        {
                            Directory.Delete(folderPath);
                            Directory.Move(symbolDirectory.FullName, folderPath);
                        }
                        break;
                    }
                }

                Serializer.SerializeXML(filePath, new List<IXElementSerialization>() { symbol });
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
        }

        /// <summary>
        /// Remove existing historical symbol
        /// </summary>
        private void Instance_HistoricalSymbolRemoved(HistoricalSymbol symbol)
        {
            try
            {
                string directoryName = GetDirectoryNameOfHistoricalSymbol(symbol);

                var fileToDelete = GetCacheFolderForHistoricalSymbol(directoryName);

                // The whole folder is removed recursively, including any cached data stored under
                // it.
                Directory.Delete(fileToDelete, true);
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }
        }
        #endregion
        #endregion General settings

        #region InteractiveChartSettingsTab

        /// <summary>
        /// Gets or sets last active window bound
        /// </summary>
        /// <remarks>
        /// Should be used not as a location of application window but as a reference to a correct screen!
        /// </remarks>
        [SharedMember(nameof(ActiveWindowBound))]
        public Rectangle ActiveWindowBound
        {
            get => activeWindowBound;
            set
            {
                activeWindowBound = value;
                // The new bound is kept only if it equals the working area of an attached screen.
                // If not, it becomes the primary screen's working area.
                FixActiveWindowBound();

                // Listeners can be notified twice for one assignment, once from
                // FixActiveWindowBound when it falls back and once here.
                ActiveWindowBoundChanged?.Invoke();
            }
        }

        private Rectangle activeWindowBound = Rectangle.Empty;

        /// <summary>
        /// Resets active window bounds to the primary screen if they match no available screen
        /// </summary>
        private void FixActiveWindowBound()
        {
            //we check if the bound matches the working area of any available display,
            //if not the working area of the primary screen is used

            if (!activeWindowBound.IsEmpty)
            {
                bool success = false;

                for (int i = 0; i < Application.Instance.Screen.AllScreens.Length; i++)
                {
                    // The match must be exact. A window rectangle that only lies inside a screen
                    // is replaced, which is why this value marks a screen and not the window's
                    // position.
                    if (activeWindowBound == Application.Instance.Screen.AllScreens[i].WorkingArea)
                    {
                        success = true;
                        break;
                    }
                }

                if (!success)
                {
                    activeWindowBound = Rectangle.Empty;
                }
            }

            if (activeWindowBound.IsEmpty)
            {

                // An empty or unmatched bound always ends up as the primary screen's working area,
                // so the value is never empty after this method runs.
                activeWindowBound = Application.Instance.Screen.PrimaryScreen.WorkingArea;

                ActiveWindowBoundChanged?.Invoke();

            }
        }

        public event Action ActiveWindowBoundChanged;
        #endregion InteractiveChartSettingsTab

        #region Common Algo settings

        #region Symbol templates

        private void MoveTemplatesIntoFolders(string path)
        {
            if (!Directory.Exists(path))
            {
                return;
            }

            // Only flat files directly under the folder are moved. Templates already in subfolders
            // are left alone, so running this again is harmless.
            var files = Directory.GetFiles(path, Constants.FileMask, SearchOption.TopDirectoryOnly);

            foreach (string file in files)
            {
                try
                {
                    string templateName = Path.GetFileNameWithoutExtension(file);

                    string templateFolderPath = Path.Combine(path, templateName);

                    FilesHelper.CheckFolder(templateFolderPath);
                    // template.ext becomes template/<workspace file name>, a folder named after
                    // the file without its extension.
                    File.Move(file, Path.Combine(templateFolderPath, Charts.Constants.WorkspaceFileName));
                    File.Delete(file);
                }
                catch (Exception exc)
                {
                    Core.Instance.Loggers.Log(exc, null, LoggingLevel.Error);
                }
            }
        }

        public void SetSettingsAsDefault(TemplateType entityType, string groupName, IList<SettingItem> defaultSetting)
        {
            // A group's default is just a template saved under the reserved name "Default".
            CreateTemplate(entityType, groupName, Default, defaultSetting);
        }

        public IList<SettingItem> GetDefaultSettings(TemplateType templateType, string groupName)
        {
            // Returns the settings of the "Default" template, or null when none exists.
            // GetTemplates uses the opposite filter, so the default never shows up among the user
            // templates.
            IList<SettingItemGroup> settings = GetTemplatesList(templateType, groupName, item => item == Default);

            var t = settings?.FirstOrDefault();
            if (t != null)
                return t.Value as IList<SettingItem>;
            return null;
        }

        public IList<SettingItemGroup> GetTemplates(TemplateType templateType, string groupName)
        {
            return GetTemplatesList(templateType, groupName, item => item != Default);
        }

        #region Private methods

        private IList<SettingItemGroup> GetTemplatesList(TemplateType entityType, string groupName, Func<string, bool> additionalSettingChecker = null)
        {
            List<SettingItemGroup> templates = new List<SettingItemGroup>();



            string templatePath;



            // GetUserDefaultsFolder is null only for template types that it does not handle, and
            // the shipped defaults folder is then null for them as well. Known types are always
            // read from the user folder.
            templatePath = GetUserDefaultsFolder(entityType) ?? GetDefaultsFolder(entityType);
            if (string.IsNullOrEmpty(templatePath))
            {
                return templates;
            }
            string inetialPath = Path.Combine(templatePath, groupName);
            if (!Directory.Exists(inetialPath))
            {
                return templates;
            }


            double version = 0;
            try
            {
                var files = Directory.GetFiles(inetialPath, Constants.FileMask, SearchOption.TopDirectoryOnly);
                foreach (string file in files)
                {
                    string templateName = Path.GetFileNameWithoutExtension(file);
                    // A null filter accepts every file.
                    if (additionalSettingChecker == null || additionalSettingChecker(templateName))
                    {
                        try
                        {
                            List<SettingItem> templateSettings = Serializer.DeserializeXML(file, ref version, GUISettingsItemsFabric.DesserrializationFabric).ConvertAll(item => (SettingItem)item);

                            // Files that deserialize to nothing are skipped. A file that throws is
                            // logged, and the remaining files are still read.
                            if (templateSettings != null && templateSettings.Count > 0)
                            {
                                templates.Add(new SettingItemGroup(templateName, templateSettings));
                            }
                        }
                        catch (Exception exc)
                        {
                            Core.Instance.Loggers.Log(exc);
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                Core.Instance.Loggers.Log(exc);
            }



            return templates;
        }

        public bool CreateTemplate(TemplateType templateType, string groupName, string fileName, IList<SettingItem> settings)
        {
            // An empty name is refused. A null groupName makes Path.Combine throw, which is logged
            // and returns false.
            if (String.IsNullOrEmpty(fileName))
            {
                return false;
            }

            string templatePath = GetUserDefaultsFolder(templateType);

            if (string.IsNullOrEmpty(templatePath))
            {
                return false;
            }

            try
            {

                var fullPath = Path.Combine(templatePath, groupName);
                // Creates both the type folder and the group folder, so the first template of a
                // group can be saved with no setup.
                FilesHelper.CheckFolder(templatePath);
                FilesHelper.CheckFolder(fullPath);
                Serializer.SerializeXML(Path.Combine(fullPath, fileName + Constants.ConfigExtension), new List<IXElementSerialization>(settings));
                return true;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
                return false;
            }
        }

        public bool RemoveTemplate(TemplateType templateType, string groupName, string fileName)
        {
            if ((String.IsNullOrEmpty(fileName) || string.IsNullOrEmpty(groupName)))
            {
                return false;
            }


            string templatePath = GetUserDefaultsFolder(templateType);

            if (string.IsNullOrEmpty(templatePath))
            {
                return false;
            }

            var mainPath = Path.Combine(templatePath, groupName);
            var filePath = Path.Combine(templatePath, groupName, fileName + Constants.ConfigExtension);

            try
            {
                if (!File.Exists(filePath))
                {
                    return false;
                }

                File.Delete(filePath);

                //delete folder if no more presets inside.
                if (Directory.GetFiles(mainPath).Length == 0)
                {
                    Directory.Delete(mainPath);
                }


                return true;
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, null, LoggingLevel.Error);
                return false;
            }
        }

        private string GetUserDefaultsFolder(TemplateType templateType)
        {
            string templatePath;
            switch (templateType)
            {
                case TemplateType.Indicator:
                    templatePath = FilesHelper.PathUserDefaultIndicatorSettingsFolder;
                    break;
                case TemplateType.Drawing:
                    templatePath = FilesHelper.PathUserDefaultDrawingSettingsFolder;
                    break;
                case TemplateType.Strategy:
                    templatePath = FilesHelper.PathUserDefaultStrategySettingsFolder;
                    break;
                case TemplateType.Volume:
                    templatePath = FilesHelper.PathUserDefaultVolumeAnalysisToolSettingsFolder;
                    break;
                default:
                    templatePath = null;
                    break;
            }
            return templatePath;
        }

        private string GetDefaultsFolder(TemplateType templateType)
        {
            string templatePath;
            switch (templateType)
            {
                case TemplateType.Indicator:
                    templatePath = FilesHelper.PathDefaultsIndicatorSettingsFolder;
                    break;
                case TemplateType.Drawing:
                    templatePath = FilesHelper.PathDefaultsDrawingSettingsFolder;
                    break;
                case TemplateType.Strategy:
                    templatePath = FilesHelper.PathDefaultsStrategySettingsFolder;
                    break;
                case TemplateType.Volume:
                    templatePath = FilesHelper.PathDefaultsVolumeAnalysisToolSettingsFolder;
                    break;
                default:
                    templatePath = null;
                    break;
            }
            return templatePath;
        }

        private void CheckDefaultPresetsFolder(TemplateType templateType)
        {
            try
            {
                var currentTemplateFolderPath = GetUserDefaultsFolder(templateType);

                // Shipped presets are copied only when the user folder does not exist yet.
                // Existing user presets are never overwritten from here.
                if (String.IsNullOrEmpty(currentTemplateFolderPath)
                    || Directory.Exists(currentTemplateFolderPath))
                {
                    return;
                }

                var originalTemplateFolderPath = GetDefaultsFolder(templateType);

                if (!String.IsNullOrEmpty(originalTemplateFolderPath)
                    && Directory.Exists(originalTemplateFolderPath))
                {
                    FilesHelper.CopyFolder(originalTemplateFolderPath, currentTemplateFolderPath, null, null, true);
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex);
            }
        }

        #endregion
        #endregion
        #endregion

        #region Trading Protection Setting

        /// <summary>
        /// Application lock timeout in minutes
        /// </summary>
        [SharedMember(nameof(ApplicationLockTimeoutMin))]
        public int ApplicationLockTimeoutMin
        {
            get => applicationLockTimeoutMin;
            set => applicationLockTimeoutMin = value;
        }

        /// <summary>
        /// The lock timeout defaults to 15 minutes. The settings tree enforces a minimum of 1.
        /// </summary>
        private int applicationLockTimeoutMin = 15;

        /// <summary>
        /// PIN-code to unlock application if inactivity time is more than <see cref="ApplicationLockTimeoutMin"/>
        /// </summary>
        [SharedMember(nameof(ApplicationLockPIN))]
        public string ApplicationLockPIN
        {
            get => applicationLockPin;
            set => applicationLockPin = value;
        }

        /// <summary>
        /// The PIN is an empty string by default.
        /// </summary>
        private string applicationLockPin = string.Empty;

        #endregion

        #endregion
    }
}
