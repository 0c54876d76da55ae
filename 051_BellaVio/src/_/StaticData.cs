/*
 * Holds the constants the connector shares: the broker and client identity, API and WebSocket host
 * names with port 443, a request timeout, a maximum message size and the keys for its settings.
 * The group name constants each start with a "#" and a number. GroupedFields maps four group keys
 * to the field names listed under each group.
 */
using System.Collections.Generic;

using TradingPlatform.BusinessLayer;

// Implements some static data.
namespace 낒 {
    /// <summary>
    /// Offers some static data.
    /// </summary>
    internal static class StaticData
    {
        internal const string BrokerName = "Zalvimex Futures";
        internal const string DefaultPositionGroup = "1";
        /// <summary>
        /// These are keys for looking up the stored user name and password settings, not the
        /// credentials themselves.
        /// </summary>
        internal const string UserNameKey = "UserName";
        internal const string PasswordKey = "Password";
        internal const string SetQuoteSpeedKey = "SetQuoteSpeed";
        internal const string MaxUpdatesPerSecondKey = "MaxUpdatesPerSecond";
        /// <summary>
        /// Used when no value is configured under MaxUpdatesPerSecondKey.
        /// </summary>
        internal const int DefaultMaxUpdatesPerSecond = 3;
        internal const string ClientBrand = "ZALVIMEX";
        internal const string ClientSecret = "<CLIENT_SECRET>";
        internal const string ApiHost = @"xapi.valratec.example";
        internal const string WebSocketHost = @"wss.valratec.example";
        internal const int Port = 443;
        internal const int RequestTimeout = 5000;
        /// <summary>
        /// Used as the upper limit on message size.
        /// </summary>
        internal const int MaxMessageSize = 500000;
        internal const string GeneralGroup = "#10.General";
        internal const string AccountActivityGroup = "#40.Account activity";
        internal const string InfoGroup = "#80.Info";
        internal const string MarginGroup = "#90.Margin";
        internal const string MarginOGroup = "#92.Margin O";
        internal const string MarginOWGroup = "#94.Margin OW";
        internal const string MarginOWIGroup = "#96.Margin OWI";

        /// <summary>
        /// Four group keys map to 19, 13, 2 and 4 field names in turn. The field is static and not
        /// readonly, so any code can replace the dictionary or change its arrays, and the change is
        /// seen everywhere the grouping is read.
        /// </summary>
        internal static IDictionary<string, string[]> GroupedFields = new Dictionary<string, string[]>() {
                        [a.v.냎()] = new string[]{
                                a.v.낰(), a.v.낣(), a.v.냯(), a.v.냬(), a.v.납(),
                                a.v.낷(), a.v.냂(), a.v.낤(), a.v.냭(), a.v.너(),
                                a.v.난(), a.v.냣(), a.v.넎(), a.v.냤(), a.v.냡(),
                                a.v.낙(), a.v.낗(), a.v.냕(), a.v.냀()
                            },
                        [a.v.냞()] = new string[]{
                            a.v.냼(), a.v.넄(), a.v.냮(), a.v.냴(), a.v.냖(),
                            a.v.냄(), a.v.냋(), a.v.낟(), a.v.냆(), a.v.냘(),
                            a.v.날(), a.v.남(), a.v.낺()
                            },
                        [a.v.낚()] = new string[]{
                            a.v.냸(), a.v.낸()
                            },
                        [a.v.낦()] = new string[]{
                            a.v.낽(), a.v.냵(), a.v.냚(), a.v.냇()
                            }
                    };
    }
}
