/*
 * Pairs a market identifier with two DateTime values, tradeDate and time, stored as independent
 * mutable properties that keep default(DateTime) until assigned; nothing relates the two.
 */
using System;

namespace LorneRix.Models
{
    class ClosingRecord
    {
        private string _marketID;
        private DateTime _tradeDate;
        private DateTime _time;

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
    }
}
