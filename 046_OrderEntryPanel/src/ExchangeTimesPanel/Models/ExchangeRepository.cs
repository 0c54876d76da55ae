/*
 * Holds the built-in exchanges the panel starts with. Each entry pairs a group, a display name,
 * two times of day and a platform TimeZone that wraps a Windows time-zone ID. The list is built
 * once in the constructor and exposed as a mutable List. ExchangeTimesPlugin.Initialize walks it
 * in order and hands every entry to ExchangeManager.AddExchange as a system-created exchange.
 * Dispose empties the same list instance rather than replacing it, so anything still holding that
 * reference then sees an empty list.
 */
using System;
using System.Collections.Generic;
using TimeZone = TradingPlatform.BusinessLayer.TimeZone;
using TradingPlatform.BusinessLayer;

namespace ExchangeTimesPanel.Models
{
    /// <summary>
    /// Has no state besides Repository and no logic besides building and clearing it. Every value
    /// is a literal in the constructor, so changing the default set of exchanges means editing that
    /// initializer. Entries sit in contiguous runs labelled America, Europe, Asia and Oceania, with
    /// 6, 19, 14 and 5 entries, 44 in all. The manager receives them in that run order, because
    /// Initialize uses a plain foreach over the list.
    /// </summary>
    class ExchangeRepository : IDisposable
    {
        /// <summary>
        /// The getter hands out the live list, so edits made through it change what a later
        /// Initialize feeds to the manager. The public setter lets a caller swap in another list.
        /// The property stays non-null after construction unless a caller assigns null, and then
        /// Dispose throws NullReferenceException on Clear.
        /// </summary>
        public List<ExchangeInfo> Repository { get; set; }

        /// <summary>
        /// Every entry is built eagerly, with one TimeZoneInfo.FindSystemTimeZoneById lookup per
        /// exchange. That call throws TimeZoneNotFoundException when the host has no zone with the
        /// given ID. Because all the lookups sit in this one initializer, a single unknown ID fails
        /// this constructor, and with it the ExchangeTimesPlugin constructor that creates this
        /// class. IDs shared by several entries, such as Central European Standard Time for
        /// Frankfurt, Vienna, Amsterdam and others, are looked up again for each entry.
        /// </summary>
        public ExchangeRepository()
        {
            // Each TimeSpan is built from hours, minutes and seconds. Vienna's 8:55 and 17:35 are
            // 8 hours 40 minutes apart, and Tel Aviv's 9:45 to 17:25 are 7 hours 40 minutes apart.
            // In every entry the second time is later than the first, so no pair here crosses
            // midnight. Every entry passes TimeZoneType.Local with its zone. The Windows IDs
            // contain the word Standard, but the TimeZoneInfo objects they return still carry
            // daylight-saving rules where the zone has them.
            Repository = new List<ExchangeInfo>
            {
                new ExchangeInfo(loc.key("America"), "New York Stock Exchange",
                    new TimeSpan(9,30,0),
                    new TimeSpan(16,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time")
                    )),

                new ExchangeInfo("America", "NASDAQ",
                    new TimeSpan(9,30,0),
                    new TimeSpan(16,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time")
                    )),

                new ExchangeInfo("America", "Toronto Stock Exchange",
                    new TimeSpan(9,30,0),
                    new TimeSpan(16,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time")
                    )),

                new ExchangeInfo("America", "Mexican Stock Exchange",
                    new TimeSpan(8,30,0),
                    new TimeSpan(15,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time (Mexico)")
                    )),

                new ExchangeInfo("America", "BM & F Bovespa",
                    new TimeSpan(10,0,0),
                    new TimeSpan(17,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("SA Eastern Standard Time")
                    )),

                new ExchangeInfo("America", "Buenos Aires Stock Exchange",
                    new TimeSpan(11,0,0),
                    new TimeSpan(17,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Argentina Standard Time")
                    )),

                //Europe Stock Exchanges
                new ExchangeInfo(loc.key("Europe"), "London Stock Exchange",
                    new TimeSpan(8,0,0),
                    new TimeSpan(16,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("GMT Standard Time")
                    )),

                new ExchangeInfo("Europe", "Frankfurt Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time")
                    )),

                new ExchangeInfo("Europe", "Vienna Stock Exchange",
                    new TimeSpan(8,55,0),
                    new TimeSpan(17,35,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time")
                    )),

                new ExchangeInfo("Europe", "Helsinki Stock Exchange",
                    new TimeSpan(10,0,0),
                    new TimeSpan(18,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("FLE Standard Time")
                    )),

                new ExchangeInfo("Europe", "Euronext Paris",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Romance Standard Time")
                    )),

                new ExchangeInfo("Europe", "Milan Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("W. Europe Standard Time")
                    )),

                new ExchangeInfo("Europe", "Euronext Amsterdam",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,40,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time")
                    )),

                new ExchangeInfo("Europe", "Stockholm Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time")
                    )),

                new ExchangeInfo("Europe", "Oslo Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time")
                    )),

                new ExchangeInfo("Europe", "Euronext Lisbon",
                    new TimeSpan(8,0,0),
                    new TimeSpan(16,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("GMT Standard Time")
                    )),

                new ExchangeInfo("Europe", "SIX Swiss Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time")
                    )),

                new ExchangeInfo("Europe", "Luxembourg Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,35,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time")
                    )),

                new ExchangeInfo("Europe", "Moscow Exchange",
                    new TimeSpan(10,0,0),
                    new TimeSpan(18,45,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Russian Standard Time")
                    )),

                new ExchangeInfo("Europe", "Copenhagen Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Romance Standard Time")
                    )),

                new ExchangeInfo("Europe", "Spanish Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time")
                    )),

                new ExchangeInfo("Europe", "Budapest Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central Europe Standard Time")
                    )),

                new ExchangeInfo("Europe", "Warsaw Stock Exchange",
                    new TimeSpan(8,0,0),
                    new TimeSpan(17,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time")
                    )),

                new ExchangeInfo("Europe", "Ukrainian Exchange",
                    new TimeSpan(10,0,0),
                    new TimeSpan(17,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("FLE Standard Time")
                    )),

                new ExchangeInfo("Europe", "Istanbul Stock Exchange",
                    new TimeSpan(9,30,0),
                    new TimeSpan(17,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Turkey Standard Time")
                    )),

                //Asia Stock Exchanges
                new ExchangeInfo(loc.key("Asia"), "Tokyo Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(15,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Tokyo Standard Time")
                    )),

                new ExchangeInfo("Asia", "Hong Kong Stock Exchange",
                    new TimeSpan(9,30,0),
                    new TimeSpan(16,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("China Standard Time")
                    )),

                new ExchangeInfo("Asia", "National Stock Exchange of India",
                    new TimeSpan(9,15,0),
                    new TimeSpan(15,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("India Standard Time")
                    )),

                new ExchangeInfo("Asia", "Bombay Stock Exchange",
                    new TimeSpan(9,15,0),
                    new TimeSpan(15,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("India Standard Time")
                    )),

                new ExchangeInfo("Asia", "Shenzhen Stock Exchange",
                    new TimeSpan(9,30,0),
                    new TimeSpan(15,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("China Standard Time")
                    )),

                new ExchangeInfo("Asia", "Shanghai Stock Exchange",
                    new TimeSpan(9,30,0),
                    new TimeSpan(15,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("China Standard Time")
                    )),

                new ExchangeInfo("Asia", "Korea Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(15,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Korea Standard Time")
                    )),

                new ExchangeInfo("Asia", "Saudi Stock Exchange",
                    new TimeSpan(10,0,0),
                    new TimeSpan(15,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Arab Standard Time")
                    )),

                new ExchangeInfo("Asia", "Taiwan Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(13,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("China Standard Time")
                    )),

                new ExchangeInfo("Asia", "Singapore Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Singapore Standard Time")
                    )),

                new ExchangeInfo("Asia", "Indonesia Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(16,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("SE Asia Standard Time")
                    )),

                new ExchangeInfo("Asia", "Stock Exchange of Thailand",
                    new TimeSpan(10,0,0),
                    new TimeSpan(16,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("SE Asia Standard Time")
                    )),

                new ExchangeInfo("Asia", "Bursa Malaysia",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Singapore Standard Time")
                    )),

                new ExchangeInfo("Asia", "Tel Aviv Stock Exchange",
                    new TimeSpan(9, 45, 0),
                    new TimeSpan(17, 25, 0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Israel Standard Time")
                    )),

                new ExchangeInfo(loc.key("Oceania"), "Australian Securities Exchange",
                    new TimeSpan(10,0,0),
                    new TimeSpan(16,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("AUS Eastern Standard Time")
                    )),

                new ExchangeInfo("Oceania", "Jamaica Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(13,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("SA Pacific Standard Time")
                    )),

                new ExchangeInfo("Oceania", "New Zealand Stock Market",
                    new TimeSpan(10,0,0),
                    new TimeSpan(17,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("New Zealand Standard Time")
                    )),

                new ExchangeInfo("Oceania", "Philippine Stock Exchange",
                    new TimeSpan(9,30,0),
                    new TimeSpan(15,30,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("Singapore Standard Time")
                    )),

                new ExchangeInfo("Oceania", "Johannesburg Stock Exchange",
                    new TimeSpan(9,0,0),
                    new TimeSpan(17,0,0),
                    new TimeZone(TimeZoneType.Local, TimeZoneInfo.FindSystemTimeZoneById("South Africa Standard Time")
                    )),
            };
        }

        /// <summary>
        /// Only empties the list; this class holds nothing else to release.
        /// ExchangeTimesPlugin.Dispose calls it. After that, a further Initialize on that plugin
        /// would add no default exchanges. The ExchangeInfo objects already handed to the manager
        /// keep existing, because Clear only drops the list's references to them.
        /// </summary>
        public void Dispose()
        {
            // Keeps the same List instance and drops Count to 0.
            Repository.Clear();
        }
    }
}
