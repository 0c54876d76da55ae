/*
 * Holds a market's settlement price, stored as a string, with its tradeDate, time and an isHeld
 * flag, all as plain get/set properties.
 */
using System;

namespace LorneRix.Models
{
    class Settlement
    {
        private string _marketID;
        private DateTime _tradeDate;
        private DateTime _time;
        private string _settlementPrice;
        /// <summary>
        /// Defaults to false, so an instance whose flag was never assigned reads the same as one
        /// explicitly set to false.
        /// </summary>
        private bool _isHeld;

        public string marketID
        {
            get { return _marketID; }
            set { _marketID = value; }
        }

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

        public string settlementPrice
        {
            get { return _settlementPrice; }
            set { _settlementPrice = value; }
        }

        public bool isHeld
        {
            get { return _isHeld; }
            set { _isHeld = value; }
        }
    }
}
