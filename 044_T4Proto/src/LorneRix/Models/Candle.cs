/*
 * Holds one bar of market data as plain get/set properties over private fields, with no validation
 * or derived values: open, high, low and close prices, three DateTime values, and volume and trade
 * counts split by bid and offer. All of these are independent. Nothing here checks that high is at
 * least low, that volumeAtBid plus volumeAtOffer equals volume, or that closeTime follows time.
 */
using System;

namespace LorneRix.Models
{
    /// <summary>
    /// No access modifier is given, so the class is internal and visible only within its own
    /// assembly.
    /// </summary>
    class Candle
    {
        private DateTime _tradeDate;
        private DateTime _time;
        private DateTime _closeTime;
        private string _marketID;
        /// <summary>
        /// Prices are strings, so comparing them sorts as text and not by value; for example "9.5"
        /// orders after "10.25" unless both are parsed first.
        /// </summary>
        private string _openPrice;
        private string _highPrice;
        private string _lowPrice;
        private string _closePrice;
        /// <summary>
        /// Counts default to 0, which cannot be told apart from a real zero once read back.
        /// </summary>
        private int _volume;
        private int _volumeAtBid;
        private int _volumeAtOffer;
        private int _trades;
        private int _tradesAtBid;
        private int _tradesAtOffer;

        public DateTime tradeDate
        {
            get { return _tradeDate; }
            set { _tradeDate = value; }
        }

        public DateTime time
        {
            get { return _time; }
            set { _time = value; }
        }

        public DateTime closeTime
        {
            get { return _closeTime; }
            set { _closeTime = value; }
        }

        public string marketID
        {
            get { return _marketID; }
            set { _marketID = value; }
        }

        public string openPrice
        {
            get { return _openPrice; }
            set { _openPrice = value; }
        }

        public string highPrice
        {
            get { return _highPrice; }
            set { _highPrice = value; }
        }

        public string lowPrice
        {
            get { return _lowPrice; }
            set { _lowPrice = value; }
        }

        public string closePrice
        {
            get { return _closePrice; }
            set { _closePrice = value; }
        }

        public int volume
        {
            get { return _volume; }
            set { _volume = value; }
        }

        public int volumeAtBid
        {
            get { return _volumeAtBid; }
            set { _volumeAtBid = value; }
        }

        public int volumeAtOffer
        {
            get { return _volumeAtOffer; }
            set { _volumeAtOffer = value; }
        }

        public int trades
        {
            get { return _trades; }
            set { _trades = value; }
        }

        public int tradesAtBid
        {
            get { return _tradesAtBid; }
            set { _tradesAtBid = value; }
        }

        public int tradesAtOffer
        {
            get { return _tradesAtOffer; }
            set { _tradesAtOffer = value; }
        }
    }
}
