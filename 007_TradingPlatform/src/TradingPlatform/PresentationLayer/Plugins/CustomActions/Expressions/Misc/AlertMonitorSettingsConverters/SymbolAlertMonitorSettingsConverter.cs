/*
 * Specialises the shared entity-based alert converter for symbols. It supplies the symbol
 * selector, the symbol fields to compare, and the left operand built from the chosen symbol and
 * field. The settings layout and the rebuilding of the expression are left to the base class.
 */
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc.AlertMonitorSettingsConverters
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;


    internal class SymbolAlertMonitorSettingsConverter : AdditionalInfoEntityAlertMonitorSettingsConverter<Symbol>
    {
        protected override string EntityName => Constants.SYMBOL_NAME;

        protected override SettingItem CreateEntitySelectorSettingItem(Symbol symbol)
        {
            return new SettingItemSymbol(EntityName, symbol)
            {
                Text = Constants.CHOOSE_SYMBOL_TEXT,
                SortIndex = 10
            };
        }

        protected override List<SelectItem> CreateEntityFieldSelect(Symbol symbol) => SymbolOperand.GetFields(symbol);

        protected override IExpressionOperand CreateEntityFieldOperand(IList<SettingItem> settings)
        {
            // Values are looked up by setting name, so EntityName must match the selector's name,
            // or the symbol is not found.
            var symbol = settings.GetValue<Symbol>(EntityName);
            var parameter = settings.GetValue<string>(Constants.ENTITY_FIELD_NAME);

            return new SymbolOperand(symbol, parameter);
        }
    }
}
