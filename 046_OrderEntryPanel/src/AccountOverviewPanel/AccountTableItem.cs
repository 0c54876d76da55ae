/*
 * Builds one row of an account table: eight fixed columns of account data, followed by 500 hidden
 * placeholder columns that are filled from the account's additional-info items. A map from column
 * index to additional-info tag, passed to the constructor, decides which placeholder shows which
 * item. GetColumnDefinition reveals and types a mapped placeholder, and GetCellValue returns the
 * raw value and display text for any column. The constructor subscribes to account updates,
 * privacy-setting changes and custom-property changes, routing them to the base OnUpdate, and
 * Dispose removes those subscriptions. Initialize makes the custom-name and lock-trading cells
 * editable. Edits made there pass through ProcessCellValueBeforeEdit and ProcessAfterEditItem and
 * end in the custom account properties provider.
 */
namespace AccountOverviewPanel
{
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins;
    using TradingPlatform.PresentationLayer.Renderers.Table;

    /// <inheritdoc/>
    internal class AccountTableItem : TableItem
    {
        /// <summary>
        /// Indexes 0 to 7 match the order of the list in InitColumnDefinitions and the cases in
        /// GetCellValue. Any index of 8 or more is treated as an additional-info column.
        /// </summary>
        public const int BASE_COLUMNS_COUNT = 8;
        public const int CONNECTION_NAME_COLUMN_INDEX = 0;
        public const int ID_COLUMN_INDEX = 1;
        public const int NAME_COLUMN_INDEX = 2;
        public const int BALANCE_COLUMN_INDEX = 3;
        public const int NETTING_TYPE_COLUMN_INDEX = 4;
        public const int CUSTOM_NAME_COLUMN_INDEX = 5;
        public const int LOCK_TRAIDING_COLUMN_INDEX = 6;
        public const int ACCOUNT_CURRENCY_COLUMN_INDEX = 7;

        /// <summary>
        /// Number of placeholder columns appended after the fixed ones. With 8 base columns, the
        /// placeholders occupy indexes 8 to 507.
        /// </summary>
        private const int ADDITIONAL_INFO_COLUMN_COUNT = 500;

        /// <summary>
        /// Each row builds its own list in the constructor, and GetColumnDefinition changes the
        /// entries of that list in place.
        /// </summary>
        private List<TableColumnDefinition> columnsDefinition;
        /// <summary>
        /// Maps a column index (8 or more) to an additional-info tag. The constructor stores the
        /// caller's dictionary object itself, so later changes made through that reference are seen
        /// here. It stays null when the parameterless constructor is used alone, and then only the
        /// fixed columns yield values.
        /// </summary>
        private Dictionary<int, string> additionalInfoColumns;

        /// <summary>
        /// Gets the column definitions.
        /// </summary>
        public override List<TableColumnDefinition> ColumnsDefinition { get => this.columnsDefinition; }

        private void InitColumnDefinitions()
        {
            // The position of each entry must match its index constant. Balance is the only fixed
            // column that compares numerically and shows a total.
            this.columnsDefinition = new List<TableColumnDefinition>
            {
                new TableColumnDefinition(loc.key("Connection name"), TableComparingType.Lexicographically, 70, true, false)
                {
                    HeaderToolTip = loc.key("Connection name")
                },
                new TableColumnDefinition(loc.key("ID"), TableComparingType.Lexicographically, 70, true, false)
                {
                    HeaderToolTip = loc.key("Account ID")
                },
                new TableColumnDefinition(loc.key("Name"), TableComparingType.Lexicographically, 70, true, false)
                {
                    HeaderToolTip = loc.key("Name")
                },
                new TableColumnDefinition(loc.key("Balance"), TableComparingType.Numeric, 70, true, false)
                {
                    HeaderToolTip = loc.key("Balance"),
                    ShowTotal = true
                },
                new TableColumnDefinition(loc.key("Netting Type"), TableComparingType.Lexicographically, 70, true, false)
                {
                    HeaderToolTip = loc.key("Netting Type")
                },
                new TableColumnDefinition(loc.key("Custom name"), TableComparingType.Lexicographically, 70, true, false)
                {
                    HeaderToolTip = loc.key("Custom name")
                },
                new TableColumnDefinition(loc.key("Lock trading"), TableComparingType.Lexicographically, 70, true, false)
                {
                    HeaderToolTip = loc.key("Lock trading")
                },
                new TableColumnDefinition(loc.key("Account currency"), TableComparingType.Lexicographically, 70, true, false)
                {
                    HeaderToolTip = loc.key("Account currency")
                }
            };

            // Placeholders start invisible and hidden, with an empty header key. They stay that
            // way until GetColumnDefinition finds their mapped tag on the account.
            for (int i = 0; i < ADDITIONAL_INFO_COLUMN_COUNT; i++)
            {
                this.columnsDefinition.Add(
                    new TableColumnDefinition(loc.key(string.Empty), TableComparingType.Lexicographically, 70, true, false)
                    {
                        Visible = false,
                        Hidden = true
                    });
            }
        }

        /// <inheritdoc/>
        public override TableColumnDefinition GetColumnDefinition(int columnIndex)
        {
            // Every mapped index from 8 up is reconfigured from the account's additional info here.
            if (columnIndex >= BASE_COLUMNS_COUNT && this.additionalInfoColumns != null && this.additionalInfoColumns.TryGetValue(columnIndex, out string tag) &&
                this.CurrentAccount.AdditionalInfo.TryGetItem(tag, out AdditionalInfoItem additionalItem))
            {
                // Uses TryGetItem, so a tag in the column map that this account does not carry is
                // skipped here the same way it is in GetCellValue.
                this.ColumnsDefinition[columnIndex].HeaderKey = loc.key(additionalItem.Id);
                // A matched placeholder takes the item's Id as its header and becomes visible.
                this.ColumnsDefinition[columnIndex].Visible = true;
                this.ColumnsDefinition[columnIndex].Hidden = false;
                // Totals are shown only for Numeric and Currency items. For example, a Count item
                // gets TableComparingType.Count but no total.
                this.ColumnsDefinition[columnIndex].ShowTotal = additionalItem.DataType == ComparingType.Numeric || additionalItem.DataType == ComparingType.Currency;
                this.ColumnsDefinition[columnIndex].ColumnType = additionalItem.DataType switch
                {
                    ComparingType.Currency => TableComparingType.Currency,
                    ComparingType.Numeric => TableComparingType.Numeric,
                    // ComparingType.Percentage is the core's Double (Numeric): the arm above holds it
                    ComparingType.Count => TableComparingType.Count,
                    ComparingType.String => TableComparingType.Lexicographically,
                    _ => TableComparingType.Lexicographically
                };
            }

            // Fixed columns, unmapped indexes, and tags that the account lacks all get the stored
            // definition with no change made here.
            return this.ColumnsDefinition[columnIndex];
        }

        /// <summary>
        /// Gets or sets the account shown by this row.
        /// </summary>
        public override Account CurrentAccount { get => (Account)this.DataObject; set => this.DataObject = value; }

        /// <summary>
        /// Initializes a new instance of the <see cref="AccountTableItem"/> class.
        /// </summary>
        public AccountTableItem()
        {
            // Builds the column list first, so ColumnsDefinition is set before the second
            // constructor runs its body.
            this.InitColumnDefinitions();
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="AccountTableItem"/> class.
        /// </summary>
        /// <param name="account">The account.</param>
        /// <param name="additionalInfoColumns">The dictionary of order ids and keys in <see cref="AdditionalInfoCollection"/>.</param>
        public AccountTableItem(Account account, Dictionary<int, string> additionalInfoColumns) : this()
        {
            // DataObject must be assigned before the next line, because CurrentAccount reads it to
            // attach the handler.
            this.DataObject = account;
            this.CurrentAccount.Updated += this.Account_Updated;
            this.additionalInfoColumns = additionalInfoColumns;
            // Privacy changes affect the ID and Name cells through HideAccountName.
            // Custom-property changes affect the custom-name cell, which reads from that provider.
            Application.Instance.PrivacySettings.ParametersChanged += this.OnUpdate;
            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged += this.OnUpdate; ;
        }

        /// <inheritdoc/>
        public override void Initialize()
        {
            // The two helpers that follow index QuickTableRow.cells at positions 5 and 6 and
            // attach editors there.
            base.Initialize();
            this.InitializeCustomNameColumn();
            this.InitializeLockTraidingColumn();
        }

        /// <summary>
        /// Ignores the account argument and simply calls the base OnUpdate.
        /// </summary>
        private void Account_Updated(Account account)
        {
            base.OnUpdate();
        }

        /// <inheritdoc/>
        public override (object, string) GetCellValue(int columnIndex, bool RequireFormattedValue = true, bool showUnit = true)
        {
            // Returns a pair of raw value and display text. Only the Balance case and the
            // additional-info case set the text directly. The other cases rely on the ToString
            // fallback at the end.
            Account account = this.CurrentAccount;
            string formattedValue = null;
            object value = null;

            switch (columnIndex)
            {
                case 0:
                    value = account.Connection.Name;
                    break;
                case 1:
                    // When HideAccountName is on, both the ID and the Name cells pass through
                    // ProcessAccountName instead of showing the raw string.
                    if (Application.Instance.PrivacySettings.HideAccountName)
                    {
                        value = Application.Instance.PrivacySettings.ProcessAccountName(account.Id);
                    }
                    else
                    {
                        value = account.Id;
                    }

                    break;
                case 2:
                    if (Application.Instance.PrivacySettings.HideAccountName)
                    {
                        value = Application.Instance.PrivacySettings.ProcessAccountName(account.GetCurrentName());
                    }
                    else
                    {
                        value = account.GetCurrentName();
                    }

                    break;
                case 3:
                    value = account.Balance;
                    // If the account has no currency, the text stays null and falls back to
                    // Balance.ToString().
                    formattedValue = account.AccountCurrency?.FormatPriceWithCurrency(account.Balance, showUnit);
                    break;
                case 4:
                    value = account.NettingType;
                    break;
                case 5:
                    // Reads the same "CustomName" property that ProcessAfterEditItem writes for
                    // column 5.
                    value = Core.Instance.CustomAccountPropertiesProvider.GetProperty(account, "CustomName");
                    break;
                case 6:
                    value = account.IsLocked();
                    break;
                case 7:
                    value = account.AccountCurrency;
                    break;

                default:
                    // An index with no mapping, or whose tag is missing from the account, returns
                    // a null value and null text.
                    if (this.additionalInfoColumns != null &&
                        this.additionalInfoColumns.TryGetValue(columnIndex, out string tag) &&
                        account.AdditionalInfo.TryGetItem(tag, out AdditionalInfoItem additionalItem))
                    {
                        value = additionalItem.Value;
                        formattedValue = GetFormattedAdditionalInfoValue(additionalItem, account, showUnit);
                    }

                    break;
            }

            // This fallback fills in the text only when it is requested, the text is null or
            // empty, and a value exists. For example, column 4 shows the netting type's ToString
            // form.
            if (RequireFormattedValue && string.IsNullOrEmpty(formattedValue) && value != null)
            {
                formattedValue = value.ToString();
            }

            return (value, formattedValue);
        }

        /// <summary>
        /// The editor is a text box seeded with the current property's string form, or with null
        /// when the property is not set.
        /// </summary>
        private void InitializeCustomNameColumn()
        {
            Account account = (Account)this.DataObject;
            object property = Core.Instance.CustomAccountPropertiesProvider.GetProperty(account, "CustomName");

            this.QuickTableRow.cells[5].ReadOnly = false;
            this.QuickTableRow.cells[5].QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = ControlType.TextBox,
                Settings = new SettingItemString("Custom name", property != null ? property.ToString() : null)
                {
                    Text = loc._("Custom name")
                }
            };
        }

        /// <summary>
        /// Builds a two-item selector whose item names are the bool strings (true.ToString() and
        /// false.ToString()). The item matching IsLocked() is preselected.
        /// </summary>
        private void InitializeLockTraidingColumn()
        {
            bool value = this.CurrentAccount.IsLocked();
            List<SelectItem> SelectItems = new List<SelectItem>
            {
                new SelectItem(true.ToString(), true),
                new SelectItem(false.ToString(), false)
            };
            SettingItemSelectorLocalized selector = new SettingItemSelectorLocalized("LockTrading", SelectItems.GetItemByValue(value), SelectItems)
            {
                Text = loc._("Lock trading")
            };
            this.QuickTableRow.cells[6].ReadOnly = false;
            this.QuickTableRow.cells[6].QuickTableEditingInfo = new TableEditingInfo()
            {
                ControlType = ControlType.TextBox,
                Settings = selector,
            };
        }

        /// <summary>
        /// Method call before start editing custom cell in DataGridView
        /// </summary>
        /// <param name="cell">processed cell</param>
        /// <returns>Processed cell data</returns>
        public object ProcessCellValueBeforeEdit(TableCell cell)
        {
            // For column 6, turns the bool cell value into a SelectItem shaped like the selector's
            // items. The cast requires the cell to hold a bool. All other cells pass their value
            // through unchanged.
            if (this.QuickTableRow.cells.IndexOf(cell) == 6)
            {
                bool value = (bool)cell.Value;

                return new SelectItem(value.ToString(), value);
            }

            return cell.Value;
        }

        /// <summary>
        /// Method call after editing custom cell in DataGridView
        /// </summary>
        /// <param name="index">Index column</param>
        /// <param name="value">Column value</param>
        public void ProcessAfterEditItem(int index, object value)
        {
            // Column 5 stores the edited value as "CustomName". Column 6 expects a SelectItem and
            // stores its Value as "Locked". Any other index is ignored.
            switch (index)
            {
                case 5:
                    Core.Instance.CustomAccountPropertiesProvider.SetProperty(this.CurrentAccount, "CustomName", value);
                    break;
                case 6:
                    SelectItem selectorValue = value as SelectItem;
                    Core.Instance.CustomAccountPropertiesProvider.SetProperty(this.CurrentAccount, "Locked", selectorValue.Value);
                    break;
            }
        }

        /// <inheritdoc/>
        public override void Dispose()
        {
            // Removes the same three handlers that the constructor added, before the base class is
            // disposed.
            this.CurrentAccount.Updated -= this.Account_Updated;
            Application.Instance.PrivacySettings.ParametersChanged -= this.OnUpdate;
            Core.Instance.CustomAccountPropertiesProvider.ParametersChanged -= this.OnUpdate;
            base.Dispose();
        }

        /// <summary>
        /// Gets a formatted value of the given additional info item according to the given account.
        /// </summary>
        /// <param name="additionalItem">The additional info item.</param>
        /// <param name="account">The account.</param>
        /// <param name="showUnit">Whether to show units.</param>
        /// <returns>Formatted values.</returns>
        private static string GetFormattedAdditionalInfoValue(AdditionalInfoItem additionalItem, Account account, bool showUnit)
        {
            // A formatting description, when present, takes precedence over FormatingType.
            if (additionalItem.FormattingDescription != null)
            {
                return additionalItem.FormattingDescription.GetFormattedData();
            }

            // Any case that leaves this empty string causes GetCellValue to fall back to the
            // value's ToString().
            string formattedValue = string.Empty;

            switch (additionalItem.FormatingType)
            {
                case AdditionalInfoItemFormatingType.Money:
                    // Money is formatted only when the value is a double and the account has a
                    // currency.
                    if (additionalItem.Value is double money)
                    {
                        formattedValue = account.AccountCurrency?.FormatPriceWithCurrency(money, showUnit);
                    }

                    break;
                case AdditionalInfoItemFormatingType.Percent:
                    // Appends " %" to the value's string form, so 12.5 becomes "12.5 %".
                    formattedValue = additionalItem.Value + " %";
                    break;
                case AdditionalInfoItemFormatingType.Number:
                    if (additionalItem.DataType == ComparingType.Numeric)
                    {
                        // Assumes that a Numeric item holds a double.
                        var volume = (double)additionalItem.Value;
                        // A custom asset ID is looked up among the assets of the account's
                        // connection. If there is no connection or the asset is not found, the
                        // value gets max-precision formatting.
                        if (!string.IsNullOrEmpty(additionalItem.CustomAssetID))
                        {
                            Connection connection = Core.Instance.Connections[account.ConnectionId];

                            var asset = connection?.BusinessObjects.Assets.
                               FirstOrDefault(x => x.Id == additionalItem.CustomAssetID);
                            if (asset != null)
                            {
                                formattedValue = asset.FormatPriceWithCurrency(volume, showUnit);
                            }
                            else
                            {
                                formattedValue = volume.FormatPriceWithMaxPrecision();
                            }
                        }
                        else
                        {
                            formattedValue = volume.FormatPriceWithMaxPrecision();
                        }
                    }

                    break;
                case AdditionalInfoItemFormatingType.Default:
                    if (additionalItem.Value is double d)
                    {
                        // NaN is shown as "N/A". Values that are not doubles leave the text empty.
                        formattedValue = double.IsNaN(d) ? "N/A" : d.FormatPriceWithMaxPrecision();
                    }

                    break;
            }

            return formattedValue;
        }

        /// <summary>
        /// Tries to get key of <see cref="AdditionalInfoCollection"/> for default column with given column index.
        /// </summary>
        /// <param name="columnIndex">The column index.</param>
        /// <param name="infoKey">The additional info key.</param>
        /// <returns>
        /// Whether managed to get additional info key.
        /// </returns>
        internal bool TryGetDefaultColumnInfoKey(int columnIndex, out string infoKey)
        {
            // Maps each fixed column index to a key string. Any other index leaves infoKey null
            // and returns false.
            var account = this.CurrentAccount;
            infoKey = null;

            switch (columnIndex)
            {
                case CONNECTION_NAME_COLUMN_INDEX:
                    infoKey = "ConnectionName";
                    break;
                case ID_COLUMN_INDEX:
                    infoKey = "Id";
                    break;
                case NAME_COLUMN_INDEX:
                    infoKey = "Name";
                    break;
                case BALANCE_COLUMN_INDEX:
                    infoKey = "Balance";
                    break;
                case NETTING_TYPE_COLUMN_INDEX:
                    infoKey = "NettingType";
                    break;
                case CUSTOM_NAME_COLUMN_INDEX:
                    infoKey = "CustomName";
                    break;
                case LOCK_TRAIDING_COLUMN_INDEX:
                    infoKey = "IsLocked";
                    break;
                case ACCOUNT_CURRENCY_COLUMN_INDEX:
                    infoKey = "AccountCurrency";
                    break;
            }

            return !string.IsNullOrEmpty(infoKey);
        }
    }
}
