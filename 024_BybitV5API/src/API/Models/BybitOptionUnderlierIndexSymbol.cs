#region Using directives

using System.Text.Json.Serialization;

using BybitV5API.API.REST;

#endregion
namespace BybitV5API.API.Models;

/// <summary>
/// Represents an option underlier spot index symbol
/// </summary>
public class BybitOptionUnderlierIndexSymbol : BybitIndexSymbol
{
	/// <summary>
	/// Same as its base index except for description and option support.
	/// </summary>
	public override string Description => "Synth. underlier";
	public override bool HasOptions => true;

	public BybitOptionUnderlierIndexSymbol(BybitFutureSymbol symbol) : base(symbol)
	{
	}
}
