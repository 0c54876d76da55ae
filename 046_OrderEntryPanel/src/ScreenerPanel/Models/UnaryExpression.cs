/*
 * An expression with only a left operand; reading Settings always yields a new empty list, and
 * assignments to it are discarded.
 */
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel.Models
{
    internal class UnaryExpression : IExpression
    {
        public IExpressionOperand LeftOperand { get; set; }

        public IList<SettingItem> Settings
        {
            get => new List<SettingItem>();
            set
            {

            }
        }
    }
}
