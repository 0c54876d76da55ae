/*
 * A plain mutable implementation of Alpaca's ITradeUpdate. Each property reads and writes one
 * backing field, with no checks or conversion, so a trade update can be filled in by hand and
 * handed to code that expects the library's interface.
 */
using Alpaca.Markets;

namespace AlpacaVendor.Internal
{
    internal class TradeUpdateModel : ITradeUpdate
    {
        /// <summary>
        /// The nullable fields start as null, which keeps an unset value distinct from zero. Event
        /// starts at its enum's default value.
        /// </summary>
        private Guid? executionId = default;
        private TradeEvent tradeEvent = default;
        private decimal? price = default;
        /// <summary>
        /// The default! only silences the nullable checker. There is no constructor, so Order stays
        /// null until a caller sets it.
        /// </summary>
        private IOrder order = default!;
        /// <summary>
        /// The decimal and long forms of each quantity are stored separately. Setting one never
        /// updates the other, so a caller that fills both must keep them consistent, for example 5m
        /// and 5.
        /// </summary>
        private decimal? positionQuantity = default;
        private long? positionIntegerQuantity = default;
        private decimal? tradeQuantity = default;
        private long? tradeIntegerQuantity = default;
        /// <summary>
        /// The value is kept exactly as given; nothing here converts it to UTC or checks that it is
        /// UTC.
        /// </summary>
        private DateTime? timestampUtc = default;
        public Guid? ExecutionId
        {
            get
            {
                return executionId;
            }
            set
            {
                executionId = value;
            }
        }
        public TradeEvent Event
        {
            get
            {
                return tradeEvent;
            }
            set
            {
                tradeEvent = value;
            }
        }
        public decimal? Price
        {
            get
            {
                return price;
            }
            set
            {
                price = value;
            }
        }
        public IOrder Order
        {
            get
            {
                return order;
            }
            set
            {
                order = value;
            }
        }
        public decimal? PositionQuantity
        {
            get
            {
                return positionQuantity;
            }
            set
            {
                positionQuantity = value;
            }
        }
        public long? PositionIntegerQuantity
        {
            get
            {
                return positionIntegerQuantity;
            }
            set
            {
                positionIntegerQuantity = value;
            }
        }
        public decimal? TradeQuantity
        {
            get
            {
                return tradeQuantity;
            }
            set
            {
                tradeQuantity = value;
            }
        }
        public long? TradeIntegerQuantity
        {
            get
            {
                return tradeIntegerQuantity;
            }
            set
            {
                tradeIntegerQuantity = value;
            }
        }
        public DateTime? TimestampUtc
        {
            get
            {
                return timestampUtc;
            }
            set
            {
                timestampUtc = value;
            }
        }
    }
}
