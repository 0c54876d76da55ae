/*
 * Converts between screener-service models and terminal expression types in both directions, and
 * flattens an expression container to and from a tree of setting items for saving. The
 * Api-to-Terminal methods map service enums and parameter descriptions onto terminal operand types
 * and editable setting items, and throw ArgumentException for anything they do not map.
 * ToSettingItems and ToExpressionContainer share one key layout: Name, Collapsed and Enabled, then
 * ExpressionList_i groups of Expression_j groups. A key renamed in one must be renamed in the
 * other. The Terminal-to-Api methods turn operands and conditions into the service's filter
 * request form and turn a scan response into a panel status.
 */
using ScreenerDataModelsLibrary.Enums;
using ScreenerPanel.Enums;
using ScreenerPanel.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Indicators;

namespace ScreenerPanel.Serializer.Utils
{
    internal static class Extensions
    {
        #region Expression services Api to Terminal

        /// <summary>
        /// Maps the service's operand role onto the terminal's. Only Condition and Parameter are
        /// handled, and any other value throws ArgumentException.
        /// </summary>
        public static ExpressionOperandType ToTerminal(this QScreenerOperandType type)
        {
            return type switch
            {
                QScreenerOperandType.Condition => ExpressionOperandType.Condition,
                QScreenerOperandType.Parameter => ExpressionOperandType.Parameter,
                _ => throw new ArgumentException($"Unsuppored operand type - ({type})"),
            };
        }

        /// <summary>
        /// Maps the service's value kind one-to-one onto the terminal data type for Indicator,
        /// Number, Boolean and String. Any other value throws.
        /// </summary>
        public static ExpressionOperandDataType ToTerminal(this QScreenerOperandValueType type)
        {
            return type switch
            {
                QScreenerOperandValueType.Indicator => ExpressionOperandDataType.Indicator,
                QScreenerOperandValueType.Number => ExpressionOperandDataType.Number,
                QScreenerOperandValueType.Boolean => ExpressionOperandDataType.Boolean,
                QScreenerOperandValueType.String => ExpressionOperandDataType.String,
                _ => throw new ArgumentException($"Unsuppored operand data type - ({type})"),
            };
        }

        /// <summary>
        /// Maps the service's side names LeftOperand, RightOperand and Both onto the terminal's
        /// Left, Right and Both. Any other value throws.
        /// </summary>
        public static ExpressionOperandSide ToTerminal(this QScreenerOperandSide side)
        {
            return side switch
            {
                QScreenerOperandSide.LeftOperand => ExpressionOperandSide.Left,
                QScreenerOperandSide.RightOperand => ExpressionOperandSide.Right,
                QScreenerOperandSide.Both => ExpressionOperandSide.Both,
                _ => throw new ArgumentException($"Unsuppored operand side - ({side})"),
            };
        }

        /// <summary>
        /// Builds the editor item for one service parameter from its declared Type, but only when
        /// the parameter's runtime class matches that type. A mismatch, an unhandled Type or a
        /// period string that Period.TryParse rejects leaves the item null and ends in the
        /// ArgumentException below. Every item that is built gets the parameter's Text as its
        /// display text.
        /// </summary>
        public static SettingItem ToTerminal(this ScreenerDataModelsLibrary.Models.ScreenerOperands.QScreenerParameter parameter)
        {
            SettingItem? newSettingItem = null;
            switch (parameter.Type)
            {
                case QScreenerParameterType.Number:
                    if (parameter is ScreenerDataModelsLibrary.Models.ScreenerOperands.QScreenerNumberParameter numberParameter)
                    {
                        // Zero decimal places selects an integer editor, so a parameter with
                        // DefaultValue 14, Min 1, Max 200 and Step 1 becomes an integer item. Any
                        // other DecimalPlaces keeps the values as doubles.
                        if (numberParameter.DecimalPlaces == 0)
                        {
                            // The (int) casts truncate toward zero, so a Min of 2.9 arrives as 2.
                            var settingItemInteger = new SettingItemInteger(parameter.Name, (int)numberParameter.DefaultValue)
                            {
                                Minimum = (int)numberParameter.Min,
                                Maximum = (int)numberParameter.Max,
                                Increment = (int)numberParameter.Step
                            };
                            newSettingItem = settingItemInteger;
                        }
                        else
                        {
                            // The double item keeps the parameter's DecimalPlaces, so a value of 2
                            // shows numbers such as 1.25.
                            var settingItemDouble = new SettingItemDouble(parameter.Name, numberParameter.DefaultValue)
                            {
                                Minimum = numberParameter.Min,
                                Maximum = numberParameter.Max,
                                DecimalPlaces = numberParameter.DecimalPlaces,
                                Increment = numberParameter.Step
                            };
                            newSettingItem = settingItemDouble;
                        }
                    }
                    break;
                case QScreenerParameterType.Selector:
                    if (parameter is ScreenerDataModelsLibrary.Models.ScreenerOperands.QScreenerSelectorParameter selectorParameter)
                    {
                        // Each variant becomes a select item pairing its display text with its raw
                        // value, in the service's order.
                        var selectItems = selectorParameter.Variants.Select(v => new SelectItem(v.DisplayValue, v.Value)).ToList();
                        // The default is found by comparing raw values with Equals. If no variant
                        // matches, selectedItem is null.
                        var selectedItem = selectItems.FirstOrDefault(i => i.Value.Equals(selectorParameter.DefaultValue));
                        newSettingItem = new SettingItemSelectorLocalized(parameter.Name, selectedItem, selectItems);
                    }
                    break;
                case QScreenerParameterType.Period:
                    if (parameter is ScreenerDataModelsLibrary.Models.ScreenerOperands.QScreenerParameter<string> periodParameter &&
                        Period.TryParse(periodParameter.DefaultValue, out var period))
                    {
                        newSettingItem = new SettingItemPeriod(parameter.Name, period)
                        {
                            ExcludedPeriods = new BasePeriod[] { BasePeriod.Hours2 }
                        };
                    }
                    break;
                case QScreenerParameterType.Boolean:
                    if (parameter is ScreenerDataModelsLibrary.Models.ScreenerOperands.QScreenerParameter<bool> boolParameter)
                    {
                        newSettingItem = new SettingItemBoolean(parameter.Name, boolParameter.DefaultValue);
                    }
                    break;
                case QScreenerParameterType.Multiselector:
                    if (parameter is ScreenerDataModelsLibrary.Models.ScreenerOperands.QScreenerParameter<string[]> multiselector)
                    {
                        // The array of defaults serves as the list of options, and its first
                        // element is the initial selection. With an empty array, FirstOrDefault
                        // gives null.
                        newSettingItem = new SettingItemSelector(parameter.Name, multiselector.DefaultValue.FirstOrDefault(), multiselector.DefaultValue);
                    }
                    break;
                case QScreenerParameterType.String:
                    if (parameter is ScreenerDataModelsLibrary.Models.ScreenerOperands.QScreenerParameter<string> stringParameter)
                    {
                        newSettingItem = new SettingItemString(parameter.Name, stringParameter.DefaultValue);
                    }
                    break;
            }
            if (newSettingItem == null)
            {
                throw new ArgumentException($"Unsuppored operand parameter - ({parameter.Type})");
            }
            newSettingItem.Text = parameter.Text;
            return newSettingItem;
        }

        #endregion Expression services Api to Terminal

        #region Serialization

        /// <summary>
        /// Writes the container's flags first, then one ExpressionList_i group per list holding one
        /// Expression_j group per expression, where i and j are positions. For example, the second
        /// expression of the first list is saved as Expression_1 inside ExpressionList_0.
        /// ToExpressionContainer reads this same layout back.
        /// </summary>
        internal static IList<SettingItem> ToSettingItems(this IExpressionContainer expressionContainer)
        {
            // The three flag items come first, and ToExpressionContainer looks them up by exact
            // name.
            List<SettingItem> settingItems = new()
            {
                new SettingItemString("Name", expressionContainer.Name),
                new SettingItemBoolean("Collapsed", expressionContainer.Collapsed),
                new SettingItemBoolean("Enabled", expressionContainer.Enabled)
            };
            for (int i = 0; i < expressionContainer.ExpressionLists.Count; i++)
            {
                IExpressionList expressionList = expressionContainer.ExpressionLists[i];
                List<SettingItem> expressionItems = new();

                for (int j = 0; j < expressionList.Expressions.Count; j++)
                {
                    IExpression expression = expressionList.Expressions[j];
                    // Every expression stores its left operand as a name plus a group of its
                    // settings, each passed through GetCopy. When Settings is null, the settings
                    // group is given null instead of a list.
                    List<SettingItem> expressionSettings = new()
                    {
                        new SettingItemGroup("LeftOperand", new List<SettingItem>()
                        {
                            new SettingItemString("LeftOperandName", expression.LeftOperand.Name),
                            new SettingItemGroup("LeftOperandSettings", expression.LeftOperand.Settings?.Select(si => si.GetCopy()).ToList())
                        }),
                    };
                    // Condition and the right operand are written only for a binary expression
                    // that has a right operand, so any other expression is saved without a
                    // Condition item. The condition is stored as its integer enum value.
                    if (expression is IBinaryExpression binaryExpression && binaryExpression.RightOperand != null)
                    {
                        expressionSettings.Add(new SettingItemInteger("Condition", (int)binaryExpression.Condition));
                        expressionSettings.Add(new SettingItemGroup("RightOperand", new List<SettingItem>()
                        {
                            new SettingItemString("RightOperandName", binaryExpression.RightOperand.Name),
                            new SettingItemGroup("RightOperandSettings", binaryExpression.RightOperand.Settings?.Select(si => si.GetCopy()).ToList())
                        }));
                    }

                    expressionItems.Add(new SettingItemGroup($"Expression_{j}", expressionSettings));
                }
                settingItems.Add(new SettingItemGroup($"ExpressionList_{i}", expressionItems));

            }
            return settingItems;
        }

        /// <summary>
        /// Rebuilds a container from the layout that ToSettingItems writes, matching keys by name.
        /// Flag keys must match exactly, while list and expression groups are recognized by a name
        /// containing their prefix. Items with unknown names or unexpected value types are skipped.
        /// Lists and expressions are added in the order they are met.
        /// </summary>
        internal static global::ScreenerPanel.Models.ExpressionContainer ToExpressionContainer(this IList<SettingItem> settingItems)
        {
            var container = new global::ScreenerPanel.Models.ExpressionContainer();
            foreach (var item in settingItems)
            {
                // Name tolerates a null value through ?., unlike the bool flags that follow.
                if (item.Name.Equals("Name"))
                {
                    container.Name = item.Value?.ToString();
                }
                else if (item.Name.Equals("Collapsed"))
                {
                    // Collapsed and Enabled are unboxed as bool, so a non-bool value under these
                    // names throws InvalidCastException, and a null value throws
                    // NullReferenceException.
                    container.Collapsed = (bool)item.Value;
                }
                else if (item.Name.Equals("Enabled"))
                {
                    container.Enabled = (bool)item.Value;
                }
                else if (item.Name.Contains("ExpressionList_"))
                {
                    if (item is SettingItemGroup expressionListGroup)
                    {
                        if (expressionListGroup.Value is IList<SettingItem> expressionList)
                        {
                            var expressions = new global::ScreenerPanel.Models.ExpressionList();
                            foreach (var expression in expressionList)
                            {
                                if (expression.Name.Contains("Expression_"))
                                {
                                    if (expression is SettingItemGroup settingItemGroup)
                                    {
                                        if (settingItemGroup.Value is IList<SettingItem> expr)
                                        {
                                            // Every Expression_ group becomes a BinaryExpression,
                                            // including groups saved without a right operand. For
                                            // those, RightOperand and Condition are never assigned
                                            // here.
                                            var binaryExpression = new global::ScreenerPanel.Models.BinaryExpression();
                                            foreach (var exrpItem in expr)
                                            {
                                                if (exrpItem.Name.Equals("Condition"))
                                                {
                                                    // Condition was saved as an int, so it is unboxed to
                                                    // int before the cast back to the enum.
                                                    binaryExpression.Condition = (ExpressionOperandCondition)(int)exrpItem.Value;
                                                }
                                                if (exrpItem.Name.Equals("LeftOperand"))
                                                {
                                                    if (exrpItem.Value is IList<SettingItem> leftItems)
                                                    {
                                                        // Operands come back as plain ExpressionOperand
                                                        // objects carrying only Name and Settings, not as
                                                        // the operand classes they were saved from.
                                                        var leftOperand = new global::ScreenerPanel.Models.ExpressionOperand();
                                                        foreach (var leftItem in leftItems)
                                                        {
                                                            if (leftItem.Name.Equals("LeftOperandName"))
                                                            {
                                                                leftOperand.Name = leftItem.Value.ToString();
                                                            }
                                                            else
                                                            if (leftItem.Name.Equals("LeftOperandSettings"))
                                                            {
                                                                if (leftItem.Value is IList<SettingItem> lvalues)
                                                                {
                                                                    // The saved list is assigned as it is, so the
                                                                    // operand holds the very setting items of the input
                                                                    // tree.
                                                                    leftOperand.Settings = lvalues;
                                                                }
                                                            }
                                                        }
                                                        binaryExpression.LeftOperand = leftOperand;
                                                    }
                                                }
                                                if (exrpItem.Name.Equals("RightOperand"))
                                                {
                                                    if (exrpItem.Value is IList<SettingItem> rightItems)
                                                    {
                                                        var rightOperand = new global::ScreenerPanel.Models.ExpressionOperand();
                                                        foreach (var rightItem in rightItems)
                                                        {
                                                            if (rightItem.Name.Equals("RightOperandName"))
                                                            {
                                                                rightOperand.Name = rightItem.Value.ToString();
                                                            }
                                                            else
                                                            if (rightItem.Name.Equals("RightOperandSettings"))
                                                            {
                                                                if (rightItem.Value is IList<SettingItem> rvalues)
                                                                {
                                                                    rightOperand.Settings = rvalues;
                                                                }
                                                            }
                                                        }
                                                        binaryExpression.RightOperand = rightOperand;
                                                    }
                                                }
                                            }
                                            // Expressions are appended in the order their groups
                                            // appear in the saved list.
                                            expressions.Expressions.Add(binaryExpression);
                                        }
                                    }
                                }
                            }
                            // A list group is added even when it yielded no expressions, which
                            // keeps list positions in step with the saved ones.
                            container.ExpressionLists.Add(expressions);
                        }
                    }
                }
            }
            return container;
        }
        #endregion Serialization

        #region Terminal to Expression services Api

        /// <summary>
        /// Builds the service filter operand. A symbol collection operand sends its single Value
        /// under its own ParameterName. Any other operand sends each setting as a name-to-string
        /// entry, and when two settings share a name the later one wins.
        /// </summary>
        public static ScreenerDataModelsLibrary.Models.ScreenerOperands.QScreenerFilterOperand ToMitanoAPI(this IExpressionOperand operand)
        {
            var apiOperand = new ScreenerDataModelsLibrary.Models.ScreenerOperands.QScreenerFilterOperand
            {
                Name = operand.Name,
                Parameters = new Dictionary<string, object>()
            };

            if (operand is ICustomSymbolCollectionOperand symbolCollectionOperand)
            {
                apiOperand.Parameters[symbolCollectionOperand.ParameterName] = symbolCollectionOperand.Value;
            }
            else
            {
                var settings = operand.Settings;
                foreach (var setting in settings)
                {
                    string value = string.Empty;
                    // A null setting value is sent as an empty string. Select items send their raw
                    // Value, not their display text.
                    if (setting != null && setting.Value != null)
                    {
                        if (setting.Value is SelectItem selectItem)
                        {
                            value = selectItem.Value.ToString();
                        }
                        else if (setting.Value is double money)
                        {
                            // Doubles use the invariant culture, so 0.5 is always written as "0.5"
                            // whatever decimal separator the user's locale uses.
                            value = money.ToString(CultureInfo.InvariantCulture);
                        }
                        else
                        {
                            value = setting.Value.ToString();
                        }
                    }

                    // Setting names become the parameter keys the service receives, so renaming a
                    // setting changes the request.
                    apiOperand.Parameters[setting.Name] = value;
                }
            }

            return apiOperand;
        }

        /// <summary>
        /// Maps terminal comparison conditions to the service's conditions of the same name, except
        /// Higher, which becomes Greater. Any condition not listed throws ArgumentException.
        /// </summary>
        public static QScreenerExpressionCondition ToMitanoAPI(this ExpressionOperandCondition condition)
        {
            return condition switch
            {
                ExpressionOperandCondition.Less => QScreenerExpressionCondition.Less,
                ExpressionOperandCondition.Higher => QScreenerExpressionCondition.Greater,
                ExpressionOperandCondition.GreaterOrEqual => QScreenerExpressionCondition.GreaterOrEqual,
                ExpressionOperandCondition.LessOrEqual => QScreenerExpressionCondition.LessOrEqual,
                ExpressionOperandCondition.CrossAbove => QScreenerExpressionCondition.CrossAbove,
                ExpressionOperandCondition.CrossBelow => QScreenerExpressionCondition.CrossBelow,
                ExpressionOperandCondition.IsTrue => QScreenerExpressionCondition.IsTrue,
                ExpressionOperandCondition.IsFalse => QScreenerExpressionCondition.IsFalse,
                _ => throw new ArgumentException($"Unsuppored operand condition - ({condition})"),
            };
        }

        /// <summary>
        /// Maps the service's filtration outcome to the terminal response type, with Timeout
        /// becoming TimeOut. Any other value throws.
        /// </summary>
        public static RunScanResponceType ToTerminal(this ScreenerFiltrationMessageResponceType type)
        {
            return type switch
            {
                ScreenerFiltrationMessageResponceType.Success => RunScanResponceType.Success,
                ScreenerFiltrationMessageResponceType.Timeout => RunScanResponceType.TimeOut,
                ScreenerFiltrationMessageResponceType.Failure => RunScanResponceType.Failure,
                _ => throw new ArgumentException($"Unsuppored filtration responce type - ({type})"),
            };
        }

        /// <summary>
        /// Turns a scan response into the panel status. A successful scan with at least one symbol
        /// is Ready, and one with zero symbols is Empty. TimeOut maps to TimeOut and Failure to
        /// Error, and any other type also yields Ready.
        /// </summary>
        public static ScreenerRunScanStatus ToRunScanStatus(this RunScanResponce responce)
        {
            return responce.Type switch
            {
                RunScanResponceType.Success => responce.Symbols.Count > 0 ? ScreenerRunScanStatus.Ready : ScreenerRunScanStatus.Empty,
                RunScanResponceType.TimeOut => ScreenerRunScanStatus.TimeOut,
                RunScanResponceType.Failure => ScreenerRunScanStatus.Error,
                _ => ScreenerRunScanStatus.Ready,
            };
        }

        #endregion Terminal to Expression services Api
    }
}
