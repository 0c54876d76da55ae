/*
 * JSON model of an asset. It maps an identifier, a name, a symbol and an integer precision to the
 * fields id, name, symbol and precision.
 */
using System.Text.Json.Serialization;

using DeltaVendor.API.Models;

namespace 냶;

internal class DeltaAsset
{
	private DeltaIdentifier _id;

	private string _name;

	private string _symbol;

	private int _precision;

	[JsonPropertyName("id")]
	public DeltaIdentifier Id
	{
		get
		{
			return _id;
		}
		set
		{
			_id = value;
		}
	}

	[JsonPropertyName("name")]
	public string Name
	{
		get
		{
			return _name;
		}
		set
		{
			_name = value;
		}
	}

	[JsonPropertyName("symbol")]
	public string Symbol
	{
		get
		{
			return _symbol;
		}
		set
		{
			_symbol = value;
		}
	}

	[JsonPropertyName("precision")]
	public int Precision
	{
		get
		{
			return _precision;
		}
		set
		{
			_precision = value;
		}
	}
}
