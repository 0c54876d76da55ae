using ScreenerDataModelsLibrary.Enums;
using ScreenerDataModelsLibrary.Models.ScreenerOperands;
using ScreenerPanel.Serializer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace Panels.Tests;

public class ScreenerOperandKindsTests
{
    /// <summary>Mended: 070's dxFeed screener sends its value operands as Value/Double/Undefined and its filters as
    /// Filter (the stub's names of its generation), which the panel's converter read only as Parameter/Number/Both and
    /// Condition: any such operand failed the whole operand list.</summary>
    [Fact]
    public void The_dxFeed_screeners_operand_kinds_convert()
    {
        var operands = new[]
        {
            new QScreenerOperand { Name = "LastPrice", OperandType = QScreenerOperandType.Value, ValueType = QScreenerOperandValueType.Double, Side = QScreenerOperandSide.Undefined },
            new QScreenerOperand { Name = "Halted", OperandType = QScreenerOperandType.Filter, ValueType = QScreenerOperandValueType.Boolean, Side = QScreenerOperandSide.Left }
        };

        var models = ScreenerConverter.ToTerminalModels(operands, (n, t, d, g, type, data, side, p) => new ScreenerPanel.Models.ExpressionOperand
            { Name = n, OperandType = type, DataType = data, OperandSide = side });

        Assert.Equal((ExpressionOperandType.Value, ExpressionOperandDataType.Number, ExpressionOperandSide.Both), (models[0].OperandType, models[0].DataType, models[0].OperandSide));
        Assert.Equal((ExpressionOperandType.Condition, ExpressionOperandSide.Left), (models[1].OperandType, models[1].OperandSide));
    }
}
