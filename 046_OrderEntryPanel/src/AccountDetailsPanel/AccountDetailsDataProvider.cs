/*
 * Builds and serves the rows of a vertical account-details table for one account at a time.
 * Populate resets the row set to five fixed rows, then merges the account's AdditionalInfo items
 * and two editable custom rows. GetValue looks up each row's live value and formatted text by key,
 * and GetGroup and GetSortIndex place the row. Changes are reported through two events:
 * NeedRepopulateTable when rows may have been added or rebuilt, and NeedUpdateTable when only
 * values changed. The constructor subscribes to privacy and custom-property changes, Populate
 * subscribes to the account, and Dispose removes all three subscriptions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.VerticalTable;

namespace AccountDetailsPanel
{
    class AccountDetailsDataProvider : IDisposable, ITableItemDataProvider
    {
        public const string GENERAL_GROUP = "#10.General";
        public const string MARGIN_GROUP = "#20.Margin";
        public const string ACCOUNT_ACTIVITY_GROUP = "#30.Account activity";
        public const string INFO_GROUP = "#80.Info";

        /// <summary>
        /// The account currently shown. It is replaced by Populate, which moves the Updated
        /// subscription from the old account to the new one, and it is null until the first
        /// Populate.
        /// </summary>
        private Account account;


        /// <summary>
        /// The getter returns a freshly built dictionary on every access, so changes Populate makes
        /// to Hidden never leak into later reads, and each Populate gets new row instances.
        /// </summary>
        private static Dictionary<string, VerticalTableInfoItem> DefaultAccountDetails
        {
            get => new Dictionary<string, VerticalTableInfoItem>()
            {
                { "Balance", new VerticalTableInfoItem()
                    {
                        Key = "Balance",
                        ItemName = loc.key(key: "Balance"),
                        Hidden = false,
                        Visible = true,
                        GroupName = GENERAL_GROUP,
                        SortIndex = 0,
                        ToolTip = loc.key(key: "The current balance of the Account"),
                        FormatingType = AdditionalInfoItemFormatingType.Currency,
                    }
                },
                { "NettingType", new VerticalTableInfoItem()
                    {
                        Key = "NettingType",
                        ItemName = loc.key(key: "Netting Type"),
                        Hidden = false,
                        Visible = true,
                        GroupName = INFO_GROUP,
                        SortIndex = 10,
                        ToolTip = loc.key(key: "Account’s netting type, possible values: One position, Multiple positions, Multiple positions per side"),
                    }
                },
                { "Id", new VerticalTableInfoItem()
                    {
                        Key = "Id",
                        ItemName = loc.key(key: "ID"),
                        Hidden = false,
                        Visible = true,
                        GroupName = INFO_GROUP,
                        SortIndex = 400,
                        ToolTip = loc.key(key: "The Account’s identifier"),
                    }
                },
                { "Name", new VerticalTableInfoItem()
                    {
                        Key = "Name",
                        ItemName = loc.key(key: "Name"),
                        Hidden = false,
                        Visible = true,
                        GroupName = INFO_GROUP,
                        SortIndex = 500,
                        ToolTip = loc.key(key: "Client-assigned alias for the Account"),
                    }
                },
                {"AccountCurrency", new VerticalTableInfoItem()
                    {
                        Key = "AccountCurrency",
                        ItemName = loc.key(key: "Account currency"),
                        Hidden = false,
                        Visible = true,
                        GroupName = INFO_GROUP,
                        SortIndex = 600,
                        ToolTip = loc.key(key: "The home currency of the Account"),
                    }
                },
            };
        }
        /// <summary>
        /// All rows of the table, keyed by row key: the fixed rows, AdditionalInfo rows and the
        /// CustomName and Locked rows.
        /// </summary>
        private readonly Dictionary<string, VerticalTableInfoItem> currentAccountDetails;
        /// <summary>
        /// Builds a new list on every read, in the dictionary's enumeration order.
        /// </summary>
        public List<VerticalTableInfoItem> AccountDetails => currentAccountDetails.Values.ToList();
        /// <summary>
        /// Raised at the end of Populate and when an account update brings an AdditionalInfo key
        /// not seen before.
        /// </summary>
        public event Action NeedRepopulateTable;
        /// <summary>
        /// Raised when only values changed: privacy or custom-property parameters changed, or an
        /// account update with no new keys.
        /// </summary>
        public event Action NeedUpdateTable;

        /// <summary>
        /// Subscriptions made here are removed only in Dispose.
        /// </summary>
        public AccountDetailsDataProvider()
        {
            this.currentAccountDetails = new Dictionary<string, VerticalTableInfoItem>();
            Application.Instance.PrivacySettings.ParametersChanged += this.Instance_PrivaceModeChanged;
            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged += Instance_PrivaceModeChanged;
        }

        /// <summary>
        /// The account must not be null, because it is dereferenced right after the old
        /// subscription is removed. Removing the handler first keeps repeated calls from leaving
        /// the provider attached to earlier accounts.
        /// </summary>
        public void Populate(Account account)
        {
            if (this.account != null)
                this.account.Updated -= this.Account_Updated;

            this.account = account;
            this.account.Updated += this.Account_Updated;

            // Rows from the previous account are dropped so that its AdditionalInfo keys do not
            // carry over.
            this.currentAccountDetails.Clear();
            foreach (var item in DefaultAccountDetails)
            {
                this.currentAccountDetails.Add(item.Key, item.Value);
                this.currentAccountDetails[item.Key].Hidden = false;

                // The netting-type row is kept in the dictionary but hidden when the account has
                // no netting type.
                if (account.NettingType == NettingType.None && item.Key == "NettingType")
                    this.currentAccountDetails[item.Key].Hidden = true;
            }

            if (account.AdditionalInfo != null)
            {
                foreach (var item in account.AdditionalInfo)
                {
                    // An AdditionalInfo item whose Id matches an existing row updates that row
                    // rather than adding a second one.
                    if (!this.currentAccountDetails.TryGetValue(item.Id, out VerticalTableInfoItem row))
                        this.currentAccountDetails[item.Id] = row = new VerticalTableInfoItem();

                    row.UpdateBy(item);
                }
            }

            //Custom property: CustomName (string)
            {
                // The "as" cast yields null when the stored property is missing or is not a
                // string.
                string customNameValue = Core.Instance.CustomAccountPropertiesProvider.GetProperty(account, "CustomName") as string;
                // Name has SortIndex 500, so this evaluates to 501 and the row sorts right after
                // Name.
                int sortIndex = !DefaultAccountDetails.ContainsKey("Name") ? 501 : DefaultAccountDetails.FirstOrDefault(i => i.Key == "Name").Value.SortIndex + 1;
                var additionalItem = new AdditionalInfoItem()
                {
                    Id = "CustomName",
                    NameKey = loc._("Custom name"),
                    ToolTipKey = loc._("Custom name"),
                    GroupInfo = INFO_GROUP,
                    SortIndex = sortIndex,
                    DataType = ComparingType.String,
                    Value = customNameValue,
                };

                if (!this.currentAccountDetails.TryGetValue(additionalItem.Id, out VerticalTableInfoItem row))
                    this.currentAccountDetails[additionalItem.Id] = row = new VerticalTableInfoItem();
                // The edit callback captures the account parameter, not the field. An edit
                // therefore writes to the account that was shown when this row was built.
                additionalItem.EditingInfo = new EditingInfo()
                {
                    SettingItem = new SettingItemString("CustomName", customNameValue)
                    {
                        Text = loc._("Custom name"),
                    },
                    ValueChanged = (SettingItem si) =>
                    {
                        Core.Instance.CustomAccountPropertiesProvider.SetProperty(account, "CustomName", si.Value as string);
                    },
                };
                row.UpdateBy(additionalItem);

            }

            //Custom property: IsLocked (bool)
            {
                bool isLocked = account.IsLocked();
                // The flag is shown as the text "True" or "False", so the row's DataType is
                // String.
                string isLockedStr = isLocked.ToString();
                int sortIndex = !DefaultAccountDetails.ContainsKey("Name") ? 502 : DefaultAccountDetails.FirstOrDefault(i => i.Key == "Name").Value.SortIndex + 1;
                var additionalItem = new AdditionalInfoItem()
                {
                    Id = "Locked",
                    NameKey = loc._("Lock trading"),
                    ToolTipKey = loc._("Lock trading"),
                    GroupInfo = INFO_GROUP,
                    SortIndex = sortIndex,
                    DataType = ComparingType.String,
                    Value = isLockedStr,
                };

                if (!this.currentAccountDetails.TryGetValue(additionalItem.Id, out VerticalTableInfoItem row))
                    this.currentAccountDetails[additionalItem.Id] = row = new VerticalTableInfoItem();

                // These options are the same strings bool.ToString produces, so the selector's
                // initial value matches one option and bool.Parse in the callback converts the
                // choice back.
                var boolOptions = new List<string>() { bool.TrueString, bool.FalseString };
                var settings = new SettingItemSelector("LockTrading", isLockedStr, boolOptions)
                {
                    Text = loc._("Lock trading"),
                };
                additionalItem.EditingInfo = new EditingInfo()
                {
                    SettingItem = settings,
                    ValueChanged = (SettingItem si) =>
                    {
                        bool result = bool.Parse(si.Value as string);

                        Core.Instance.CustomAccountPropertiesProvider.SetProperty(account, "Locked", result);
                    },
                };
                row.UpdateBy(additionalItem);

                // Runs once, after every row has been built, so the table is rebuilt with the full
                // set.
                NeedRepopulateTable?.Invoke();
            }
        }

        /// <summary>
        /// Only AdditionalInfo is merged here. Fixed-row values are read from the account in
        /// GetValue, so a plain update is enough for them. For example, an update carrying an Id
        /// that has no row yet adds the row and requests a full repopulate instead.
        /// </summary>
        private void Account_Updated(Account account)
        {
            var needRepopulateTable = false;
            if (account.AdditionalInfo != null)
            {
                foreach (var item in account.AdditionalInfo)
                {
                    if (!this.currentAccountDetails.TryGetValue(item.Id, out VerticalTableInfoItem row))
                    {
                        this.currentAccountDetails[item.Id] = row = new VerticalTableInfoItem();
                        needRepopulateTable = true;
                    }

                    row.UpdateBy(item);
                }
            }

            if (needRepopulateTable)
                this.NeedRepopulateTable?.Invoke();
            else
                this.NeedUpdateTable?.Invoke();
        }

        /// <summary>
        /// Before the first Populate this returns (null, null). Otherwise it picks the value and
        /// text by key. When formatted text is required but none was produced, the value's ToString
        /// is used.
        /// </summary>
        public (object value, string formattedText) GetValue(string key, bool RequireFormattedValue = true, bool showUnit = true)
        {
            string formattedValue = null;
            object value = null;

            if (account == null)
                return (value, formattedValue);

            switch (key)
            {
                case "Balance":
                    value = account.Balance;
                    // If the account has no currency, the text stays null and the raw balance's
                    // ToString is used at the end.
                    formattedValue = account.AccountCurrency?.FormatPriceWithCurrency(account.Balance, showUnit);
                    break;
                case "NettingType":
                    value = account.NettingType;
                    formattedValue = account.NettingType.GetDescription();
                    break;
                case "Name":
                    // When account names are hidden, the name goes through ProcessAccountName
                    // instead of being shown as is. The Id row below does the same.
                    if (Application.Instance.PrivacySettings.HideAccountName)
                        value = Application.Instance.PrivacySettings.ProcessAccountName(account.Name);
                    else
                        value = account.Name;
                    break;
                case "Id":
                    if (Application.Instance.PrivacySettings.HideAccountName)
                        value = Application.Instance.PrivacySettings.ProcessAccountName(account.Id);
                    else
                        value = account.Id;
                    break;
                case "AccountCurrency":
                    value = account.AccountCurrency?.Name;
                    break;
                case "CustomName":
                    value = Core.Instance.CustomAccountPropertiesProvider.GetProperty(account, "CustomName");
                    break;
                case "Locked":
                    value = account.IsLocked().ToString() ;
                    break;
                default:
                    AdditionalInfoItem additionalItem = null;
                    // Keys not listed above come from AdditionalInfo. An unknown key, or a null
                    // AdditionalInfo, leaves both value and text null.
                    if (account.AdditionalInfo?.TryGetItem(key, out additionalItem) ?? false)
                    {
                        // A formatting description takes precedence and leaves the value null, so
                        // only the text is returned.
                        if (additionalItem.FormattingDescription != null)
                            formattedValue = additionalItem.FormattingDescription.GetFormattedData();
                        else
                        {
                            value = additionalItem.Value;

                            switch (additionalItem.FormatingType)
                            {
                                case AdditionalInfoItemFormatingType.Currency:
                                    // Only a boxed double is formatted as currency. Any other
                                    // value gets null text and falls back to ToString.
                                    formattedValue = value is double currencyValue ? account.AccountCurrency?.FormatPriceWithCurrency(currencyValue, showUnit) : null;
                                    break;
                                case AdditionalInfoItemFormatingType.Percent:
                                    // Appends a percent sign to the raw value, for example 12.5
                                    // becomes "12.5 %".
                                    formattedValue = $"{additionalItem.Value} %";
                                    break;
                                case AdditionalInfoItemFormatingType.Numeric:
                                    // Numeric formatting applies only to Double items. Other data
                                    // types fall back to ToString.
                                    if (additionalItem.DataType == ComparingType.Double)
                                    {
                                        var customNumbericValue = (double)additionalItem.Value;

                                        // An item with a custom asset is formatted with that
                                        // asset, looked up among the account connection's assets.
                                        // If no asset matches, plain maximum-precision formatting
                                        // is used.
                                        if (!string.IsNullOrEmpty(additionalItem.CustomAssetID))
                                        {
                                            var connection = Core.Instance.Connections[account.ConnectionId];
                                            var customAsset = connection?.BusinessObjects.Assets.FirstOrDefault(x => x.Id == additionalItem.CustomAssetID);
                                            if (customAsset != null)
                                                formattedValue = customAsset.FormatPriceWithCurrency(customNumbericValue, showUnit);
                                            else
                                                formattedValue = customNumbericValue.FormatPriceWithMaxPrecision();
                                        }
                                        else
                                            formattedValue = customNumbericValue.FormatPriceWithMaxPrecision();
                                    }

                                    break;
                                case AdditionalInfoItemFormatingType.Default:
                                    if (value is double numericValue)
                                        formattedValue = double.IsNaN(numericValue) ? "N/A" : numericValue.FormatPriceWithMaxPrecision();
                                    break;
                            }
                        }
                    }

                    break;
            }

            // A null value stays null text even when formatted text is required.
            if (RequireFormattedValue && formattedValue == null && value != null)
                formattedValue = value.ToString();

            return (value, formattedValue);
        }

        /// <summary>
        /// Keys without a row fall into the General group.
        /// </summary>
        public string GetGroup(string key)
        {
            if (this.currentAccountDetails.ContainsKey(key))
                return this.currentAccountDetails[key].GroupName;

            return GENERAL_GROUP;
        }

        /// <summary>
        /// Keys without a row get 1000, which is above every SortIndex assigned in this class (the
        /// highest is 600).
        /// </summary>
        public int GetSortIndex(string key)
        {
            if (this.currentAccountDetails.ContainsKey(key))
                return this.currentAccountDetails[key].SortIndex;

            return 1000;
        }

        /// <summary>
        /// Handles both privacy and custom-property changes. Masked names and custom values change,
        /// but no rows are added, so only an update is requested.
        /// </summary>
        private void Instance_PrivaceModeChanged()
        {
            NeedUpdateTable?.Invoke();
        }

        /// <summary>
        /// Removes the two subscriptions from the constructor and the one from Populate.
        /// </summary>
        public void Dispose()
        {
            Application.Instance.PrivacySettings.ParametersChanged -= this.Instance_PrivaceModeChanged;
            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged -= Instance_PrivaceModeChanged;
            if (this.account != null)
                this.account.Updated -= this.Account_Updated;
        }
    }
}
