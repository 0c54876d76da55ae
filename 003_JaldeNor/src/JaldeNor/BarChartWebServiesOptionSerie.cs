/*
 * Models an option series and its strikes as mutable data. A series holds a name, underlying
 * future, expiration date and a list of strikes, and builds a composite ID from three of those
 * fields. Each strike holds a name, a strike price and a flag telling put from call.
 */
using System;
using System.Collections.Generic;

namespace JaldeNor
{
    public class BarChartWebServiesOptionSerie
    {
        private string _name;

        public string ID
        {
            // The ID joins Name, the short date and UnderlyingFuture with "+" (for example, a name
            // "X" and an underlying "Y" give "X+<short date>+Y"). ToShortDateString follows the
            // current culture, so one series can give different IDs under different cultures, and
            // a null part becomes an empty string.
            get { return this.Name + "+" + this.ExpirationDate.ToShortDateString() + "+" + this.UnderlyingFuture; }
        }
        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }
        private string _underlyingFuture;

        public string UnderlyingFuture
        {
            get { return _underlyingFuture; }
            set { _underlyingFuture = value; }
        }
        private DateTime _expirationDate;

        public DateTime ExpirationDate
        {
            get { return _expirationDate; }
            set { _expirationDate = value; }
        }
        /// <summary>
        /// Starts as an empty list, so a new series can be enumerated at once, though the setter
        /// can replace it, even with null.
        /// </summary>
        private List<BarChartWebServiesOptionStrike> _strikes = new List<BarChartWebServiesOptionStrike>();

        public List<BarChartWebServiesOptionStrike> Strikes
        {
            get { return _strikes; }
            set { _strikes = value; }
        }
    }
    public class BarChartWebServiesOptionStrike
    {
        private string _name;

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }
        private double _strike;

        public double Strike
        {
            get { return _strike; }
            set { _strike = value; }
        }
        private bool _isPut;

        public bool IsPut
        {
            get { return _isPut; }
            set { _isPut = value; }
        }
    }
}
