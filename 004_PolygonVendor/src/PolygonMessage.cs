/*
 * Turns each incoming JSON stream message into a typed object. PolygonMessage holds the event code
 * read from "ev". PolygonMessageConverter loads the JSON object, reads that code and hands the
 * same object back to the serializer as the matching subclass. Matching narrows first by code
 * length, then by one character, and for longer codes by an exact comparison with a PolygonStrings
 * value. Anything unmatched, and any exception while reading, yields null, so callers must handle
 * a null result.
 */
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Runtime.Serialization;

namespace PolygonVendor
{
    #region Response objects
    [DataContract]
    [KnownType(typeof(PolygonStatusMessage))]
    [KnownType(typeof(PolygonTimedMessage))]
    internal class PolygonMessage
    {
        private string _event;
        [DataMember(Name = "ev")]
        public string Event
        {
            get { return _event; }
            set { _event = value; }
        }
    }

    internal class PolygonMessageConverter : JsonConverter
    {
        public override bool CanWrite
        {
            // The converter only reads, so Json.NET never calls the empty WriteJson below.
            get { return false; }
        }

        public override bool CanConvert(Type objectType)
        {
            // Only the exact base type is claimed. The ToObject calls below pass this same
            // serializer and ask for subclasses, so they bind normally instead of re-entering
            // ReadJson.
            return objectType == typeof(PolygonMessage);
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            try
            {
                JObject jo = JObject.Load(reader);
                var obj = jo[PolygonStrings.EventKey()].Value<string>();
                if (obj != null)
                {
                    // Single-character codes map on the character alone. Two-character codes are
                    // picked by their second character and then confirmed against the full string,
                    // so a two-character code ending in Q that is not PairQuoteEvent falls through
                    // to null.
                    switch (obj.Length)
                    {
                        case 1:
                            switch (obj[0])
                            {
                                case 'C':
                                    return jo.ToObject<PolygonCurrencyQuote>(serializer);
                                case 'Q':
                                    return jo.ToObject<PolygonStockQuote>(serializer);
                                case 'T':
                                    return jo.ToObject<PolygonStockTrade>(serializer);
                            }  
                            break;
                        case 2:
                            switch (obj[1])
                            {
                                case 'Q':
                                    if (obj == PolygonStrings.PairQuoteEvent())
                                        return jo.ToObject<PolygonPairQuote>(serializer);
                                    break;
                                case 'T':
                                    if (obj == PolygonStrings.PairTradeEvent())
                                        return jo.ToObject<PolygonPairTrade>(serializer);
                                    break;
                            }
                            break;
                        case 6:
                            if (obj == PolygonStrings.StatusEvent())
                                return jo.ToObject<PolygonStatusMessage>(serializer);
                            break;
                        case 3:
                            if (obj == PolygonStrings.BookEvent())
                                return jo.ToObject<PolygonPairBook>(serializer);
                            break;
                        default:break;
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is logged and swallowed, and control falls through to return null.
                TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, null, TradingPlatform.BusinessLayer.LoggingLevel.System);
            }
            return null;
        }


        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
        }
    }
    #endregion
}
