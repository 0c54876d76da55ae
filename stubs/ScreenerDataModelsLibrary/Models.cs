// Stands in for ScreenerDataModelsLibrary (not served by any registry): the screener operand, parameter and expression
// models, their enums, and the screener requests and messages that 070_DxFeedVendor and 046's screener panel use. Plain
// data, members its callers use only.
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;
using ScreenerDataModelsLibrary.Models.ScreenerOperands;

namespace ScreenerDataModelsLibrary.Enums
{
    // The members after the first line of each enum are the ones 046's screener panel names (its operand kinds, sides,
    // parameter kinds and conditions); where 070 sends a kind under another name, the panel's name is joined to it.
    public enum QScreenerOperandType { Value, Filter, Function,
        Condition = Filter, Parameter = Value }
    public enum QScreenerOperandValueType { Double, Number = Double, Numeric, Numerical, String, Boolean,
        Indicator }
    public enum QScreenerOperandSide { Undefined, Left, Right,
        LeftOperand = Left, RightOperand = Right, Both = Undefined }
    public enum QScreenerParameterType { Number, Float, Enum, Selector,
        Period, Boolean, Multiselector, String }
    public enum QScreenerExpressionCondition
    {
        Equal, NotEqual, Less, LessOrEqual, Greater, GreaterOrEqual, IsTrue, IsNotTrue,
        IsMoreThan, IsMoreThanOrEqual, IsLessThan, IsLessThanOrEqual,
        Higher, CrossAbove, CrossBelow, IsFalse
    }

    /// <summary>How a screener service answered a scan (046's panel shows the scan's end by it).</summary>
    public enum ScreenerFiltrationMessageResponceType { Success, Timeout, Failure }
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

    /// <summary>A parameter whose default value has a known type (046 reads period/string, boolean and list defaults).</summary>
    public class QScreenerParameter<T> : QScreenerParameter
    {
        public new T DefaultValue
        {
            get => base.DefaultValue is T value ? value : default;
            set => base.DefaultValue = value;
        }
    }

    public class QScreenerNumberParameter : QScreenerParameter<double>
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
        public QScreenerExpression[] Expressions { get; set; } = Array.Empty<QScreenerExpression>();
    }
}

namespace ScreenerDataModelsLibrary
{
    using ScreenerDataModelsLibrary.Enums;

    public class GetScreenerOperandsRequest : RequestParameters
    {
        public override RequestType Type => RequestType.ExecuteCustom;
    }

    public class GetScreenerFilterRequest : RequestParameters
    {
        public override RequestType Type => RequestType.ExecuteCustom;
        public QScreenerExpressionList[] Expressions { get; set; }
        public int ResultsLimit { get; set; }
        /// <summary>The requester's progress reporter, handed back in the answer (046 reports each symbol it resolves).</summary>
        public IProgress<string> Progress { get; set; }
    }

    public class ScreenerOperandsMessage : CustomMessage
    {
        /// <summary>046's screener listens for the operands under 777 and for scan answers under 778.</summary>
        public override int MessageId => 777;
        public QScreenerOperand[] Operands { get; set; }
    }

    /// <summary>A scan's answer: the request it answers, how it ended and the matching symbols' ids.</summary>
    public class ScreenerFiltrationMessage : CustomMessage
    {
        public override int MessageId => 778;
        public long RequestID { get; set; }
        public ScreenerFiltrationMessageResponceType ResponceType { get; set; }
        public string[] SymbolIDs { get; set; }
        public IProgress<string> Progress { get; set; }
    }

    /// <summary>A scan's answer with the values of the operands for each matching symbol.</summary>
    public class ScreenerFiltrationMessageWithOperandValues : ScreenerFiltrationMessage
    {
        public string[] OperandNames { get; set; }
        public Dictionary<string, IDictionary<string, object>> OperandValuesBySymbolId { get; set; }
    }
}
