/*
 * Spot order model, filled either by JSON binding through the parameterless constructor or by
 * copying a GateIOSpotOrderWebSocketMessage in the second constructor. Create and update times in
 * seconds are kept as raw nullable fields and converted to UTC when read, while the millisecond
 * times are stored as plain longs. The IGateIOPaginatedItem members are fixed mappings: Time reads
 * CreateTime, InstrumentId reads SymbolName, SymbolType is always Spot and AfterId is always null.
 */
using GateIOVendor.API.REST.JsonConverters;
using GateIOVendor.API.REST.Models;
using Newtonsoft.Json;
using System;

namespace GateIOVendor.API.REST.Models
{
    class GateIOSpotOrder : GateIOSpotOrderBase, IGateIOPaginatedItem
    {
        [JsonProperty("id")]
        public string Id { get; set; }
        [JsonProperty("text")]
        public string Text { get; set; }
        [JsonProperty("amend_text")]
        public string Amend_text { get; set; }

        /// <summary>
        /// The raw seconds values stay internal so the websocket constructor can assign updateTime
        /// directly; CreateTime and UpdateTime do the conversion.
        /// </summary>
        [JsonProperty("create_time")]
        internal long? createTime;

        [JsonProperty("update_time")]
        internal long? updateTime;
        [JsonProperty("create_time_ms")]
        public long CreateTimeMS { get; set; }
        [JsonProperty("update_time_ms")]
        public long UpdateTimeMS { get; set; }
        /// <summary>
        /// Status is mapped by JsonGateIOSpotOrderStatusConverter, unlike the other enum properties
        /// here, which carry no converter attribute.
        /// </summary>
        [Newtonsoft.Json.JsonConverter(typeof(JsonGateIOSpotOrderStatusConverter))]
        [JsonProperty("status")]
        public GateIOSpotOrderStatus Status { get; set; }
        [JsonProperty("currency_pair")]
        public string SymbolName { get; set; }
        [JsonProperty("type")]
        public GateIOOrderType OrderType { get; set; }
        [JsonProperty("account")]
        public GateIOAccountType Account { get; set; }
        [JsonProperty("side")]
        public GateIOVendor.API.GateIOSide Side { get; set; }
        [JsonProperty("amount")]
        public double Amount { get; set; }
        [JsonProperty("price")]
        public double? Price { get; set; }
        [JsonProperty("time_in_force")]
        public GateIOOrderTimeInForce TimeInForce { get; set; }
        [JsonProperty("iceberg")]
        public string Iceberg { get; set; }
        [JsonProperty("left")]
        public string Left { get; set; }
        [JsonProperty("filled_amount")]
        public double? FilledAmount { get; set; }
        [JsonProperty("fill_price")]
        public double? FillPrice { get; set; }
        [JsonProperty("filled_total")]
        public double? FilledTotal { get; set; }
        [JsonProperty("avg_deal_price")]
        public double? AvgDealPrice { get; set; }
        [JsonProperty("fee")]
        public string Fee { get; set; }
        [JsonProperty("fee_currency")]
        public string FeeCurrency { get; set; }
        [JsonProperty("point_fee")]
        public string PointFee { get; set; }
        [JsonProperty("gt_fee")]
        public string GtFee { get; set; }
        [JsonProperty("gt_maker_fee")]
        public string GtMakerFee { get; set; }
        [JsonProperty("gt_taker_fee")]
        public string GtTakerFee { get; set; }
        [JsonProperty("gt_discount")]
        public bool GtDiscount { get; set; }
        [JsonProperty("rebated_fee")]
        public string RebatedFee { get; set; }
        [JsonProperty("rebated_fee_currency")]
        public string RebatedFeeCurrency { get; set; }


        [JsonProperty("finish_as")]
        public string FinishAs { get; set; }
        /// <summary>
        /// A null update_time gives default(DateTime); otherwise the value is read as whole Unix
        /// seconds in UTC, so use UpdateTimeMS when sub-second precision matters.
        /// </summary>
        public DateTime UpdateTime
        {
            get
            {
                if (!updateTime.HasValue) return default(DateTime);
                return DateTimeOffset.FromUnixTimeSeconds(updateTime.Value).UtcDateTime;
            }
        }

        public DateTime CreateTime
        {
            get
            {
                if (!createTime.HasValue) return default(DateTime);
                return DateTimeOffset.FromUnixTimeSeconds(createTime.Value).UtcDateTime;
            }
        }

        /// <summary>
        /// AfterId is null for every order and Time takes CreateTime, so paging over these items
        /// sees only second precision. For orders built from websocket messages, it sees
        /// default(DateTime).
        /// </summary>
        public string AfterId => null;
        public DateTime Time => CreateTime;
        public string InstrumentId => SymbolName;
        public API.GateIOInstrumentType SymbolType => API.GateIOInstrumentType.Spot;

        public GateIOSpotOrder()
        {
        }

        /// <summary>
        /// Copies the message field by field. createTime is not assigned, so CreateTime and Time
        /// stay at default(DateTime) while CreateTimeMS holds the creation time. OrderType,
        /// Account, FilledAmount, FillPrice, Iceberg, FinishAs and the GT maker, taker and discount
        /// fields also keep their defaults.
        /// </summary>
        public GateIOSpotOrder(GateIOSpotOrderWebSocketMessage s)
        {
            Id = s.Id;
            Text = s.Text;
            updateTime = s.UpdateTime;
            SymbolName = s.SymbolName;

            // put and update both mean the order is still open. finish maps filled to closed and
            // cancelled to cancelled, and any other finish reason or unlisted event leaves Status
            // at its default value.
            switch (s.Event)
            {
                case API.Websocket.Models.GateIOSpotOrderWebSocketResponseEvent.put:
                    Status = GateIOSpotOrderStatus.open;
                    break;
                case API.Websocket.Models.GateIOSpotOrderWebSocketResponseEvent.update:
                    Status = GateIOSpotOrderStatus.open;
                    break;
                case API.Websocket.Models.GateIOSpotOrderWebSocketResponseEvent.finish:
                    if (s.FinishAs == API.Websocket.Models.GateIOSpotOrderWebSocketResponseFinishAs.filled)
                        Status = GateIOSpotOrderStatus.closed;
                    else if (s.FinishAs == API.Websocket.Models.GateIOSpotOrderWebSocketResponseFinishAs.cancelled)
                        Status = GateIOSpotOrderStatus.cancelled;
                    break;

            }

            Side = s.Side;
            Amount = s.Amount;
            Price = s.Price;
            TimeInForce = s.TimeInForce;
            Left = s.Left;
            FilledTotal = s.FilledTotal;
            AvgDealPrice = s.AVGDealPrice;
            Fee = s.Fee;
            FeeCurrency = s.FeeCurrency;
            PointFee = s.PointFee;
            GtFee = s.GTFee;
            RebatedFee = s.RebatedFee;
            RebatedFeeCurrency = s.RebatedFeeCurrency;
            CreateTimeMS = s.CreateTimeMS;
            UpdateTimeMS = s.UpdateTimeMS;
            Amend_text = s.AmendText;

        }
    }
}
