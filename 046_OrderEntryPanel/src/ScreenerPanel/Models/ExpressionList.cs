/*
 * Holds one ordered list of expressions, created empty so that callers can add to it directly.
 */
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel.Models
{
    internal class ExpressionList : IExpressionList
    {
        public ExpressionList()
        {
            Expressions = new List<IExpression>();
        }
        public IList<IExpression> Expressions { get; set; }
    }
}
