/*
 * Collects the fields of a new order before it is sent. The symbol is fixed at construction, and
 * every other field is nullable, so null means the caller never set it. The static Create methods
 * fill only what each basic order kind needs. Callers set post-only, reduce-only,
 * close-on-trigger, client order id, trail amount and attached take-profit or stop-loss prices
 * afterward through the setters.
 */
using 냶;

namespace 냶;

internal class DeltaPlaceOrderRequest
{
	/// <summary>
	/// Read-only after construction; each factory passes the symbol through the constructor.
	/// </summary>
	private readonly IDeltaSymbol _symbol;

	private double? _limitPrice;

	private double? _size;

	private DeltaSide? _side;

	private DeltaOrderType? _orderType;

	private DeltaStopOrderKind? _stopOrderType;

	private double? _stopPrice;

	private double? _trailAmount;

	/// <summary>
	/// Stays null for orders built by CreateMarket, because that factory sets no time in force.
	/// </summary>
	private DeltaTimeInForce? _timeInForce;

	private bool? _isPostOnly;

	private bool? _closeOnTrigger;

	private bool? _reduceOnly;

	private string _clientOrderId;

	private double? _takeProfitPrice;

	private double? _stopLossPrice;

	internal IDeltaSymbol Symbol => _symbol;

	internal double? LimitPrice
	{
		get
		{
			return _limitPrice;
		}
		set
		{
			_limitPrice = value;
		}
	}

	internal double? Size
	{
		get
		{
			return _size;
		}
		set
		{
			_size = value;
		}
	}

	internal DeltaSide? Side
	{
		get
		{
			return _side;
		}
		set
		{
			_side = value;
		}
	}

	internal DeltaOrderType? OrderType
	{
		get
		{
			return _orderType;
		}
		set
		{
			_orderType = value;
		}
	}

	internal DeltaStopOrderKind? StopOrderType
	{
		get
		{
			return _stopOrderType;
		}
		set
		{
			_stopOrderType = value;
		}
	}

	internal double? StopPrice
	{
		get
		{
			return _stopPrice;
		}
		set
		{
			_stopPrice = value;
		}
	}

	internal double? TrailAmount
	{
		get
		{
			return _trailAmount;
		}
		set
		{
			_trailAmount = value;
		}
	}

	internal DeltaTimeInForce? TimeInForce
	{
		get
		{
			return _timeInForce;
		}
		set
		{
			_timeInForce = value;
		}
	}

	internal bool? IsPostOnly
	{
		get
		{
			return _isPostOnly;
		}
		set
		{
			_isPostOnly = value;
		}
	}

	internal bool? CloseOnTrigger
	{
		get
		{
			return _closeOnTrigger;
		}
		set
		{
			_closeOnTrigger = value;
		}
	}

	internal bool? ReduceOnly
	{
		get
		{
			return _reduceOnly;
		}
		set
		{
			_reduceOnly = value;
		}
	}

	internal string ClientOrderId
	{
		get
		{
			return _clientOrderId;
		}
		set
		{
			_clientOrderId = value;
		}
	}

	internal double? TakeProfitPrice
	{
		get
		{
			return _takeProfitPrice;
		}
		set
		{
			_takeProfitPrice = value;
		}
	}

	internal double? StopLossPrice
	{
		get
		{
			return _stopLossPrice;
		}
		set
		{
			_stopLossPrice = value;
		}
	}

	public DeltaPlaceOrderRequest(IDeltaSymbol symbol)
	{
		_symbol = symbol;
	}

	/// <summary>
	/// Sets only side, size and the market order type, leaving prices, stop kind and time in force
	/// null.
	/// </summary>
	internal static DeltaPlaceOrderRequest CreateMarket(IDeltaSymbol symbol, double size, DeltaSide side)
	{
		return new DeltaPlaceOrderRequest(symbol)
		{
			Side = side,
			Size = size,
			OrderType = DeltaOrderType.MarketOrder
		};
	}

	/// <summary>
	/// Adds the limit price and time in force to the fields a market order sets.
	/// </summary>
	internal static DeltaPlaceOrderRequest CreateLimit(IDeltaSymbol symbol, double size, double limitPrice, DeltaSide side, DeltaTimeInForce timeInForce)
	{
		return new DeltaPlaceOrderRequest(symbol)
		{
			Side = side,
			Size = size,
			OrderType = DeltaOrderType.LimitOrder,
			LimitPrice = limitPrice,
			TimeInForce = timeInForce
		};
	}

	/// <summary>
	/// A stop-market order is a market order with the StopLoss stop kind and a trigger price, and
	/// it has no limit price.
	/// </summary>
	internal static DeltaPlaceOrderRequest CreateStopMarket(IDeltaSymbol symbol, double size, double stopPrice, DeltaSide side, DeltaTimeInForce timeInForce)
	{
		return new DeltaPlaceOrderRequest(symbol)
		{
			Side = side,
			Size = size,
			OrderType = DeltaOrderType.MarketOrder,
			StopOrderType = DeltaStopOrderKind.StopLoss,
			StopPrice = stopPrice,
			TimeInForce = timeInForce
		};
	}

	/// <summary>
	/// A stop-limit order combines the LimitOrder type, the StopLoss stop kind, the trigger price
	/// and the limit price. For example, stop 100 with limit 99 gives StopPrice 100 and LimitPrice
	/// 99.
	/// </summary>
	internal static DeltaPlaceOrderRequest CreateStopLimit(IDeltaSymbol symbol, double size, double stopPrice, double limitPrice, DeltaSide side, DeltaTimeInForce timeInForce)
	{
		return new DeltaPlaceOrderRequest(symbol)
		{
			Side = side,
			Size = size,
			OrderType = DeltaOrderType.LimitOrder,
			StopOrderType = DeltaStopOrderKind.StopLoss,
			StopPrice = stopPrice,
			LimitPrice = limitPrice,
			TimeInForce = timeInForce
		};
	}
}
