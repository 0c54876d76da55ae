/*
 * Binds an operand to an account and offers a field list made of a fixed set of account fields
 * plus that account's additional-info items. Initialize picks an account when none is set, and the
 * Settings getter and setter add the current account on top of the base operand's settings. The
 * static fixedFields set is built once and shared by every instance and by the static GetFields.
 * When several additional-info items share a name, GetFields tells them apart by prefixing part of
 * their group info.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions.Models;
using TradingPlatform.PresentationLayer.Plugins.CustomActions.Services;

namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;

/// <summary>
/// Account operand.
/// </summary>
public class AccountOperand : AdditionalInfoEntityOperand<Account>, ICurrentAccount
{
    #region Fields

    /// <summary>
    /// Computed once from the AccountField type, so IsFixedField and GetFields answer the same way
    /// for every instance.
    /// </summary>
    private static readonly HashSet<string> fixedFields = FindFixedFields(typeof(AccountField));

    #endregion Fields

    #region Properties

    /// <inheritdoc />
    public Account CurrentAccount
    {
        get
        {
            return this.Entity;
        }
        set
        {
            this.Entity = value;
        }
    }

    /// <inheritdoc />
    protected override HashSet<string> FixedFields
    {
        get
        {
            return fixedFields;
        }
    }
    #endregion Properties

    #region Constructors

    /// <summary>
    /// Create a new instance from specified account and field.
    /// </summary>
    public AccountOperand(Account account = null, string field = "") : base(Strings.Account, account, field)
    {
    }

    #endregion Constructors

    #region Methods

    /// <inheritdoc />
    public override void Initialize(object args = null)
    {
        // Falls back in order: the account already set, then the default account from application
        // settings, then the first account Core knows. If all three are null, the operand stays
        // without an account.
        Account account =
            this.CurrentAccount ??
            Application.Instance.Settings.GetDefaultAccount() ??
            Core.Instance.Accounts.FirstOrDefault();
        if (account == null)
        {
            return;
        }

        // Swaps the chosen account for the one Core.Instance.GetAccount returns for its info, so
        // CurrentAccount holds that returned instance.
        account = Core.Instance.GetAccount(account.CreateInfo());

        this.CurrentAccount = account;
    }

    /// <inheritdoc />
    public override bool IsFixedField(string field)
    {
        return fixedFields.Contains(field);
    }

    #endregion Methods

    #region Settings

    /// <inheritdoc />
    public override IList<SettingItem> Settings
    {
        get
        {
            IList<SettingItem> settings = base.Settings;
            // Adds to the list the base getter returns, so that list must accept Add.
            settings.Add(new SettingItemAccount(Strings.CurrentAccount, this.CurrentAccount, 10));

            return settings;
        }

        set
        {
            base.Settings = value;
            // Base settings are applied first. If the current-account item is missing, the
            // existing CurrentAccount is kept.
            this.CurrentAccount = value.GetValueOrDefault(this.CurrentAccount, Strings.CurrentAccount);
        }
    }

    private AccountOperand(AccountOperand source) : base(source)
    {
    }

    /// <inheritdoc />
    public override object Clone()
    {
        return new AccountOperand(this);
    }
    #endregion Settings

    #region Fields

    /// <inheritdoc />
    protected override List<SelectItem> GetFields()
    {
        return GetFields(this.CurrentAccount);
    }

    /// <summary>
    /// Gets fields based on provided account.
    /// </summary>
    /// <param name="account">The account.</param>
    /// <returns>List of fields.</returns>
    public static List<SelectItem> GetFields(Account account)
    {
        var standardFields = fixedFields.Select(str => new SelectItem(loc._(str), str)).ToList();
        var additionalInfoFields = new List<SelectItem>();

        List<AdditionalInfoItem> additionalInfoItems =
            AdditionalInfoEntityOperand<Account>.GetFilteredAdditionalInfoItems(account);
        if (additionalInfoItems != null)
        {
            // Counts the items per NameKey. For example, two items named "Balance" give a count of
            // 2, so both get a group prefix and their labels stay distinct.
            Dictionary<string, int> fieldNameCount = new();
            foreach (AdditionalInfoItem item in additionalInfoItems)
            {
                fieldNameCount.TryAdd(item.NameKey, 0);
                fieldNameCount[item.NameKey]++;
            }

            additionalInfoFields = additionalInfoItems.Select(GetFieldForAdditionalInfo).ToList();

            SelectItem GetFieldForAdditionalInfo(AdditionalInfoItem item)
            {
                if (fieldNameCount[item.NameKey] == 1)
                {
                    return new SelectItem(loc._(item.NameKey), item.Id);
                }

                string groupInfo = item.GroupInfo;
                // Takes the text after the first dot; "X.Y" yields "Y". With no dot, IndexOf
                // returns -1, groupStart becomes 0, and the whole GroupInfo is used.
                int groupStart = item.GroupInfo.IndexOf('.') + 1;
                return new SelectItem(
                    $"{loc._(groupInfo[groupStart..^0])}{Strings.Dot}{loc._(item.NameKey)}",
                    item.Id);
            }
        }

        // Standard fields come first, then additional-info fields. Union drops any item equal to
        // an earlier one under the default comparer.
        return standardFields.Union(additionalInfoFields).ToList();
    }

    #endregion Fields

    #region ToString

    /// <summary>
    /// Returns a string that represents the current object.
    /// </summary>
    public override string ToString()
    {
        // A null account gives an empty name, so the text starts with a space.
        return $"{this.CurrentAccount?.Name}{' '}{GetFieldName(this.Field)}";
    }

    #endregion ToString
}
