/*
 * Adds a right operand and a comparison condition to the single left operand that UnaryExpression
 * carries.
 */
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel.Models
{
    internal class BinaryExpression : UnaryExpression, IBinaryExpression
    {
        public IExpressionOperand RightOperand { get; set; }

        public ExpressionOperandCondition Condition { get; set; }
    }
}
