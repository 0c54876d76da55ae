/*
 * Supplies the available expression operands and a connection id.
 */
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins.Abstractions.Expressions;

namespace ScreenerPanel.Models;

internal interface IExpressionDataProvider
{
    IList<IExpressionOperand> AvaliableExpressionOperands { get; }
    string ConnectionId { get; }
}
