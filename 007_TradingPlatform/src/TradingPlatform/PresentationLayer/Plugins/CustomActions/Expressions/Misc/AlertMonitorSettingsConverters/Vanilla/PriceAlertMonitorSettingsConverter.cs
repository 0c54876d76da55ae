/*
 * Converts a price alert, which compares a symbol's price with a fixed number, between its
 * expression container and three setting items: symbol, condition and price. Unlike the
 * entity-based converters, the left operand's field is fixed to the price and every condition is
 * always offered. No item change asks for the settings to be rebuilt.
 */
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc.AlertMonitorSettingsConverters.Vanilla
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc.AlertMonitorSettingsConverters;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Adapters;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;


    internal class PriceAlertMonitorSettingsConverter : IAlertMonitorSettingsConverter
    {
        public IList<SettingItem> GetSettings(IExpressionContainer expressionContainer)
        {
            var expressionContainerAdapter = new PriceAlertMonitorAdapter(expressionContainer);

            var settings = new List<SettingItem>();


            // SortIndex values 10, 20 and 30 fix the display order: symbol, then condition, then
            // price.
            settings.Add(new SettingItemSymbol(Constants.SYMBOL_NAME, expressionContainerAdapter.Symbol, 0)
            {
                Text = loc._(Constants.SYMBOL_TEXT, null, Constants.THE_PLUGIN_NAME),
                SortIndex = 10
            });

            // Every condition value is offered, whatever the data type. The item stores the enum
            // as an int, which GetExpressionContainer casts back.
            settings.Add(new SettingItemSelectorLocalized(
                Constants.CONDITION_NAME,
                (int)expressionContainerAdapter.Condition,
                Enum.GetValues<ExpressionOperandCondition>()
                    .Select(x => new SelectItem(loc._(x.GetDescription(), null, Constants.THE_PLUGIN_NAME), (int)x))
                    .ToList()
                    )
            {
                Text = loc._(Constants.CONDITION_TEXT, null, Constants.THE_PLUGIN_NAME),
                SortIndex = 20
            });

            // Step and precision follow the adapter's symbol. A tick size of 0.25 gives step 0.25,
            // with the decimal places CoreMath reports for it. A NaN tick size falls back to step
            // 0.00001 and 5 decimals. The relation names the symbol setting, tying this item to
            // it.
            settings.Add(new SettingItemDouble(
                Constants.VALUE_NAME,
                expressionContainerAdapter.Price)
            {
                Text = loc._(Constants.PRICE_TEXT, null, Constants.THE_PLUGIN_NAME),
                SortIndex = 30,
                Minimum = 0,
                Increment = double.IsNaN(expressionContainerAdapter.Symbol.TickSize)
                    ? 0.00001
                    : expressionContainerAdapter.Symbol.TickSize,
                DecimalPlaces = double.IsNaN(expressionContainerAdapter.Symbol.TickSize)
                    ? 5
                    : CoreMath.GetValuePrecision((decimal)expressionContainerAdapter.Symbol.TickSize),
                Relation = new SymbolDependentProperty([Constants.SYMBOL_NAME])
            });

            return settings;
        }

        public IExpressionContainer GetExpressionContainer(IList<SettingItem> settings)
        {
            // Items are read back by the names used in GetSettings, and the left operand always
            // targets the symbol's price field.
            var symbol = settings.GetValue<Symbol>(Constants.SYMBOL_NAME);
            var condition = (ExpressionOperandCondition)settings.GetValue<int>(Constants.CONDITION_NAME);
            var price = settings.GetValue<double>(Constants.VALUE_NAME);

            var binaryExpression = new AlertMonitorBinaryExpression()
            {
                LeftOperand = new SymbolOperand(symbol, Constants.PRICE_NAME),
                Condition = condition,
                RightOperand = new CustomDoubleOperand(price),
            };

            return new AlertMonitorExpressionContainer(binaryExpression);
        }

        /// <summary>
        /// Always false, because the three items keep the same shape whatever is edited.
        /// </summary>
        public bool IsRepopulateRequired(SettingItem item) => false;
    }
}
