/*
 * Models one trade from the trade history, read from JSON, and defines identity for it so that
 * sets and dictionaries treat matching trades as one. Two trades are equal when their timestamp
 * and match id match; price, size, side and the other fields play no part. The hash code mixes the
 * same two fields, which keeps it consistent with Equals.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace Bitmex.Api.Models
{
    public class BitmexHistoryTrade : IEquatable<BitmexHistoryTrade>
    {
        [JsonProperty(PropertyName = "timestamp")]
        public DateTime TimeStamp { get; private set; }

        [JsonProperty(PropertyName = "symbol")]
        public String Symbol { get; private set; }

        [JsonProperty(PropertyName = "side")]
        public BitmexSide Side { get; private set; }

        [JsonProperty(PropertyName = "size")]
        public Double Size { get; private set; }

        [JsonProperty(PropertyName = "price")]
        public Double Price { get; private set; }

        [JsonProperty(PropertyName = "tickDirection")]
        public BitmexTickDirection TickDirection { get; private set; }

        [JsonProperty(PropertyName = "trdMatchID")]
        public String Id { get; private set; }

        [JsonProperty(PropertyName = "grossValue")]
        public Double? GrossValue { get; private set; }

        [JsonProperty(PropertyName = "homeNotional")]
        public Double? HomeNotional { get; private set; }

        [JsonProperty(PropertyName = "foreignNotional")]
        public Double? ForeignNotional { get; private set; }

        public override string ToString()
        {
            return $"{this.Id} :: {this.TimeStamp} :: {this.Side} :: {this.Price} :: {this.Size}";
        }

        public override bool Equals(object obj)
        {
            // Any object that is not a trade becomes null here, and the typed overload then
            // returns false.
            return Equals(obj as BitmexHistoryTrade);
        }

        public bool Equals(BitmexHistoryTrade other)
        {
            return other != null &&
                   TimeStamp == other.TimeStamp &&
                   Id == other.Id;
        }

        public override int GetHashCode()
        {
            int hashCode = -1660714789;
            hashCode = hashCode * -1521134295 + TimeStamp.GetHashCode();
            // The default string comparer gives a null id a fixed hash, so a trade without an id
            // still hashes; the multiplications wrap on overflow unless the build enables overflow
            // checking.
            hashCode = hashCode * -1521134295 + EqualityComparer<string>.Default.GetHashCode(Id);
            return hashCode;
        }
    }
}
