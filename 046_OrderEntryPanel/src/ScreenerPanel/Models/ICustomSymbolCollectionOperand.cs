/*
 * An operand whose value is a sequence of strings, with a parameter name.
 */
using System.Collections.Generic;

namespace ScreenerPanel.Models;

internal interface ICustomSymbolCollectionOperand : ICustomExpressionOperand<IEnumerable<string>>
{
    string ParameterName { get; }
}
