// Stands in for ScreenerDataModelsLibrary (not served by any registry): the screener operand, parameter and expression
// models, their enums, and the screener requests and messages that 070_DxFeedVendor uses. Plain data, members its
// callers use only.
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using ScreenerDataModelsLibrary.Models.ScreenerOperands;

namespace ScreenerDataModelsLibrary.Enums
{
    public enum QScreenerOperandType { Value, Filter, Function }
    public enum QScreenerOperandValueType { Double, Number, Numeric, Numerical, String, Boolean }
    public enum QScreenerOperandSide { Undefined, Left, Right }
    public enum QScreenerParameterType { Number, Float, Enum, Selector }
    public enum QScreenerExpressionCondition
    {
        Equal, NotEqual, Less, LessOrEqual, Greater, GreaterOrEqual, IsTrue, IsNotTrue,
        IsMoreThan, IsMoreThanOrEqual, IsLessThan, IsLessThanOrEqual
    }
}

namespace ScreenerDataModelsLibrary.Models.ScreenerOperands
{
    using ScreenerDataModelsLibrary.Enums;

    public class QScreenerOperand
    {
        public string Name { get; set; }
        public string Group { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public QScreenerOperandType OperandType { get; set; }
        public QScreenerOperandValueType ValueType { get; set; }
        public QScreenerOperandSide Side { get; set; }
        public QScreenerParameter[] Parameters { get; set; }
    }

    public class QScreenerParameter
    {
        public string Group { get; set; }
        public string Name { get; set; }
        public string Text { get; set; }
        public QScreenerParameterType Type { get; set; }
        public object DefaultValue { get; set; }
    }

    public class QScreenerSelectorItem
    {
        public object Value { get; set; }
        public string DisplayValue { get; set; }
    }

    public class QScreenerSelectorParameter : QScreenerParameter
    {
        public QScreenerSelectorItem[] Variants { get; set; }
    }

    public class QScreenerNumberParameter : QScreenerParameter
    {
        public double Min { get; set; }
        public double Max { get; set; }
        public int DecimalPlaces { get; set; }
        public double Step { get; set; }
    }

    /// <summary>An operand as used in an expression: its name and the chosen parameter values by name.</summary>
    public class QScreenerFilterOperand
    {
        public string Name { get; set; }
        public Dictionary<string, object> Parameters { get; set; } = new();
    }

    public class QScreenerExpression
    {
        public QScreenerFilterOperand LeftOperand { get; set; }
        public QScreenerExpressionCondition Operator { get; set; }
        public QScreenerFilterOperand RightOperand { get; set; }
    }

    public class QScreenerExpressionList
    {
        public List<QScreenerExpression> Expressions { get; set; } = new();
    }
}

namespace ScreenerDataModelsLibrary
{
    public class GetScreenerOperandsRequest : RequestParameters
    {
        public override RequestType Type => RequestType.ExecuteCustom;
    }

    public class GetScreenerFilterRequest : RequestParameters
    {
        public override RequestType Type => RequestType.ExecuteCustom;
        public QScreenerExpressionList[] Expressions { get; set; }
        public int ResultsLimit { get; set; }
        public double Progress { get; set; }
    }

    public class ScreenerOperandsMessage : CustomMessage
    {
        public override int MessageId => 9101;
        public QScreenerOperand[] Operands { get; set; }
    }

    public class ScreenerFiltrationMessageWithOperandValues : CustomMessage
    {
        public override int MessageId => 9102;
        public long RequestID { get; set; }
        public string[] SymbolIDs { get; set; }
        public string[] OperandNames { get; set; }
        public Dictionary<string, IDictionary<string, object>> OperandValuesBySymbolId { get; set; }
        public double Progress { get; set; }
    }
}
