/*
 * Base class for editable values, holding the current value, the last accepted value and behaviour
 * flags.
 */
namespace 난;

using TradingPlatform.PresentationLayer.Plugins.ViewControllers.ExpressionControllers.Models;

internal abstract class ValueItem
{
	public string LastCorrectValue { get; set; }
	public string Value { get; set; }

	public bool IsScrollable { get; set; }
	public bool IsWrittible { get; set; }
}
