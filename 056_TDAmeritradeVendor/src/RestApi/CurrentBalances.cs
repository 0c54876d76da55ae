/*
 * Holds one JSON object of account balance figures as a plain data class that System.Text.Json can
 * fill and write. Each public property is bound to a JSON key of the same spelling through
 * JsonPropertyName and simply reads or writes its private backing field. Deserialization uses the
 * implicit parameterless constructor and then calls the public setter for each key it finds, so
 * any key missing from the payload leaves its field at the default: 0.0 for the numbers and false
 * for isInCall. No property checks, converts or derives a value, so every figure is exactly what
 * the JSON carried.
 */
using System.Text.Json.Serialization;
using TradingPlatform.BusinessLayer;

namespace TDAmeritradeVendor.RestApi;

/// <summary>
/// Structure: "securitiesAccount/currentBalances":
/// https://developer.tdameritrade.com/user-principal/apis/get/userprincipals-0
/// </summary>
public class CurrentBalances
{
	/// <summary>
	/// Thirty-one of the thirty-two backing fields are double and one, _isInCall, is bool. Each
	/// field is touched only by its own property, so renaming a field stays local, and renaming a
	/// property affects only C# callers because the JSON key comes from the attribute.
	/// </summary>
	private double _accruedInterest;
	private double _cashBalance;
	private double _cashReceipts;
	private double _longOptionMarketValue;
	private double _liquidationValue;
	private double _longMarketValue;
	private double _moneyMarketFund;
	private double _savings;
	private double _shortMarketValue;
	private double _pendingDeposits;
	private double _availableFunds;
	private double _availableFundsNonMarginableTrade;
	private double _buyingPower;
	private double _buyingPowerNonMarginableTrade;
	private double _dayTradingBuyingPower;
	private double _dayTradingBuyingPowerCall;
	private double _equity;
	private double _equityPercentage;
	private double _longMarginValue;
	private double _maintenanceCall;
	private double _maintenanceRequirement;
	private double _marginBalance;
	private double _regTCall;
	private double _shortBalance;
	private double _shortMarginValue;
	private double _shortOptionMarketValue;
	private double _sma;
	private double _mutualFundValue;
	private double _bondValue;
	private bool _isInCall;
	private double _stockBuyingPower;
	private double _optionBuyingPower;

	/// <summary>
	/// Every JsonPropertyName here repeats the property's own spelling, which fixes the wire key
	/// even if the serializer options apply a naming policy such as snake case. Changing a key
	/// string breaks binding for that value without an error, since an unmatched JSON key is
	/// skipped by default and the property stays 0.
	/// </summary>
	[JsonPropertyName("accruedInterest")]
	public double accruedInterest
	{
		get { return this._accruedInterest; }
		set { this._accruedInterest = value; }
	}

	[JsonPropertyName("cashBalance")]
	public double cashBalance
	{
		get { return this._cashBalance; }
		set { this._cashBalance = value; }
	}

	[JsonPropertyName("cashReceipts")]
	public double cashReceipts
	{
		get { return this._cashReceipts; }
		set { this._cashReceipts = value; }
	}

	[JsonPropertyName("longOptionMarketValue")]
	public double longOptionMarketValue
	{
		get { return this._longOptionMarketValue; }
		set { this._longOptionMarketValue = value; }
	}

	[JsonPropertyName("liquidationValue")]
	public double liquidationValue
	{
		get { return this._liquidationValue; }
		set { this._liquidationValue = value; }
	}

	[JsonPropertyName("longMarketValue")]
	public double longMarketValue
	{
		get { return this._longMarketValue; }
		set { this._longMarketValue = value; }
	}

	[JsonPropertyName("moneyMarketFund")]
	public double moneyMarketFund
	{
		get { return this._moneyMarketFund; }
		set { this._moneyMarketFund = value; }
	}

	[JsonPropertyName("savings")]
	public double savings
	{
		get { return this._savings; }
		set { this._savings = value; }
	}

	[JsonPropertyName("shortMarketValue")]
	public double shortMarketValue
	{
		get { return this._shortMarketValue; }
		set { this._shortMarketValue = value; }
	}

	[JsonPropertyName("pendingDeposits")]
	public double pendingDeposits
	{
		get { return this._pendingDeposits; }
		set { this._pendingDeposits = value; }
	}

	[JsonPropertyName("availableFunds")]
	public double availableFunds
	{
		get { return this._availableFunds; }
		set { this._availableFunds = value; }
	}

	[JsonPropertyName("availableFundsNonMarginableTrade")]
	public double availableFundsNonMarginableTrade
	{
		get { return this._availableFundsNonMarginableTrade; }
		set { this._availableFundsNonMarginableTrade = value; }
	}

	/// <summary>
	/// Under default number handling, a JSON null or a quoted number for any double property throws
	/// JsonException instead of yielding 0, and the whole balances object then fails to
	/// deserialize.
	/// </summary>
	[JsonPropertyName("buyingPower")]
	public double buyingPower
	{
		get { return this._buyingPower; }
		set { this._buyingPower = value; }
	}

	[JsonPropertyName("buyingPowerNonMarginableTrade")]
	public double buyingPowerNonMarginableTrade
	{
		get { return this._buyingPowerNonMarginableTrade; }
		set { this._buyingPowerNonMarginableTrade = value; }
	}

	[JsonPropertyName("dayTradingBuyingPower")]
	public double dayTradingBuyingPower
	{
		get { return this._dayTradingBuyingPower; }
		set { this._dayTradingBuyingPower = value; }
	}

	[JsonPropertyName("dayTradingBuyingPowerCall")]
	public double dayTradingBuyingPowerCall
	{
		get { return this._dayTradingBuyingPowerCall; }
		set { this._dayTradingBuyingPowerCall = value; }
	}

	[JsonPropertyName("equity")]
	public double equity
	{
		get { return this._equity; }
		set { this._equity = value; }
	}

	[JsonPropertyName("equityPercentage")]
	public double equityPercentage
	{
		get { return this._equityPercentage; }
		set { this._equityPercentage = value; }
	}

	[JsonPropertyName("longMarginValue")]
	public double longMarginValue
	{
		get { return this._longMarginValue; }
		set { this._longMarginValue = value; }
	}

	[JsonPropertyName("maintenanceCall")]
	public double maintenanceCall
	{
		get { return this._maintenanceCall; }
		set { this._maintenanceCall = value; }
	}

	[JsonPropertyName("maintenanceRequirement")]
	public double maintenanceRequirement
	{
		get { return this._maintenanceRequirement; }
		set { this._maintenanceRequirement = value; }
	}

	[JsonPropertyName("marginBalance")]
	public double marginBalance
	{
		get { return this._marginBalance; }
		set { this._marginBalance = value; }
	}

	[JsonPropertyName("regTCall")]
	public double regTCall
	{
		get { return this._regTCall; }
		set { this._regTCall = value; }
	}

	[JsonPropertyName("shortBalance")]
	public double shortBalance
	{
		get { return this._shortBalance; }
		set { this._shortBalance = value; }
	}

	[JsonPropertyName("shortMarginValue")]
	public double shortMarginValue
	{
		get { return this._shortMarginValue; }
		set { this._shortMarginValue = value; }
	}

	[JsonPropertyName("shortOptionMarketValue")]
	public double shortOptionMarketValue
	{
		get { return this._shortOptionMarketValue; }
		set { this._shortOptionMarketValue = value; }
	}

	/// <summary>
	/// The key sma is matched verbatim in lower case, and default matching is case-sensitive, so a
	/// payload with different casing binds only if the serializer options enable case-insensitive
	/// matching.
	/// </summary>
	[JsonPropertyName("sma")]
	public double sma
	{
		get { return this._sma; }
		set { this._sma = value; }
	}

	[JsonPropertyName("mutualFundValue")]
	public double mutualFundValue
	{
		get { return this._mutualFundValue; }
		set { this._mutualFundValue = value; }
	}

	[JsonPropertyName("bondValue")]
	public double bondValue
	{
		get { return this._bondValue; }
		set { this._bondValue = value; }
	}

	/// <summary>
	/// The payload must send true or false here, because a null or a 0/1 number throws under
	/// default options. An absent key leaves false, so false cannot tell "not in call" apart from
	/// "not reported".
	/// </summary>
	[JsonPropertyName("isInCall")]
	public bool isInCall
	{
		get { return this._isInCall; }
		set { this._isInCall = value; }
	}

	[JsonPropertyName("stockBuyingPower")]
	public double stockBuyingPower
	{
		get { return this._stockBuyingPower; }
		set { this._stockBuyingPower = value; }
	}

	/// <summary>
	/// stockBuyingPower, optionBuyingPower and buyingPower are independent keys, and nothing in
	/// this class relates or reconciles them.
	/// </summary>
	[JsonPropertyName("optionBuyingPower")]
	public double optionBuyingPower
	{
		get { return this._optionBuyingPower; }
		set { this._optionBuyingPower = value; }
	}
}
