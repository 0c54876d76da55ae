/*
 * Records a market's open interest count at a tradeDate and time as four mutable properties over
 * private backing fields.
 */
using System;

namespace LorneRix.Models
{
    class Interest
    {
        private string _marketID;
        private DateTime _tradeDate;
        private DateTime _time;
        /// <summary>
        /// An int, so values above 2,147,483,647 cannot be stored; it defaults to 0 until set.
        /// </summary>
        private int _openInterest;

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

        public int openInterest
        {
            get { return _openInterest; }
            set { _openInterest = value; }
        }
    }
}
