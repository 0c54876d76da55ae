/*
 * Specialises the shared entity-based alert converter for accounts. It supplies the account
 * selector shown first, the account fields the user can compare, and the left operand built from
 * the chosen account and field. The base class builds the remaining settings and handles the round
 * trip to and from the expression container.
 */
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc.AlertMonitorSettingsConverters
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;
    using TradingPlatform.PresentationLayer.Plugins.Exchange;


    internal class AccountAlertMonitorSettingsConverter : AdditionalInfoEntityAlertMonitorSettingsConverter<Account>
    {
        protected override string EntityName => Constants.ACCOUNT_NAME;

        /// <summary>
        /// SortIndex 10 places this selector ahead of the field (15), condition (20) and value (30)
        /// items that the base class builds.
        /// </summary>
        protected override SettingItem CreateEntitySelectorSettingItem(Account account)
        {
            return new SettingItemAccount(EntityName, account)
            {
                Text = Constants.CHOOSE_ACCOUNT_TEXT,
                SortIndex = 10
            };
        }

        protected override List<SelectItem> CreateEntityFieldSelect(Account account) => AccountOperand.GetFields(account);

        protected override IExpressionOperand CreateEntityFieldOperand(IList<SettingItem> settings)
        {
            // Both values are looked up by setting name, so EntityName must match the name given
            // to the selector above, or the account is not found.
            var account = settings.GetValue<Account>(EntityName);
            var parameter = settings.GetValue<string>(Constants.ENTITY_FIELD_NAME);

            return new AccountOperand(account, parameter);
        }
    }
}
