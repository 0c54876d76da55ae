/*
 * Delegate for a factory that builds an IExpressionOperand from a name, title, description, group,
 * operand type, data type, side and setting parameters.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel.Serializer.Utils;

public delegate IExpressionOperand ExpressionOperandBuilder(
    string name,
    string title,
    string description,
    string group,
    ExpressionOperandType operandType,
    ExpressionOperandDataType dataType,
    ExpressionOperandSide side,
    IList<SettingItem> parameters);
