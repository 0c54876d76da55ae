/*
 * Base for alert converters whose condition compares one field of a chosen entity with a typed
 * value. GetSettings unpacks an existing expression container through an adapter into four items:
 * entity selector, field selector, condition and value. GetExpressionContainer reads those items
 * back by name and rebuilds a single binary expression. Subclasses supply the entity name, the
 * selector item, the field list and the left operand. A relation on the field selector rebuilds
 * the field list whenever the chosen entity changes.
 */
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc.AlertMonitorSettingsConverters
{
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.BusinessLayer.Utils;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Adapters;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Misc;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions.Expressions.Operands;
    using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Extensions;


    internal abstract class AdditionalInfoEntityAlertMonitorSettingsConverter<T> : IAlertMonitorSettingsConverter
        where T : class, IAdditionalInfoEntity
    {
        /// <summary>
        /// Setting name under which the entity selector is stored and read back; the field
        /// selector's relation also watches this name.
        /// </summary>
        protected abstract string EntityName { get; }

        protected abstract SettingItem CreateEntitySelectorSettingItem(T entity);

        protected abstract List<SelectItem> CreateEntityFieldSelect(T entity);

        /// <summary>
        /// Called from GetExpressionContainer with the full settings list, so it can read both the
        /// entity and the chosen field by name.
        /// </summary>
        protected abstract IExpressionOperand CreateEntityFieldOperand(IList<SettingItem> settings);

        public IList<SettingItem> GetSettings(IExpressionContainer expressionContainer)
        {
            var expressionContainerAdapter = new AdditionalInfoEntityAlertMonitorAdapter<T>(expressionContainer);
            // Only the first expression of the first list is inspected. Null-conditional access
            // means an empty list leaves leftOperand null instead of throwing.
            var leftOperand = expressionContainer.ExpressionLists.FirstOrDefault()?.Expressions?.FirstOrDefault()?.LeftOperand;
            var expressionModelFactory = new AlertMonitorExpressionModelFactory();

            // With no existing operand, every condition value is offered. Otherwise the list is
            // narrowed to the conditions the factory allows for the operand's data type.
            var availableConditions = leftOperand == null
                ? Enum.GetValues<ExpressionOperandCondition>()
                : expressionModelFactory.GetAvailableConditions(leftOperand.DataType);

            // The field list depends on the entity the adapter currently holds. The same method is
            // passed to the relation below, so the list can be rebuilt later.
            var selectEntityFields = CreateEntityFieldSelect(expressionContainerAdapter.Entity);

            // The runtime type of the stored value picks the editor type. For example, a double
            // 1.5 gives a double editor with 8 decimals and step 0.00000001, and an int gives an
            // integer editor with step 1. Any other type, or null, falls back to a string editor
            // holding its ToString text, and null stays null.
            SettingItem valueSetting = expressionContainerAdapter.Value switch
            {
                double value => new SettingItemDouble(Constants.VALUE_NAME, value)
                {
                    Text = loc._(Constants.VALUE_TEXT, null, Constants.THE_PLUGIN_NAME),
                    Increment = 0.00000001,
                    DecimalPlaces = 8,
                    SortIndex = 30,
                },
                int value => new SettingItemInteger(Constants.VALUE_NAME, value)
                {
                    Text = loc._(Constants.VALUE_TEXT, null, Constants.THE_PLUGIN_NAME),
                    Increment = 1,
                    SortIndex = 30
                },
                string value => new SettingItemString(Constants.VALUE_NAME, value)
                {
                    Text = loc._(Constants.VALUE_TEXT, null, Constants.THE_PLUGIN_NAME),
                    SortIndex = 30
                }
                ,
                DateTime value => new SettingItemDateTime(Constants.VALUE_NAME, value)
                {
                    Text = loc._(Constants.VALUE_TEXT, null, Constants.THE_PLUGIN_NAME),
                    SortIndex = 30
                },
                _ => new SettingItemString(Constants.VALUE_NAME, expressionContainerAdapter.Value?.ToString())
                {
                    Text = loc._(Constants.VALUE_TEXT, null, Constants.THE_PLUGIN_NAME),
                    SortIndex = 30
                }
            };
            // Runs after the editor type has been chosen, so an override can tune that specific
            // editor.
            ConfigureValueSetting(valueSetting);

            // Items are listed in display order. With the subclasses' selector at 10, this matches
            // SortIndex 10, 15, 20 and 30.
            return new List<SettingItem>
            {
                CreateEntitySelectorSettingItem(expressionContainerAdapter.Entity),
                new SettingItemSelectorLocalized(
                    Constants.ENTITY_FIELD_NAME,
                    expressionContainerAdapter.Parameter,
                    selectEntityFields
                    )
                {
                    Text = loc._(Constants.ENTITY_FIELD_TEXT, null, Constants.THE_PLUGIN_NAME),
                    SortIndex = 15,
                    Relation = new SettingItemRelationDictionary<T>(EntityName, CreateEntityFieldSelect)
                },
                new SettingItemSelectorLocalized(
                    Constants.CONDITION_NAME,
                    (int)expressionContainerAdapter.Condition,
                    availableConditions.Select(x => new SelectItem(loc._(x.GetDescription(), null, Constants.THE_PLUGIN_NAME), (int)x)).ToList()
                    )
                {
                    Text = loc._(Constants.CONDITION_TEXT, null, Constants.THE_PLUGIN_NAME),
                    SortIndex = 20
                },
                valueSetting
            };
        }

        public IExpressionContainer GetExpressionContainer(IList<SettingItem> settings)
        {
            // The condition item holds the enum as an int, as set up in GetSettings, so it is cast
            // back here.
            var condition = (ExpressionOperandCondition)settings.GetValue<int>(Constants.CONDITION_NAME);
            // Read as object so that the right operand can follow whatever type the value editor
            // produced.
            var value = settings.GetValue<object>(Constants.VALUE_NAME);

            // The type of the right operand mirrors the value's type: a double 2.0 becomes a
            // CustomDoubleOperand, an int becomes a CustomIntegerOperand, and any other value
            // becomes a string operand from its ToString. Null passes a null string.
            var binaryExpression = new AlertMonitorBinaryExpression()
            {
                LeftOperand = CreateEntityFieldOperand(settings),
                Condition = condition,
                RightOperand = value switch
                {
                    double v => new CustomDoubleOperand(v),
                    int v => new CustomIntegerOperand(v),
                    string v => new CustomStringOperand(v),
                    DateTime v => new CustomDateTimeOperand(v),
                    _ => new CustomStringOperand(value?.ToString()!)
                }
            };
            return new AlertMonitorExpressionContainer(binaryExpression);
        }

        /// <summary>
        /// Only a change to the field selector asks for the settings to be rebuilt; edits to the
        /// entity, condition or value do not.
        /// </summary>
        public bool IsRepopulateRequired(SettingItem item)
        {
            return item.Name == Constants.ENTITY_FIELD_NAME;
        }

        /// <summary>
        /// Empty by default, so the value editor keeps the settings chosen in GetSettings unless a
        /// subclass overrides this.
        /// </summary>
        protected virtual void ConfigureValueSetting(SettingItem valueSetting)
        {
            return;
        }

        /// <summary>
        /// Keeps the field selector in step with the entity selector. It is registered against the
        /// single property name passed in, with an empty value list, and its delegate rebuilds the
        /// field list.
        /// </summary>
        private class SettingItemRelationDictionary<TEntity> : SettingItemRelation
            where TEntity : class, IAdditionalInfoEntity
        {
            private readonly Func<TEntity, List<SelectItem>> createEntityFieldSelect;

            public SettingItemRelationDictionary(string property, Func<TEntity, List<SelectItem>> createEntityFieldSelect) : base(new Dictionary<string, IEnumerable<object>>()
            {
                [property] = Array.Empty<object>()
            })
            {
                this.createEntityFieldSelect = createEntityFieldSelect;
                // UpdateEntityFields becomes the delegate the base relation invokes.
                this.RelationDelegate = UpdateEntityFields;
            }

            /// <summary>
            /// Returns false and leaves the selector untouched in three cases: the changed value is
            /// not an entity of the expected type (null included), the dependent item is not a
            /// localized selector, or no list builder was given. Otherwise it replaces the
            /// selector's items and returns true.
            /// </summary>
            private bool UpdateEntityFields(SettingItemRelationParameters p)
            {
                if (p.ChangedItem.Value is not TEntity entity
                    || p.DependentItem is not SettingItemSelectorLocalized selector)
                {
                    return false;
                }

                if (createEntityFieldSelect == null)
                {
                    return false;
                }

                selector.Items = createEntityFieldSelect(entity);
                return true;
            }
        }
    }
}
