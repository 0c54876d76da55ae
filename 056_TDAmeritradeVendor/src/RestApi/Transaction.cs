/*
 * Declares three plain data classes that System.Text.Json fills from one transaction record.
 * Transaction holds the top-level values and refers to one Fees object and one Transactionitem
 * object, and Transactionitem in turn refers to an instrument object. The serializer creates each
 * class through its implicit parameterless constructor and sets only the properties whose keys
 * appear. As a result, absent nested objects stay null, absent dates stay DateTime.MinValue and
 * absent numbers stay 0.
 */
using System;
using System.Text.Json.Serialization;

namespace TDAmeritradeVendor.RestApi;

/// <summary>
/// Structure: "securitiesAccount/transactions/":
/// https://developer.tdameritrade.com/transaction-history/apis/get/accounts/%7BaccountId%7D/transactions-0
/// </summary>
public class Transaction
{
	private string _type;
	private string _subAccount;
	private DateTime _settlementDate;
	private string _orderId;
	private double _netAmount;
	private DateTime _transactionDate;
	private DateTime _orderDate;
	private string _transactionSubType;
	private long _transactionId;
	private bool _cashBalanceEffectFlag;
	private string _description;
	private Fees _fees;
	private Transactionitem _transactionItem;

	[JsonPropertyName("type")]
	public string type
	{
		get { return this._type; }
		set { this._type = value; }
	}

	[JsonPropertyName("subAccount")]
	public string subAccount
	{
		get { return this._subAccount; }
		set { this._subAccount = value; }
	}

	/// <summary>
	/// The pattern given to JsonCustomDateTime names only year, month and day, unlike the two
	/// timestamp properties below, so a change to the payload's settlement date shape must be
	/// mirrored in this string.
	/// </summary>
	[JsonPropertyName("settlementDate")]
	[JsonCustomDateTime("yyyy-MM-dd")]
	public DateTime settlementDate
	{
		get { return this._settlementDate; }
		set { this._settlementDate = value; }
	}

	/// <summary>
	/// orderId is bound as a string while transactionId is a long, so under default number handling
	/// the payload must send the first as a JSON string and the second as a JSON number, or
	/// deserialization throws.
	/// </summary>
	[JsonPropertyName("orderId")]
	public string orderId
	{
		get { return this._orderId; }
		set { this._orderId = value; }
	}

	[JsonPropertyName("netAmount")]
	public double netAmount
	{
		get { return this._netAmount; }
		set { this._netAmount = value; }
	}

	/// <summary>
	/// transactionDate and orderDate share one pattern string that includes an offset part, so a
	/// change to the timestamp format has to be made in both attributes.
	/// </summary>
	[JsonPropertyName("transactionDate")]
	[JsonCustomDateTime("yyyy-MM-ddTHH:mm:sszzzz")]
	public DateTime transactionDate
	{
		get { return this._transactionDate; }
		set { this._transactionDate = value; }
	}

	[JsonPropertyName("orderDate")]
	[JsonCustomDateTime("yyyy-MM-ddTHH:mm:sszzzz")]
	public DateTime orderDate
	{
		get { return this._orderDate; }
		set { this._orderDate = value; }
	}

	[JsonPropertyName("transactionSubType")]
	public string transactionSubType
	{
		get { return this._transactionSubType; }
		set { this._transactionSubType = value; }
	}

	[JsonPropertyName("transactionId")]
	public long transactionId
	{
		get { return this._transactionId; }
		set { this._transactionId = value; }
	}

	[JsonPropertyName("cashBalanceEffectFlag")]
	public bool cashBalanceEffectFlag
	{
		get { return this._cashBalanceEffectFlag; }
		set { this._cashBalanceEffectFlag = value; }
	}

	[JsonPropertyName("description")]
	public string description
	{
		get { return this._description; }
		set { this._description = value; }
	}

	/// <summary>
	/// fees is null when its key is absent or null, so code reading charges from it has to test for
	/// null first.
	/// </summary>
	[JsonPropertyName("fees")]
	public Fees fees
	{
		get { return this._fees; }
		set { this._fees = value; }
	}

	[JsonPropertyName("transactionItem")]
	public Transactionitem transactionItem
	{
		get { return this._transactionItem; }
		set { this._transactionItem = value; }
	}
}

public class Fees
{
	/// <summary>
	/// All eight fee fields are double and default to 0 when their key is absent; nothing here sums
	/// them, so any total charge is computed by the caller.
	/// </summary>
	private double _rFee;
	private double _additionalFee;
	private double _cdscFee;
	private double _regFee;
	private double _otherCharges;
	private double _commission;
	private double _optRegFee;
	private double _secFee;
	[JsonPropertyName("rFee")]
	public double rFee
	{
		get { return this._rFee; }
		set { this._rFee = value; }
	}

	[JsonPropertyName("additionalFee")]
	public double additionalFee
	{
		get { return this._additionalFee; }
		set { this._additionalFee = value; }
	}

	[JsonPropertyName("cdscFee")]
	public double cdscFee
	{
		get { return this._cdscFee; }
		set { this._cdscFee = value; }
	}

	[JsonPropertyName("regFee")]
	public double regFee
	{
		get { return this._regFee; }
		set { this._regFee = value; }
	}

	[JsonPropertyName("otherCharges")]
	public double otherCharges
	{
		get { return this._otherCharges; }
		set { this._otherCharges = value; }
	}

	[JsonPropertyName("commission")]
	public double commission
	{
		get { return this._commission; }
		set { this._commission = value; }
	}

	[JsonPropertyName("optRegFee")]
	public double optRegFee
	{
		get { return this._optRegFee; }
		set { this._optRegFee = value; }
	}

	[JsonPropertyName("secFee")]
	public double secFee
	{
		get { return this._secFee; }
		set { this._secFee = value; }
	}
}

public class Transactionitem
{
	/// <summary>
	/// accountId is a long here, while UserPrincipal.primaryAccountId is a string, so matching a
	/// transaction item to an account needs an explicit conversion.
	/// </summary>
	private long _accountId;
	private double _amount;
	private double _price;
	private double _cost;
	private string _instruction;
	private AmeritradeInstrument _instrument;

	[JsonPropertyName("accountId")]
	public long accountId
	{
		get { return this._accountId; }
		set { this._accountId = value; }
	}

	[JsonPropertyName("amount")]
	public double amount
	{
		get { return this._amount; }
		set { this._amount = value; }
	}

	[JsonPropertyName("price")]
	public double price
	{
		get { return this._price; }
		set { this._price = value; }
	}

	[JsonPropertyName("cost")]
	public double cost
	{
		get { return this._cost; }
		set { this._cost = value; }
	}

	/// <summary>
	/// instruction is kept as free text rather than an enumeration, so comparisons against its
	/// values are ordinary string comparisons.
	/// </summary>
	[JsonPropertyName("instruction")]
	public string instruction
	{
		get { return this._instruction; }
		set { this._instruction = value; }
	}

	/// <summary>
	/// instrument is null when the key is absent or null in the payload.
	/// </summary>
	[JsonPropertyName("instrument")]
	public AmeritradeInstrument instrument
	{
		get { return this._instrument; }
		set { this._instrument = value; }
	}
}
