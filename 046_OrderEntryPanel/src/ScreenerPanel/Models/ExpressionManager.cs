/*
 * Supplies the operand catalogue, connection id and current expression container to the expression
 * factory and editor; the constructor seeds the container with one empty list.
 */
using TradingPlatform.BusinessLayer;
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;
using System.ComponentModel.Design;
using System.Runtime.CompilerServices;
using System.Text.Json;
using ScreenerPanel.Models;

namespace ScreenerPanel.Models
{
    internal sealed class ExpressionManager : IExpressionDataProvider
    {
        public IList<IExpressionOperand> AvaliableExpressionOperands { get; private set; }

        public ExpressionContainer ExpressionContainer { get; set; }

        public string ConnectionId { get; set; }

        public ExpressionManager()
        {
            AvaliableExpressionOperands = new List<IExpressionOperand>();
            ExpressionContainer = new ExpressionContainer();
            ExpressionContainer.ExpressionLists.Add(new ExpressionList());
        }

        /// <summary>
        /// Clears before filling, so repeated calls don't pile up; the two custom operands always
        /// go last, after the given operands, so the factory's first-match lookups find supplied
        /// operands first.
        /// </summary>
        internal void RepopulateAvailableOperands(IList<IExpressionOperand> operands)
        {
            AvaliableExpressionOperands.Clear();
            AvaliableExpressionOperands.AddRange(operands);
            AvaliableExpressionOperands.AddRange(new IExpressionOperand[] 
            {
                new CustomDoubleOperand(),
                new CustomStringOperand()
            });
        }
    }
}
