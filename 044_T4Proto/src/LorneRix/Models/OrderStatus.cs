/*
 * Holds the state of one order as 51 independent mutable properties, each a plain get/set over its
 * own private field with no validation, conversion or change notification. Identity, timing,
 * volume, price, routing and allocation values are all set separately, so any consistency between
 * them depends on whatever code fills the object. Prices stay strings while volumes are ints.
 * Unassigned members keep their type defaults: null strings, zero ints, false bools and
 * default(DateTime).
 */
using System;

namespace LorneRix.Models
{
    /// <summary>
    /// No access modifier is given, so the class is internal to its assembly; the fields are
    /// private and reached only through the matching properties.
    /// </summary>
    class OrderStatus
    {
        private string _uniqueID;
        private string _account;
        private string _accountName;
        private string _market;
        /// <summary>
        /// Each of time, submitTime and exchangeTime has an int companion with a Ts suffix. Each
        /// pair is set separately, so nothing here keeps the DateTime and its int in step, and an
        /// int holds at most 2,147,483,647.
        /// </summary>
        private DateTime _time;
        private int _timeTs;
        private DateTime _submitTime;
        private int _submitTimeTs;
        private DateTime _exchangeTime;
        private int _exchangeTimeTs;
        private string _change;
        private string _status;
        private string _statusDetail;
        /// <summary>
        /// Defaults to false, so an order read before this is assigned shows no pending response.
        /// </summary>
        private bool _responsePending;
        private string _exchangeOrderID;
        private DateTime _tradeDate;
        private string _exchangeID;
        private string _exchangeLoginID;
        private string _userName;
        private string _userAddress;
        private string _buySell;
        private string _priceType;
        private string _timeType;
        /// <summary>
        /// currentVolume, currentLimitPrice and currentStopPrice sit beside newVolume,
        /// newLimitPrice and newStopPrice; both sets are stored side by side, and neither is copied
        /// into the other here.
        /// </summary>
        private int _currentVolume;
        /// <summary>
        /// Limit and stop prices are strings, so an unset one is null rather than 0, and any
        /// arithmetic needs parsing first.
        /// </summary>
        private string _currentLimitPrice;    
        private string _currentStopPrice;
        private int _newVolume;
        private string _newLimitPrice;
        private string _newStopPrice;
        private string _openClose;
        private string _accountNumber;
        private string _cti;
        private string _origin;
        private string _accountCode;
        private string _memberAllocation;
        private string _traderAllocation;
        private string _customerReference;
        private string _tag;
        /// <summary>
        /// totalFillVolume and workingVolume are separate ints; nothing checks that they add up to
        /// currentVolume or stay non-negative.
        /// </summary>
        private int _totalFillVolume;
        private int _workingVolume;
        private string _orderLink;
        private string _atsRegulatoryID;
        private string _ordersLinked;
        private string _trailPrice;
        private string _executingLoginID;        
        /// <summary>
        /// billingFee is an int, unlike the string prices, so fractional amounts cannot be held in
        /// it.
        /// </summary>
        private int _billingFee;
        private string _omnibusAccount;
        private string _activationType;
        private string _activationValue;
        private string _activationDetails;
        private string _custOrderHandlingInst;

        /// <summary>
        /// uniqueID is a string with no uniqueness check, so two instances can hold the same value.
        /// </summary>
        public string uniqueID
        {
            get { return _uniqueID; }
            set { _uniqueID = value; }
        }

        /// <summary>
        /// account, accountName, accountNumber, accountCode and omnibusAccount are five separate
        /// strings; setting one leaves the others unchanged.
        /// </summary>
        public string account 
        {
            get { return _account; }
            set { _account = value; }
        }
   
        public string accountName
        {
            get { return _accountName; }
            set { _accountName = value; }
        }

        public string market
        {
            get { return _market; }
            set { _market = value; }
        }

        /// <summary>
        /// Setting time does not touch timeTs, and reading either one never derives a value from
        /// the other.
        /// </summary>
        public DateTime time
        {
            get { return _time; }
            set { _time = value; }
        }

        public int timeTs
        {
            get { return _timeTs; }
            set { _timeTs = value; }
        }

        public DateTime submitTime
        {
            get { return _submitTime; }
            set { _submitTime = value; }
        }

        public int submitTimeTs
        {
            get { return _submitTimeTs; }
            set { _submitTimeTs = value; }
        }

        public DateTime exchangeTime
        {
            get { return _exchangeTime; }
            set { _exchangeTime = value; }
        }

        public int exchangeTimeTs
        {
            get { return _exchangeTimeTs; }
            set { _exchangeTimeTs = value; }
        }

        public string change
        {
            get { return _change; }
            set { _change = value; }
        }

        public string status
        {
            get { return _status; }
            set { _status = value; }
        }

        public string statusDetail
        {
            get { return _statusDetail; }
            set { _statusDetail = value; }
        }

        public bool responsePending
        {
            get { return _responsePending; }
            set { _responsePending = value; }
        }

        public string exchangeOrderID
        {
            get { return _exchangeOrderID; }
            set { _exchangeOrderID = value; }
        }

        /// <summary>
        /// tradeDate is a full DateTime kept apart from time, so any time-of-day component assigned
        /// to it is kept and not stripped.
        /// </summary>
        public DateTime tradeDate
        {
            get { return _tradeDate; }
            set { _tradeDate = value; }
        }

        public string exchangeID
        {
            get { return _exchangeID; }
            set { _exchangeID = value; }
        }


        public string exchangeLoginID
        {
            get { return _exchangeLoginID; }
            set { _exchangeLoginID = value; }
        }

        public string userName
        {
            get { return _userName; }
            set { _userName = value; }
        }

        public string userAddress
        {
            get { return _userAddress; }
            set { _userAddress = value; }
        }

        /// <summary>
        /// buySell, priceType, timeType and openClose are free text rather than enums, so any
        /// string is accepted, including misspelled or empty ones.
        /// </summary>
        public string buySell
        {
            get { return _buySell; }
            set { _buySell = value; }
        }

        public string priceType
        {
            get { return _priceType; }
            set { _priceType = value; }
        }

        public string timeType
        {
            get { return _timeType; }
            set { _timeType = value; }
        }

        public int currentVolume
        {
            get { return _currentVolume; }
            set { _currentVolume = value; }
        }

        public string currentLimitPrice
        {
            get { return _currentLimitPrice; }
            set { _currentLimitPrice = value; }
        }

        public string currentStopPrice
        {
            get { return _currentStopPrice; }
            set { _currentStopPrice = value; }
        }

        public int newVolume
        {
            get { return _newVolume; }
            set { _newVolume = value; }
        }

        public string newLimitPrice
        {
            get { return _newLimitPrice; }
            set { _newLimitPrice = value; }
        }

        public string newStopPrice
        {
            get { return _newStopPrice; }
            set { _newStopPrice = value; }
        }

        public string openClose
        {
            get { return _openClose; }
            set { _openClose = value; }
        }

        public string accountNumber
        {
            get { return _accountNumber; }
            set { _accountNumber = value; }
        }

        public string cti
        {
            get { return _cti; }
            set { _cti = value; }
        }

        public string origin
        {
            get { return _origin; }
            set { _origin = value; }
        }

        public string accountCode
        {
            get { return _accountCode; }
            set { _accountCode = value; }
        }

        /// <summary>
        /// memberAllocation and traderAllocation are unparsed strings; this class does not split or
        /// sum them.
        /// </summary>
        public string memberAllocation
        {
            get { return _memberAllocation; }
            set { _memberAllocation = value; }
        }

        public string traderAllocation
        {
            get { return _traderAllocation; }
            set { _traderAllocation = value; }
        }

        public string customerReference
        {
            get { return _customerReference; }
            set { _customerReference = value; }
        }

        public string tag
        {
            get { return _tag; }
            set { _tag = value; }
        }

        public int totalFillVolume
        {
            get { return _totalFillVolume; }
            set { _totalFillVolume = value; }
        }

        public int workingVolume
        {
            get { return _workingVolume; }
            set { _workingVolume = value; }
        }

        /// <summary>
        /// orderLink and ordersLinked are separate strings; neither is resolved to other
        /// OrderStatus objects here.
        /// </summary>
        public string orderLink
        {
            get { return _orderLink; }
            set { _orderLink = value; }
        }

        public string atsRegulatoryID
        {
            get { return _atsRegulatoryID; }
            set { _atsRegulatoryID = value; }
        }

        public string ordersLinked
        {
            get { return _ordersLinked; }
            set { _ordersLinked = value; }
        }

        public string trailPrice
        {
            get { return _trailPrice; }
            set { _trailPrice = value; }
        }

        public string executingLoginID
        {
            get { return _executingLoginID; }
            set { _executingLoginID = value; }
        }


        public int billingFee
        {
            get { return _billingFee; }
            set { _billingFee = value; }
        }

        public string omnibusAccount
        {
            get { return _omnibusAccount; }
            set { _omnibusAccount = value; }
        }

        /// <summary>
        /// activationType, activationValue and activationDetails are three independent strings, so
        /// a value can be set without a type.
        /// </summary>
        public string activationType
        {
            get { return _activationType; }
            set { _activationType = value; }
        }

        public string activationValue
        {
            get { return _activationValue; }
            set { _activationValue = value; }
        }

        public string activationDetails
        {
            get { return _activationDetails; }
            set { _activationDetails = value; }
        }

        /// <summary>
        /// Like the others, this property stores the assigned string unchanged and returns null if
        /// it was never set.
        /// </summary>
        public string custOrderHandlingInst
        {
            get { return _custOrderHandlingInst; }
            set { _custOrderHandlingInst = value; }
        }
    }
}
