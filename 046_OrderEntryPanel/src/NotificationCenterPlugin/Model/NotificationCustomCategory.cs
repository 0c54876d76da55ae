/*
 * Defines a user-created notification category and decides whether a given DealTicket belongs to
 * it. It adds an enable flag, a name, a priority and a filter of conditions on top of the base
 * delivery options. Its Settings getter lists its own items first, then the base items, then the
 * condition editor. The setter first hands the whole list to the base, so both levels read the
 * same items. IsCategoryForNotification evaluates the stored ConditionData, treating condition
 * groups as alternatives and the items within a group as requirements that must all hold.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Settings.Condition;
using TradingPlatform.BusinessLayer.Utils;

namespace NotificationCenterPlugin.Model
{
    internal sealed class NotificationCustomCategory : NotificationCategoryBase
    {
        /// <summary>
        /// These operand names appear in the condition editor, and IsCategoryForNotification
        /// switches on the same names to choose which ticket field to test. Both places must use
        /// these constants.
        /// </summary>
        private const string CONDITION_NAME_TITLE = "Title";
        private const string CONDITION_NAME_MESSAGE = "Message";
        private const string CONDITION_NAME_NOTIFICATION_TYPE = "Notification type";
        private const string CONDITION_NAME_CONNECTION_NAME = "Connection name";
        private const string CONDITION_NAME_SYMBOL = "Symbol";
        private const string CONDITION_NAME_ACCOUNT = "Account";

        private const string SETTINGS_NAME_ENABLE = "Enable";
        private const string SETTINGS_NAME_NAME = "Name";
        private const string SETTINGS_NAME_SORT_INDEX = "Priority";
        private const string SETTINGS_NAME_CONDITIONS = "Conditions";

        /// <summary>
        /// Set only in constructors. The copy constructor gives the copy a new GUID rather than
        /// reusing the source's Id.
        /// </summary>
        public readonly string Id;

        public bool Enable { get; set; }

        /// <summary>
        /// Replaces the base Name, which ignores assignments, with a stored value.
        /// </summary>
        public override string Name { get; set; }

        public int SortIndex { get; set; }

        public ConditionData Conditions { get; set; }

        public override IList<SettingItem> Settings
        {
            get
            {
                var settings = new List<SettingItem>
                {
                    new SettingItemBooleanSwitcher(SETTINGS_NAME_ENABLE, Enable, 0)
                    {
                        Text = loc._("Enable category")
                    },
                    new SettingItemString(SETTINGS_NAME_NAME, Name, 0)
                    {
                        Text = loc._("Category name")
                    },
                    new SettingItemInteger(SETTINGS_NAME_SORT_INDEX, SortIndex, 0)
                    {
                        Minimum = 1
                    }
                };

                // The base items follow the three custom items, and the condition editor is
                // appended last.
                settings.AddRange(base.Settings);

                // The editor receives a new ConditionData built from Conditions, so the stored
                // Conditions object is not the one handed to it. The category changes only when
                // the setter runs. The notification type choices come from every DealTicketType
                // value, each with its description as text and its integer value as item value.
                // IsCategoryForNotification later compares that value against
                // (int)dealTicket.Type.
                settings.Add(new SettingItemCondition(SETTINGS_NAME_CONDITIONS,
                    new ConditionData(Conditions),
                    new List<ConditionOperandBase>
                    {
                        new OperandObjectProperty(CONDITION_NAME_TITLE, ConditionOperandBaseType.String),
                        new OperandObjectProperty(CONDITION_NAME_MESSAGE, ConditionOperandBaseType.String),
                        new OperandObjectPropertySelector(CONDITION_NAME_NOTIFICATION_TYPE, Enum.GetValues(typeof(DealTicketType)).Cast<DealTicketType>().Select(x => new SelectItem(x.GetDescription(), (int)x)).ToList()),
                        new OperandObjectProperty(CONDITION_NAME_CONNECTION_NAME, ConditionOperandBaseType.String),
                        new OperandObjectProperty(CONDITION_NAME_SYMBOL, ConditionOperandBaseType.Symbol),
                        new OperandObjectProperty(CONDITION_NAME_ACCOUNT, ConditionOperandBaseType.Account)
                    }, 0)
                {
                    ValueChangingBehavior = SettingItemValueChangingBehavior.WindowChange,
                    SortIndex = 20,
                    Text = loc._("Notifications filter")
                });

                return settings;
            }
            set
            {
                // The base setter runs first on the full list and ignores the custom names, while
                // the loop below ignores the base names. This lets one list feed both levels.
                base.Settings = value;

                foreach (var setting in value)
                {
                    switch (setting.Name)
                    {
                        case SETTINGS_NAME_ENABLE:
                            Enable = (bool)setting.Value;
                            break;
                        case SETTINGS_NAME_NAME:
                            Name = (string)setting.Value;
                            break;
                        case SETTINGS_NAME_SORT_INDEX:
                            SortIndex = (int)setting.Value;
                            break;
                        case SETTINGS_NAME_CONDITIONS:
                            // The as cast stores null instead of throwing when the value is not a
                            // ConditionData.
                            Conditions = setting.Value as ConditionData;
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Chains to the id constructor with a new GUID, so a new category starts enabled, with
        /// empty conditions and the base defaults.
        /// </summary>
        public NotificationCustomCategory() : this(Guid.NewGuid().ToString())
        {
        }

        /// <summary>
        /// Duplicates a category under a new Id. base(category) copies the delivery options, and
        /// Conditions gets its own new ConditionData built from the source's.
        /// </summary>
        public NotificationCustomCategory(NotificationCustomCategory category) : base(category)
        {
            Id = Guid.NewGuid().ToString();
            Enable = category.Enable;
            Name = category.Name;
            SortIndex = category.SortIndex;
            Conditions = new ConditionData(category.Conditions);
        }

        /// <summary>
        /// Keeps the given Id. Name stays null and SortIndex stays 0 until Settings are applied,
        /// and the implicit base() call supplies the default delivery options.
        /// </summary>
        public NotificationCustomCategory(string id)
        {
            Id = id;
            Enable = true;
            Conditions = new ConditionData();
        }

        /// <summary>
        /// A ticket matches when any condition group has all of its items hold. With no groups the
        /// result is false, while a group with no items matches every ticket. Example: with the
        /// groups {Title Contains fill} and {Symbol Equals X, Account Equals Y}, a ticket matches
        /// if its header contains FILL, or if its symbol is X and its account is Y.
        /// </summary>
        internal bool IsCategoryForNotification(DealTicket dealTicket) =>
            Conditions.ConditionGroups.Any(x => x.ConditionItems.All(item =>
            {
                // Operands that compare equal make the item hold before any ticket data is read.
                if (item.Operand1.CompareTo(item.Operand2) == 0)
                    return true;

                // Operands of different value types can never hold.
                if (item.Operand1.ValueType != item.Operand2.ValueType)
                    return false;

                switch (item.Operand1.ValueType)
                {
                    case ConditionOperandBaseType.String:
                        // A string condition needs a ticket property on the left and a typed
                        // string on the right. Any other pairing fails the item.
                        if (item.Operand1 is not OperandObjectProperty optionStr ||
                            item.Operand2 is not OperandCustomString stringValueOption)
                            return false;

                        string objectString;
                        switch (optionStr.Name)
                        {
                            case CONDITION_NAME_TITLE:
                                objectString = dealTicket.Header;
                                break;
                            case CONDITION_NAME_MESSAGE:
                                objectString = dealTicket.Description;
                                break;
                            case CONDITION_NAME_CONNECTION_NAME:
                                // The connection is looked up through the ticket's ConnectionId
                                // when the ticket implements IConnectionBindedObject. If no
                                // connection is found, an empty string is compared.
                                var connection = Core.Instance.Connections[(dealTicket as IConnectionBindedObject)?.ConnectionId];
                                objectString = connection?.Name ?? string.Empty;
                                break;
                            default:
                                // Unrecognised property names compare as an empty string. So
                                // NotEquals and NotContains against a non-empty value hold, and
                                // Equals and Contains fail.
                                objectString = string.Empty;
                                break;
                        }
                        // Comparisons ignore case under the current culture, so a Title of Order
                        // Filled satisfies Contains fill. Any condition type other than these four
                        // fails.
                        return item.ConditionType switch
                        {
                            TableConditionType.Equals => objectString.Equals(stringValueOption.Value, StringComparison.CurrentCultureIgnoreCase),
                            TableConditionType.NotEquals => !objectString.Equals(stringValueOption.Value, StringComparison.CurrentCultureIgnoreCase),
                            TableConditionType.Contains => objectString.Contains(stringValueOption.Value, StringComparison.CurrentCultureIgnoreCase),
                            TableConditionType.NotContains => !objectString.Contains(stringValueOption.Value, StringComparison.CurrentCultureIgnoreCase),
                            _ => false,
                        };
                    case ConditionOperandBaseType.Symbol:
                        if (item.Operand2 is not OperandCustomSymbol symbolOption)
                            return false;

                        if (dealTicket is not ICurrentSymbol symbolTicket)
                            return false;

                        // A ticket without a current symbol fails both Equals and NotEquals,
                        // because this check returns before any comparison.
                        if (symbolTicket.CurrentSymbol == null)
                            return false;

                        return item.ConditionType switch
                        {
                            TableConditionType.Equals => symbolTicket.CurrentSymbol.Equals(symbolOption.Value),
                            TableConditionType.NotEquals => !symbolTicket.CurrentSymbol.Equals(symbolOption.Value),
                            _ => false,
                        };
                    case ConditionOperandBaseType.Account:
                        if (item.Operand2 is not OperandCustomAccount accountOption)
                            return false;

                        if (dealTicket is not ICurrentAccount accountTicket)
                            return false;

                        // As with symbols, a missing account fails NotEquals as well as Equals.
                        if (accountTicket.CurrentAccount == null)
                            return false;

                        return item.ConditionType switch
                        {
                            TableConditionType.Equals => accountTicket.CurrentAccount.Equals(accountOption.Value),
                            TableConditionType.NotEquals => !accountTicket.CurrentAccount.Equals(accountOption.Value),
                            _ => false,
                        };
                    case ConditionOperandBaseType.Selector:
                        if (item.Operand1 is not OperandObjectPropertySelector selectorOptionType)
                            return false;

                        // Only the Notification type selector is handled here. Any other selector
                        // name fails the item.
                        if (selectorOptionType.Name != CONDITION_NAME_NOTIFICATION_TYPE)
                            return false;

                        if (item.Operand2 is not OperandCustomSelector selectedTypeOption)
                            return false;

                        // The selected item's value is unboxed as int, matching the (int)x values
                        // the getter puts into the selector. For example, a choice stored as 2
                        // satisfies Equals when the ticket's Type converts to 2.
                        return item.ConditionType switch
                        {
                            TableConditionType.Equals => (int)dealTicket.Type == (int)selectedTypeOption.SelectedItem.Value,
                            TableConditionType.NotEquals => (int)dealTicket.Type != (int)selectedTypeOption.SelectedItem.Value,
                            _ => false,
                        };
                    // Any value type other than String, Symbol, Account and Selector fails the
                    // item.
                    default:
                        return false;
                }
            }));
    }
}
