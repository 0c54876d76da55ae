/*
 * Creates and copies screener expression models against the operand catalogue of an
 * IExpressionDataProvider. A new condition gets a default left operand and the Higher condition,
 * while a copy is rebuilt by matching operand names against the catalogue and carrying over
 * setting values. The conditions offered to editors depend on a connection rule, and
 * GetMainSettings picks the settings of the main group.
 */
using TradingPlatform.BusinessLayer;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel.Models
{
    internal class ExpressionModelFactory : IExpressionModelFactory
    {
        /// <summary>
        /// Matched as a substring of operand names, so any operand whose name contains this text
        /// counts.
        /// </summary>
        private const string DEFAULT_LEFT_OPERAND_NAME = "SymbolLastPriceOperand";
        // The conditions the screener service takes (those its converter sends); the list was never set, so the
        // editor had none to offer and a connection whose rules forbid 'contains' made this throw.
        private static readonly IEnumerable<ExpressionOperandCondition> availableeOperandConditions = new[]
        {
            ExpressionOperandCondition.Higher, ExpressionOperandCondition.GreaterOrEqual, ExpressionOperandCondition.Less,
            ExpressionOperandCondition.LessOrEqual, ExpressionOperandCondition.CrossAbove, ExpressionOperandCondition.CrossBelow,
            ExpressionOperandCondition.IsTrue, ExpressionOperandCondition.IsFalse
        };

        private readonly IExpressionDataProvider expressionDataProvider;

        public ExpressionModelFactory(IExpressionDataProvider dataProvider)
        {
            expressionDataProvider = dataProvider;
        }

        public IBinaryExpression CreateBinaryExpression()
        {
            var expression = new BinaryExpression();
            // With an empty catalogue, the expression comes back with no operands and the default
            // condition value.
            if (expressionDataProvider.AvaliableExpressionOperands.Count > 0)
            {
                var defaultOperand = expressionDataProvider.AvaliableExpressionOperands
                                                 .FirstOrDefault(o => o.Name.Contains(DEFAULT_LEFT_OPERAND_NAME, StringComparison.InvariantCulture));
                // Fallback when no name matches: the first Number operand not marked right-side,
                // so CustomStringOperand, a right-side String operand, is never chosen here.
                defaultOperand ??= expressionDataProvider.AvaliableExpressionOperands.FirstOrDefault(o => o.DataType == ExpressionOperandDataType.Number && o.OperandSide != ExpressionOperandSide.Right);
                if (defaultOperand != null)
                {
                    expression.LeftOperand = defaultOperand.Clone() as IExpressionOperand;
                    // '>' under the name the converter sends (GreaterThan, the same sign, made every new condition fail the scan)
                    expression.Condition = ExpressionOperandCondition.Higher;
                    // A custom left operand gets a fresh CustomDoubleOperand on the right;
                    // otherwise the right side stays null.
                    if (expression.LeftOperand.OperandType == ExpressionOperandType.Custom)
                    {
                        expression.RightOperand = new CustomDoubleOperand();
                    }
                }
            }

            return expression;
        }

        public IExpressionList CreateExpressionList()
        {
            return new ExpressionList();
        }

        /// <summary>
        /// Rebuilds the container from the catalogue by operand name instead of copying references,
        /// taking values from the source operands' settings. Name and flags are copied, and
        /// expressions whose operands are missing from the catalogue are dropped.
        /// </summary>
        internal IExpressionContainer GetCopy(IExpressionContainer source)
        {
            var result = new ExpressionContainer
            {
                Collapsed = source.Collapsed,
                Enabled = source.Enabled,
                Name = source.Name,
            };
            var avaliableOperands = expressionDataProvider.AvaliableExpressionOperands.ToList();
            foreach (var expressionList in source.ExpressionLists)
            {
                var resultList = CreateExpressionList();

                foreach (var expression in expressionList.Expressions)
                {
                    var resultExpression = CreateBinaryExpression();
                    // Clears any default right operand CreateBinaryExpression set, so a right side
                    // exists only when the source had one.
                    resultExpression.RightOperand = null;
                    // Uses exact string equality; an expression whose left operand has no match is
                    // left out of the copy.
                    var leftOperand = avaliableOperands.FirstOrDefault(o => o.Name.Equals(expression.LeftOperand.Name));
                    if (leftOperand is not null)
                    {
                        resultExpression.LeftOperand = leftOperand.Clone() as IExpressionOperand;
                        resultExpression.LeftOperand.Settings = expression.LeftOperand.Settings.AsEnumerable().Select(si => si.GetCopy()).ToList();


                        // Without a right operand, the copy keeps whatever condition
                        // CreateBinaryExpression set.
                        if (expression is IBinaryExpression binaryExpression && binaryExpression.RightOperand is not null)
                        {
                            resultExpression.Condition = binaryExpression.Condition;

                            leftOperand = avaliableOperands.FirstOrDefault(o => o.Name.Equals(binaryExpression.RightOperand.Name));

                            if (leftOperand is null)
                            {
                                // A right operand that the catalogue lacks drops the whole
                                // expression, because continue skips the Add below.
                                continue;
                            }

                            resultExpression.RightOperand = leftOperand.Clone() as IExpressionOperand;
                            resultExpression.RightOperand.Settings =
                                binaryExpression
                                .RightOperand
                                .Settings
                                .AsEnumerable()
                                .Select(si =>
                                    {
                                        var copy = si.GetCopy();
                                        // Right operand items are copied with Group cleared; left
                                        // operand items keep theirs.
                                        copy.Group = null;
                                        return copy;
                                    }).ToList();
                        }

                        // For BinaryExpression this goes to UnaryExpression's Settings, whose
                        // setter ignores the value.
                        resultExpression.Settings = expression.Settings.AsEnumerable().Select(si => si.GetCopy()).ToList();
                        resultList.Expressions.Add(resultExpression);
                    }
                }

                // A source list whose expressions were all dropped is omitted, so the copy can
                // hold fewer lists, or none.
                if (resultList.Expressions.Count > 0)
                {
                    result.ExpressionLists.Add(resultList);
                }
            }

            return result;
        }

        public IList<SettingItem> GetMainSettings(IExpressionOperand operand)
        {
            if (operand.Settings?.Count > 0)
            {
               // Keeps only items whose separator group text contains "main"; null settings, no
               // settings or no match all give a new empty list.
               var result = operand.Settings.Where(si => si.SeparatorGroup != null && si.SeparatorGroup.Text.Contains("main")).ToList();
                if (result.Count > 0)
                {
                    return result;
                }
            }
            return new List<SettingItem>();
        }

        public IEnumerable<ExpressionOperandCondition> GetAvailableOperandConditions()
        {
            // The base list is static and shared by every factory; Except returns a new lazily
            // evaluated sequence and leaves the base list unchanged.
            var result = availableeOperandConditions;
            // The rules manager is queried only when a connection id is set; with no id, the full
            // list is returned.
            if (!string.IsNullOrEmpty(expressionDataProvider.ConnectionId) &&
                Core.Instance.RulesManager.IsAllowed("Allow 'contains' screener conditions", expressionDataProvider.ConnectionId).Status == TradingOperationStatus.NotAllowed)
            {
                result = result.Except(new[] { ExpressionOperandCondition.Contains, ExpressionOperandCondition.NotContains });
            }
            return result;
        }

        internal ExpressionContainer CreateDefaultExpressionContainer()
        {
            var expressionContainer = new ExpressionContainer();
            var list = CreateExpressionList();
            expressionContainer.ExpressionLists.Add(list);
            return expressionContainer;
        }
    }
}
