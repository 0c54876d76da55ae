/*
 * JSON model of one trade fill: trade id, size, price, order and product identifiers, side,
 * creation time, commission and settling asset. Size, price and commission are nullable, so a
 * missing or null JSON value stays distinct from zero. Side is not stored; it is parsed from
 * RawSide each time it is read.
 */
using System;
using System.Text.Json.Serialization;

using DeltaVendor.API.Models;

namespace 냶;

internal sealed class DeltaFill
{
    private string _tradeId;

    private double? _size;

    private double? _price;

    private DeltaIdentifier _orderId;

    private DeltaIdentifier _productId;

    /// <summary>
    /// A public field rather than a property. It keeps the side text as received and is the only
    /// input to Side.
    /// </summary>
    [JsonPropertyName("side")]
    public string RawSide;

    private DateTime _time;

    private double? _commission;

    private DeltaIdentifier _settlingAssetId;

    [JsonPropertyName("id")]
    public string TradeId
    {
        get
        {
            return _tradeId;
        }
        set
        {
            _tradeId = value;
        }
    }

    [JsonPropertyName("size")]
    public double? Size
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

    [JsonPropertyName("price")]
    public double? Price
    {
        get
        {
            return _price;
        }
        set
        {
            _price = value;
        }
    }

    [JsonPropertyName("order_id")]
    public DeltaIdentifier OrderId
    {
        get
        {
            return _orderId;
        }
        set
        {
            _orderId = value;
        }
    }

    [JsonPropertyName("product_id")]
    public DeltaIdentifier ProductId
    {
        get
        {
            return _productId;
        }
        set
        {
            _productId = value;
        }
    }

    /// <summary>
    /// Computed through DeltaOrderFieldParser.ToSide on every read, so any change to RawSide
    /// changes the result.
    /// </summary>
    public DeltaSide Side => DeltaOrderFieldParser.ToSide(RawSide);

    /// <summary>
    /// Not nullable, so a fill whose JSON lacks "created_at" keeps the default DateTime value.
    /// </summary>
    [JsonPropertyName("created_at")]
    public DateTime Time
    {
        get
        {
            return _time;
        }
        set
        {
            _time = value;
        }
    }

    [JsonPropertyName("commission")]
    public double? Commission
    {
        get
        {
            return _commission;
        }
        set
        {
            _commission = value;
        }
    }

    [JsonPropertyName("settling_asset_id")]
    public DeltaIdentifier SettlingAssetId
    {
        get
        {
            return _settlingAssetId;
        }
        set
        {
            _settlingAssetId = value;
        }
    }
}
