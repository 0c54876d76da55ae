/*
 * Shared order fields that concrete order models inherit, bound by Newtonsoft.Json to camelCase
 * keys. Status and Visible are virtual so a subclass can bind them to other JSON keys.
 * WooXAlgoOrder does this with algoStatus and visibleQuantity, and its overrides store the values
 * in its own fields, leaving the ones here untouched for that type.
 */
using Newtonsoft.Json;
using WooXVendor.API;
using WooXVendor.Models.Private;
namespace WooXVendor.API.Core
{
  internal abstract class WooXOrderBase
  {
    private string symbol;
    private WooXOrderType? type;
    private WooXSide? side;
    private double? quantity;
    private double? price;
    private WooXPositionSide? positionSide;
    /// <summary>
    /// MarginMode is a plain string, so whatever value the server sends is kept as is, unlike the
    /// enum-typed fields around it.
    /// </summary>
    private string marginMode;
    private WooXOrderStatus? status;
    private double? visible;
    [JsonProperty("symbol")]
    public string Symbol
    {
      get => symbol;
      set => symbol = value;
    }

    [JsonProperty("type")]
    public WooXOrderType? Type
    {
      get => type;
      set => type = value;
    }

    [JsonProperty("side")]
    public WooXSide? Side
    {
      get => side;
      set => side = value;
    }

    [JsonProperty("quantity")]
    public double? Quantity
    {
      get => quantity;
      set => quantity = value;
    }

    [JsonProperty("price")]
    public double? Price
    {
      get => price;
      set => price = value;
    }

    [JsonProperty("positionSide")]
    public WooXPositionSide? PositionSide
    {
      get => positionSide;
      set => positionSide = value;
    }

    [JsonProperty("marginMode")]
    public string MarginMode
    {
      get => marginMode;
      set => marginMode = value;
    }

    [JsonProperty("status")]
    public virtual WooXOrderStatus? Status
    {
      get => status;
      set => status = value;
    }

    [JsonProperty("visible")]
    public virtual double? Visible
    {
      get => visible;
      set => visible = value;
    }
  }
}
