/*
 * Converts between two screener models: incoming operands, with their parameters, become terminal
 * expression operands through a caller-supplied builder, and a terminal expression container
 * becomes API expression lists. ToTerminalModels first collects one separator group per distinct
 * parameter group name, then converts each parameter and attaches its group. ToMitanoAPIModels
 * walks every list and expression, copying the left operand and, for binary value expressions, the
 * right operand and operator.
 */
using ScreenerDataModelsLibrary.Models.ScreenerOperands;
using ScreenerDataModelsLibrary.Models;
using ScreenerPanel.Serializer.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel.Serializer
{
    class ScreenerConverter
    {
        /// <summary>
        /// Produces one model per input operand, in input order; an operand whose Parameters is
        /// null gets an empty setting list.
        /// </summary>
        public static IList<IExpressionOperand> ToTerminalModels(IList<QScreenerOperand> screenerOperands, ExpressionOperandBuilder expressionOperandBuilder)
        {
            List<IExpressionOperand> models = new List<IExpressionOperand>();

            foreach (var operand in screenerOperands)
            {
                // Rebuilt for each operand, so groups of the same name are never shared between
                // operands.
                Dictionary<string, SettingItemSeparatorGroup> separDictionary = new Dictionary<string, SettingItemSeparatorGroup>();
                List<SettingItem> settingItems = new List<SettingItem>();
                if (operand.Parameters != null)
                {
                    foreach (var param in operand.Parameters)
                    {
                        // Null parameters and null or empty group names are skipped; only the
                        // first parameter of a given group creates its separator.
                        if (!string.IsNullOrEmpty(param?.Group))
                        {
                            if (!separDictionary.ContainsKey(param.Group))
                            {
                                // The match is case-sensitive, so "Main options" gets 0 while
                                // "main options" gets 999; a name containing both "main" and
                                // "General" gets 999 because that check runs first.
                                int index = 0;
                                if (param.Group.Contains("main", StringComparison.InvariantCulture))
                                {
                                    index = 999;
                                }
                                else if (param.Group.Contains("General", StringComparison.InvariantCulture))
                                {
                                    index = 1000;
                                }
                                separDictionary[param.Group] = new SettingItemSeparatorGroup(param.Group, index);
                            }
                        }
                    }
                    // Parameters with an empty group never entered the dictionary, so their
                    // setting items keep no separator group.
                    settingItems = operand.Parameters?.Where(
                        op => op != null).Select(op =>
                        {
                            SettingItem settingItem = op.ToTerminal();
                            if (separDictionary.Count > 0 && op.Group != null && separDictionary.TryGetValue(op.Group, out var group))
                            {
                                settingItem.SeparatorGroup = group;
                            }
                            return settingItem;
                        })
                        .ToList();
                }

                var operandType = operand.OperandType.ToTerminal();
                var valueType = operand.ValueType.ToTerminal();
                var side = operand.Side.ToTerminal();

                models.Add(expressionOperandBuilder.Invoke(operand.Name, operand.Title, operand.Description, operand.Group, operandType, valueType, side, settingItems));
            }
            return models;
        }

        public static IList<QScreenerExpressionList> ToMitanoAPIModels(IExpressionContainer container)
        {
            List<QScreenerExpressionList> expressionLists = new List<QScreenerExpressionList>();
            foreach (var expressionList in container.ExpressionLists)
            {
                List<QScreenerExpression> expressions = new List<QScreenerExpression>();
                foreach(var expression in expressionList.Expressions)
                {
                    QScreenerExpression expressionModel = new QScreenerExpression
                    {
                        LeftOperand = expression.LeftOperand.ToMitanoAPI()
                    };
                    // Any other expression, such as one whose left operand is not a Value, is
                    // exported with only its left operand set.
                    if (expression.LeftOperand.OperandType == ExpressionOperandType.Value && 
                       expression is IBinaryExpression bExpression)
                    {
                        expressionModel.RightOperand = bExpression.RightOperand.ToMitanoAPI();
                        expressionModel.Operator = bExpression.Condition.ToMitanoAPI();
                    }
                    expressions.Add(expressionModel);
                }
                // Lists with no expressions are dropped, so the result can hold fewer lists than
                // the container, e.g. three input lists with one empty yield two.
                if(expressions.Count > 0)
                {
                    expressionLists.Add(new QScreenerExpressionList
                    {
                        Expressions = expressions.ToArray()
                    });
                }
            }
            return expressionLists.ToArray();
        }
    }
}
