/*
 * Builds the JSON body of an order placement. A derived class passes the symbol to the protected
 * constructor, which also fixes a fresh GUID as the client order id. The derived class then calls
 * one of the 낿 overloads to fill side, type and size, plus the optional price, trigger,
 * time-in-force and display fields. Nullable members left unset stay null, so only the fields an
 * overload touches carry values. The symbol is sent by its SymbolId.
 */
using System;
using Newtonsoft.Json;
using 냬;

namespace 납;

internal class PlaceOrderRequest
{
    private readonly ApiSymbol symbol;

    /// <summary>
    /// Readonly and set once in the constructor, so each request instance keeps a single client id;
    /// resending the same instance reuses it.
    /// </summary>
    private readonly string clientOrderId;

    private string remark;

    private PositionSide side;

    private 냬냨 type;

    private double? size;

    private double? price;

    private 냬냉? timeInForce;

    private double? funds;

    private double? stopPrice;

    private bool? postOnly;

    private bool? isIceberg;

    private bool? isHidden;

    private double? visibleSize;

    [JsonProperty("clientOid")]
    public string UniqueClientOID
    {
        get
        {
            return clientOrderId;
        }
    }

    /// <summary>
    /// Sends only the symbol id, read from the ApiSymbol at serialization time.
    /// </summary>
    [JsonProperty("symbol")]
    internal string SymbolId
    {
        get
        {
            return symbol.SymbolId;
        }
    }

    [JsonProperty("remark")]
    public string Remark
    {
        get
        {
            return remark;
        }
        set
        {
            remark = value;
        }
    }

    [JsonProperty("side")]
    public PositionSide Side
    {
        get
        {
            return side;
        }
        protected set
        {
            side = value;
        }
    }

    [JsonProperty("type")]
    public 냬냨 Type
    {
        get
        {
            return type;
        }
        protected set
        {
            type = value;
        }
    }

    [JsonProperty("size")]
    public double? Size
    {
        get
        {
            return size;
        }
        protected set
        {
            size = value;
        }
    }

    [JsonProperty("price")]
    public double? Price
    {
        get
        {
            return price;
        }
        protected set
        {
            price = value;
        }
    }

    [JsonProperty("timeInForce")]
    public 냬냉? Tif
    {
        get
        {
            return timeInForce;
        }
        protected set
        {
            timeInForce = value;
        }
    }

    [JsonProperty("funds")]
    public double? Funds
    {
        get
        {
            return funds;
        }
        protected set
        {
            funds = value;
        }
    }

    [JsonProperty("stopPrice")]
    public double? StopPrice
    {
        get
        {
            return stopPrice;
        }
        protected set
        {
            stopPrice = value;
        }
    }

    [JsonProperty("postOnly")]
    public bool? PostOnly
    {
        get
        {
            return postOnly;
        }
        protected set
        {
            postOnly = value;
        }
    }

    /// <summary>
    /// Private setter: iceberg, hidden and visible size are set only by the limit overload of 낿.
    /// </summary>
    [JsonProperty("iceberg")]
    public bool? IsIceberg
    {
        get
        {
            return isIceberg;
        }
        private set
        {
            isIceberg = value;
        }
    }

    [JsonProperty("hidden")]
    public bool? IsHidden
    {
        get
        {
            return isHidden;
        }
        private set
        {
            isHidden = value;
        }
    }

    [JsonProperty("visibleSize")]
    public double? VisibleSize
    {
        get
        {
            return visibleSize;
        }
        private set
        {
            visibleSize = value;
        }
    }

    protected PlaceOrderRequest(ApiSymbol symbol)
    {
        this.symbol = symbol;
        // A new random GUID per instance.
        clientOrderId = Guid.NewGuid().ToString();
    }

    /// <summary>
    /// Priceless form: sets side, type 냃냋 and size only, so Price and Tif stay null.
    /// </summary>
    protected void 낿(PositionSide orderSide, double quantity)
    {
        Side = orderSide;
        Type = 냬냨.냃냋;
        Size = quantity;
    }

    /// <summary>
    /// Adds a trigger price on top of the priceless form. For example, (side, 95, 3) gives Type 냃냋,
    /// Size 3 and StopPrice 95.
    /// </summary>
    protected void 낿(PositionSide orderSide, double triggerPrice, double quantity)
    {
        낿(orderSide, quantity);
        StopPrice = triggerPrice;
    }

    /// <summary>
    /// Limit-style form with type 냃낟, a price and a time-in-force.
    /// </summary>
    protected void 낿(PositionSide orderSide, double limitPrice, double quantity, 냬냉 tif, bool isPostOnly, bool isHiddenOrder, double visibleQuantity)
    {
        Side = orderSide;
        Type = 냬냨.냃낟;
        Size = quantity;
        Price = limitPrice;
        Tif = tif;
        if (isPostOnly)
        {
            // Post-only is sent as true only for time-in-force values other than 냃낗 and 냃냕; with
            // those two it is sent as false. When isPostOnly is false, PostOnly is left untouched.
            PostOnly = tif != 냬냉.냃낗 && tif != 냬냉.냃냕;
        }

        if (isHiddenOrder)
        {
            // A positive visible quantity makes an iceberg; anything else makes a fully hidden
            // order. For example, 5 sets IsIceberg and VisibleSize 5, while 0 sets IsHidden and
            // VisibleSize 0.
            if (visibleQuantity > 0)
            {
                IsIceberg = true;
            }
            else
            {
                IsHidden = true;
            }

            VisibleSize = visibleQuantity;
        }
    }

    /// <summary>
    /// Same limit form plus a trigger price, which is applied after the limit fields.
    /// </summary>
    protected void 낿(PositionSide orderSide, double limitPrice, double triggerPrice, double quantity, 냬냉 tif, bool isPostOnly, bool isHiddenOrder, double visibleQuantity)
    {
        낿(orderSide, limitPrice, quantity, tif, isPostOnly, isHiddenOrder, visibleQuantity);
        StopPrice = triggerPrice;
    }
}
