/*
 * Derives the exchange-facing identifiers, display name, category, quote currency and
 * position-mode rules of a futures or perpetual contract from its ContractType and coin fields.
 * Type maps the two perpetual contract types to Perpetual, the two futures types to Futures, and
 * anything else, including null, to Unknown. TerminalSymbolId and SymbolName build their strings
 * from Type on first read and cache them in the backing fields, so later changes to Symbol, the
 * coins or ContractType are not reflected. Category throws for any contract type outside the four
 * linear and inverse ones.
 */
#region Using directives

using System;
using System.Text;
using System.Text.Json.Serialization;

using BybitV5API.API.REST;

#endregion
namespace BybitV5API.API.Models;

/// <summary>
/// Represents a Bybit future symbol
/// </summary>
public class BybitFutureSymbol : BybitSymbol
{
	#region Constants
	private const string SWAP_SUFFIX = "SWAP";
	private const string FUTURES_SUFFIX = "FUTURES";
	private const string SWAP_ALIAS_SUFFIX = "Perpetual";
	public const string USDC_SETTLE_COIN = "USDC";
	#endregion

	#region Fields
	private string terminalSymbolId;
	private string symbolName;
	#endregion

	#region Properties
	/// <summary>
	/// Contract type
	/// </summary>
	[JsonPropertyName("contractType")]
	public BybitContractType? ContractType { get; set; }

	/// <summary>
	/// Symbol type
	/// </summary>
	public override BybitSymbolType Type
		=> ContractType switch
		{
			BybitContractType.LinearPerpetual or BybitContractType.InversePerpetual => BybitSymbolType.Perpetual,
			BybitContractType.LinearFutures or BybitContractType.InverseFutures => BybitSymbolType.Futures,
			_ => BybitSymbolType.Unknown,
		};

	/// <summary>
	/// USDC perpetuals are keyed by base coin, others by the full symbol. For example, BaseCoin
	/// "BTC" gives "BTC_SWAP", Symbol "BTCUSDT" gives "BTCUSDT_SWAP", and a futures contract gives
	/// "BTCUSDT_FUTURES". An Unknown type returns Symbol unchanged.
	/// </summary>
	public override string TerminalSymbolId
	{
		get
		{
			if (terminalSymbolId != null)
				return terminalSymbolId;

			var symbolType = Type;
			switch (symbolType)
			{
				case BybitSymbolType.Perpetual:
					StringBuilder sb = new();
					if (IsUSDCPerpetual)
					{
						sb.Append(BaseCoin).Append('_')
							.Append(SWAP_SUFFIX);
					}
					else
					{
						sb.Append(Symbol).Append('_')
							.Append(SWAP_SUFFIX);
					}
					terminalSymbolId = sb.ToString();
					break;
				case BybitSymbolType.Futures:
					terminalSymbolId = new StringBuilder()
					.Append(Symbol)
					.Append('_')
					.Append(FUTURES_SUFFIX)
					.ToString();
					break;
				default:
					terminalSymbolId = Symbol;
					break;
			}
			return terminalSymbolId;
		}
	}

	/// <summary>
	/// Only perpetuals get a composed name: base coin plus the alias suffix for USDC perpetuals, or
	/// base and quote coins plus the suffix for the rest. Futures and unknown types keep the raw
	/// Symbol.
	/// </summary>
	public override string SymbolName
	{
		get
		{
			if (symbolName != null)
				return symbolName;

			if (Type == BybitSymbolType.Perpetual)
			{
				StringBuilder sb = new();
				if (IsUSDCPerpetual)
				{
					sb.Append(BaseCoin)
						.Append(BybitConstants.SPACE)
						.Append(SWAP_ALIAS_SUFFIX);
				}
				else
				{
					sb.Append(BaseCoin).Append(BybitConstants.FORWARD_SLASH)
						.Append(QuoteCoin)
						.Append(BybitConstants.SPACE).Append(SWAP_ALIAS_SUFFIX);
				}
				symbolName = sb.ToString();
			}
			else
			{
				symbolName = Symbol;
			}
			return symbolName;
		}
	}

	/// <summary>
	/// Symbol category
	/// </summary>
	public override BybitCategory Category
		=> ContractType switch
		{
			BybitContractType.InversePerpetual or BybitContractType.InverseFutures => BybitCategory.Inverse,
			BybitContractType.LinearPerpetual or BybitContractType.LinearFutures => BybitCategory.Linear,
			_ => throw new ArgumentException($"Unsupported contract type - {BybitSymbolId} ({ContractType})")
		};

	/// <summary>
	/// Quotes can be subscribed
	/// </summary>
	public override bool IsSupportedRealtimeQuotes => true;

	/// <summary>
	/// Order book can be subscribed
	/// </summary>
	public override bool IsSupportedRealtimeOrderBook => true;

	/// <summary>
	/// Mark price can be subscribed
	/// </summary>
	public override bool IsSupportedRealtimeMarkPrice => true;

	/// <summary>
	/// Default quote currency (quote coin for inverse contracts, settle coin otherwise)
	/// </summary>
	public override string QuoteCurrency
		=> ContractType == BybitContractType.InverseFutures
		|| ContractType == BybitContractType.InversePerpetual
		? QuoteCoin
		: SettleCoin;

	/// <summary>
	/// Contracts whose mode cannot be modified always report OneWay, whatever the base value holds.
	/// </summary>
	public override BybitPositionMode? PositionMode
		=> AllowToModifyPositionMode
		? base.PositionMode : BybitPositionMode.OneWay;

	/// <summary>
	/// Is this symbol a USDC perpetual
	/// </summary>
	public bool IsUSDCPerpetual => ContractType == BybitContractType.LinearPerpetual && IsUSDCContract;

	/// <summary>
	/// Is this symbol a USDC contract
	/// </summary>
	public bool IsUSDCContract => SettleCoin == USDC_SETTLE_COIN;

	public override bool IsInverse
		=> ContractType == BybitContractType.InverseFutures
		|| ContractType == BybitContractType.InversePerpetual;

	public override bool IsLinear
		=> ContractType == BybitContractType.LinearFutures
		|| ContractType == BybitContractType.LinearPerpetual;
	/// <summary>
	/// False for USDC-settled contracts, for LinearFutures and for a null ContractType.
	/// </summary>
	public bool AllowToModifyPositionMode
		=> !IsUSDCContract
		&& (ContractType == BybitContractType.InverseFutures
		|| ContractType == BybitContractType.LinearPerpetual
		|| ContractType == BybitContractType.InversePerpetual);
	#endregion

	public BybitFutureSymbol()
	{
		// Both leverage holders start as fresh instances, so they are non-null from construction.
		CrossLeverage = new();
		IsolatedLeverage = new();
	}
}
