  /*
   * Limit order request whose constructor stamps the serialized Limit order type into OrderType.
   */
  namespace OandaV20Vendor.OandaAPIWrapper.DataTypes.Communications
  {
      sealed class LimitOrderRequest : OrderRequestWithPrice
      {
          public LimitOrderRequest()
          {
              OrderType = OrderTypeOanda.Limit.SerializeToJson();
          }
      }
  }
