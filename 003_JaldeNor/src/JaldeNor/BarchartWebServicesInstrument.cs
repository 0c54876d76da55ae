/*
 * Holds instrument details and trade ticks as mutable data with no validation or conversion.
 * BarchartWebServicesInstrument carries an ID and name, a description, tick size and cost,
 * underlier name and ID, Symbol_cfi, an expiry, exchange fields, a platform time zone and a
 * strike. BarChartWebServicesTick carries one time, price and size.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace JaldeNor
{
    public class BarchartWebServicesInstrument
    {
        string _GUID;

        public string GUID
        {
            get { return _GUID; }
            set { _GUID = value; }
        }
        string _name;

        public string Name
        {
            get { return _name; }
            set { _name = value; }
        }
        string _description;

        public string Description
        {
            get { return _description; }
            set { _description = value; }
        }
        double _tickSize;

        public double TickSize
        {
            get { return _tickSize; }
            set { _tickSize = value; }
        }
        double _tickCost;

        public double TickCost
        {
            get { return _tickCost; }
            set { _tickCost = value; }
        }
        string _underlierName;

        public string UnderlierName
        {
            get { return _underlierName; }
            set { _underlierName = value; }
        }
        string _underlierID;

        public string UnderlierID
        {
            get { return _underlierID; }
            set { _underlierID = value; }
        }
        string _symbolCfi;

        public string Symbol_cfi
        {
            get { return _symbolCfi; }
            set { _symbolCfi = value; }
        }
        /// <summary>
        /// Defaults to DateTime.MinValue until set, so an unset expiry cannot be told apart from
        /// that value.
        /// </summary>
        DateTime _symbolExpire;

        public DateTime Symbol_expire
        {
            get { return _symbolExpire; }
            set { _symbolExpire = value; }
        }

        /// <summary>
        /// Returns Name so that anything showing the instance as text shows its name, and this
        /// returns null when Name is unset.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }

        private string _exchangeDdf;

        public string Exchange_ddf
        {
            get { return _exchangeDdf; }
            set { _exchangeDdf = value; }
        }

        private string _exchangeChannel;

        public string Exchange_channel
        {
            get { return _exchangeChannel; }
            set { _exchangeChannel = value; }
        }

        private string _exchangeDescription;

        public string Exchange_description
        {
            get { return _exchangeDescription; }
            set { _exchangeDescription = value; }
        }

        /// <summary>
        /// The type is fully qualified because the imported System namespace also has a TimeZone
        /// type, and the short name would be ambiguous.
        /// </summary>
        private TradingPlatform.BusinessLayer.TimeZone _timeZone;

        public TradingPlatform.BusinessLayer.TimeZone TimeZone
        {
            get { return _timeZone; }
            set { _timeZone = value; }
        }

        /// <summary>
        /// Defaults to 0 when unset, which looks the same as a real strike of zero.
        /// </summary>
        private double _strike;

        public double Strike
        {
            get { return _strike; }
            set { _strike = value; }
        }
    }
    /// <summary>
    /// A single trade print with no link to an instrument, so the caller must track which
    /// instrument it belongs to.
    /// </summary>
    public class BarChartWebServicesTick
    {
        private DateTime _time;

        public DateTime Time
        {
            get { return _time; }
            set { _time = value; }
        }
        private double _price;

        public double Price
        {
            get { return _price; }
            set { _price = value; }
        }
        /// <summary>
        /// Stored as a double, so a fractional size is kept and not rounded.
        /// </summary>
        private double _size;

        public double Size
        {
            get { return _size; }
            set { _size = value; }
        }
    }
}
