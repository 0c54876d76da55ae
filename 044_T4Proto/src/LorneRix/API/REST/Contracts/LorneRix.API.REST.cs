/*
 * Declares the Newtonsoft.Json data contracts for a REST API: a login request body, a paged orders
 * response with its errors and metadata, and full and summary market records. Each property maps
 * one JSON key to a private backing field, so these types only carry data through serialization
 * and hold no logic of their own. OrdersResponse wraps an OrdersPage and adds two shortcuts a
 * paging loop can read without checking Data for null. MarketDefinition and MarketSummary both get
 * their Id from the same BuildId helper, so a summary and a full definition of one exchange,
 * contract and market triple give equal keys.
 */
using System;
using Newtonsoft.Json;
using LorneRix.API.REST.Models;
using LorneRix.Common;

namespace LorneRix.API.REST.Contracts
{
    /// <summary>
    /// Request body for login. Under default serializer settings, string properties left unset are
    /// written as JSON null, and an unset PriceFormat is written as 0 rather than left out.
    /// </summary>
    internal class LoginRequest
    {
        private string _firm;
        private string _username;
        private string _password;
        private string _appName;
        private string _appLicense;
        private int _priceFormat;

        [JsonProperty("firm")]
        public string Firm { get => _firm; set => _firm = value; }
        [JsonProperty("userName")]
        public string Username { get => _username; set => _username = value; }
        [JsonProperty("password")]
        public string Password { get => _password; set => _password = value; }
        [JsonProperty("appName")]
        public string AppName { get => _appName; set => _appName = value; }
        [JsonProperty("appLicense")]
        public string AppLicense { get => _appLicense; set => _appLicense = value; }
        [JsonProperty("priceFormat")]
        public int PriceFormat { get => _priceFormat; set => _priceFormat = value; }
    }
}
namespace LorneRix.API.REST.Contracts
{
    /// <summary>
    /// Orders reply envelope. Data, Errors and Metadata can each be null when the matching key is
    /// missing from the JSON, so callers should read paging through the two shortcuts below.
    /// </summary>
    internal class OrdersResponse : ResponseBase
    {
        private OrdersPage _data;
        private ApiError[] _errors;
        private ResponseMetadata _metadata;

        [JsonProperty("data")]
        public OrdersPage Data { get => _data; set => _data = value; }
        [JsonProperty("errors")]
        public ApiError[] Errors { get => _errors; set => _errors = value; }
        [JsonProperty("metadata")]
        public ResponseMetadata Metadata { get => _metadata; set => _metadata = value; }

        /// <summary>
        /// Reads false whenever Data is null. For example, an error reply with no "data" key gives
        /// false, which ends a paging loop instead of throwing on Data.HasNextPage.
        /// </summary>
        public bool HasNextPage => Data != null && Data.HasNextPage;
        /// <summary>
        /// Falls back to 0 when Data is null. Because 0 can also come from a page that has no
        /// "pageNumber" key, it does not tell those two cases apart.
        /// </summary>
        public int PageNumber => Data?.PageNumber ?? 0;
    }
    /// <summary>
    /// One page of orders exactly as the server sent it. HasNextPage and HasPreviousPage are the
    /// server's own flags and are not checked here against PageNumber and TotalPages.
    /// </summary>
    internal class OrdersPage
    {
        private OrderDto[] _orders;
        private int _totalCount;
        private int _pageSize;
        private int _pageNumber;
        private int _totalPages;
        private bool _hasNextPage;
        private bool _hasPreviousPage;

        /// <summary>
        /// Filled from the JSON key "items". It is null, not an empty array, when that key is
        /// absent.
        /// </summary>
        [JsonProperty("items")]
        public OrderDto[] Orders { get => _orders; set => _orders = value; }
        [JsonProperty("totalCount")]
        public int TotalCount { get => _totalCount; set => _totalCount = value; }
        [JsonProperty("pageSize")]
        public int PageSize { get => _pageSize; set => _pageSize = value; }
        [JsonProperty("pageNumber")]
        public int PageNumber { get => _pageNumber; set => _pageNumber = value; }
        [JsonProperty("totalPages")]
        public int TotalPages { get => _totalPages; set => _totalPages = value; }
        [JsonProperty("hasNextPage")]
        public bool HasNextPage { get => _hasNextPage; set => _hasNextPage = value; }
        [JsonProperty("hasPreviousPage")]
        public bool HasPreviousPage { get => _hasPreviousPage; set => _hasPreviousPage = value; }
    }
    /// <summary>
    /// One error entry from the reply's "errors" array. Target may be null when the error is not
    /// tied to any field.
    /// </summary>
    internal class ApiError
    {
        private string _message;
        private string _target;

        [JsonProperty("message")]
        public string Message { get => _message; set => _message = value; }
        [JsonProperty("target")]
        public string Target { get => _target; set => _target = value; }
    }
    /// <summary>
    /// When "timestamp" is missing, Timestamp keeps default(DateTime), so a caller cannot tell that
    /// case from a real minimum date.
    /// </summary>
    internal class ResponseMetadata
    {
        private DateTime _timestamp;
        private string _requestId;

        [JsonProperty("timestamp")]
        public DateTime Timestamp { get => _timestamp; set => _timestamp = value; }
        [JsonProperty("requestId")]
        public string RequestId { get => _requestId; set => _requestId = value; }
    }
}
namespace LorneRix.API.REST.Contracts
{
    /// <summary>
    /// Full market record. Each DateTime, int and double field left out of the JSON keeps its
    /// default of DateTime.MinValue or 0, and each string or array left out stays null.
    /// </summary>
    internal class MarketDefinition
    {
        private string _marketId;
        private DateTime _lastUpdateTime;
        private DateTime _lastClientUpdateTime;
        private string _description;
        private string _exchangeId;
        private string _contractId;
        private int _expiryDateCode;
        private DateTime _lastTradingDate;
        private DateTime _delistDate;
        private DateTime _exchangeDelistDate;
        private DateTime _activationDate;
        private int _volumeIncrement;
        private int _numerator;
        private int _denominator;
        private string _priceCode;
        private double _tickValue;
        private int _orderTypes;
        private ValvatixSymbolType _symbolType;
        private string _rtsPriceCode;
        private int _rtsNumerator;
        private int _rtsDenominator;
        private double _rtsTickValue;
        private string _marketRef;
        private object[] _legs;
        private int _realDecimals;
        private int _clearingDecimals;
        private string _group;
        private string _marketRef2;
        private string _details;
        private string _vtt;
        private string _underlyingMarketId;
        private double _minPriceIncrement;
        private double _pointValue;
        private string _securityGroup;
        private string _exchangeDetailsJson;
        private string _messageType;
        private string _messageCategory;
        private int _messageVersion;

        /// <summary>
        /// Computed from three other properties, with no JsonProperty and no setter. Default
        /// Newtonsoft serialization still writes it out as "Id", but reading JSON never sets it.
        /// </summary>
        public string Id => BuildId(ExchangeID, ContractID, MarketID);

        [Newtonsoft.Json.JsonProperty("marketID")]
        public string MarketID { get => _marketId; set => _marketId = value; }
        [Newtonsoft.Json.JsonProperty("lastUpdateTime")]
        public DateTime LastUpdateTime { get => _lastUpdateTime; set => _lastUpdateTime = value; }
        [Newtonsoft.Json.JsonProperty("lastClientUpdateTime")]
        public DateTime LastClientUpdateTime { get => _lastClientUpdateTime; set => _lastClientUpdateTime = value; }
        [Newtonsoft.Json.JsonProperty("description")]
        public string Description { get => _description; set => _description = value; }
        [Newtonsoft.Json.JsonProperty("exchangeID")]
        public string ExchangeID { get => _exchangeId; set => _exchangeId = value; }
        [Newtonsoft.Json.JsonProperty("contractID")]
        public string ContractID { get => _contractId; set => _contractId = value; }
        /// <summary>
        /// The JSON key "expiryDate" is read as an int code, not a date. A date-formatted string
        /// here makes deserialization fail.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("expiryDate")]
        public int ExpiryDateCode { get => _expiryDateCode; set => _expiryDateCode = value; }
        [Newtonsoft.Json.JsonProperty("lastTradingDate")]
        public DateTime LastTradingDate { get => _lastTradingDate; set => _lastTradingDate = value; }
        [Newtonsoft.Json.JsonProperty("delistDate")]
        public DateTime DelistDate { get => _delistDate; set => _delistDate = value; }
        [Newtonsoft.Json.JsonProperty("exchangeDelistDate")]
        public DateTime ExchangeDelistDate { get => _exchangeDelistDate; set => _exchangeDelistDate = value; }
        /// <summary>
        /// Written out as "ActivationDate" with a capital A, unlike the camelCase keys around it.
        /// On read, Newtonsoft falls back to a case-insensitive name match when no key matches
        /// exactly.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("ActivationDate")]
        public DateTime ActivationDate { get => _activationDate; set => _activationDate = value; }
        [Newtonsoft.Json.JsonProperty("volumeIncrement")]
        public int VolumeIncrement { get => _volumeIncrement; set => _volumeIncrement = value; }
        [Newtonsoft.Json.JsonProperty("numerator")]
        public int Numerator { get => _numerator; set => _numerator = value; }
        [Newtonsoft.Json.JsonProperty("denominator")]
        public int Denominator { get => _denominator; set => _denominator = value; }
        [Newtonsoft.Json.JsonProperty("priceCode")]
        public string PriceCode { get => _priceCode; set => _priceCode = value; }
        [Newtonsoft.Json.JsonProperty("tickValue")]
        public double TickValue { get => _tickValue; set => _tickValue = value; }
        [Newtonsoft.Json.JsonProperty("orderTypes")]
        public int OrderTypes { get => _orderTypes; set => _orderTypes = value; }
        /// <summary>
        /// The JSON key "contractType" fills an enum. Newtonsoft accepts either the member's name
        /// or its numeric value here.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("contractType")]
        public ValvatixSymbolType SymbolType { get => _symbolType; set => _symbolType = value; }
        [Newtonsoft.Json.JsonProperty("rtsPriceCode")]
        public string RTSPriceCode { get => _rtsPriceCode; set => _rtsPriceCode = value; }
        [Newtonsoft.Json.JsonProperty("rtsNumerator")]
        public int RTSNumerator { get => _rtsNumerator; set => _rtsNumerator = value; }
        [Newtonsoft.Json.JsonProperty("rtsDenominator")]
        public int RTSDenominator { get => _rtsDenominator; set => _rtsDenominator = value; }
        [Newtonsoft.Json.JsonProperty("rtsTickValue")]
        public double RTSTickValue { get => _rtsTickValue; set => _rtsTickValue = value; }
        [Newtonsoft.Json.JsonProperty("marketRef")]
        public string MarketRef { get => _marketRef; set => _marketRef = value; }
        /// <summary>
        /// Because the element type is object, each JSON object in "legs" comes back as a JObject
        /// rather than a typed leg.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("legs")]
        public object[] Legs { get => _legs; set => _legs = value; }
        [Newtonsoft.Json.JsonProperty("realDecimals")]
        public int RealDecimals { get => _realDecimals; set => _realDecimals = value; }
        [Newtonsoft.Json.JsonProperty("clearingDecimals")]
        public int ClearingDecimals { get => _clearingDecimals; set => _clearingDecimals = value; }
        [Newtonsoft.Json.JsonProperty("group")]
        public string Group { get => _group; set => _group = value; }
        [Newtonsoft.Json.JsonProperty("marketRef2")]
        public string MarketRef2 { get => _marketRef2; set => _marketRef2 = value; }
        [Newtonsoft.Json.JsonProperty("details")]
        public string Details { get => _details; set => _details = value; }
        [Newtonsoft.Json.JsonProperty("vtt")]
        public string VTT { get => _vtt; set => _vtt = value; }
        [Newtonsoft.Json.JsonProperty("underlyingMarketID")]
        public string UnderlyingMarketID { get => _underlyingMarketId; set => _underlyingMarketId = value; }
        [Newtonsoft.Json.JsonProperty("minPriceIncrement")]
        public double MinPriceIncrement { get => _minPriceIncrement; set => _minPriceIncrement = value; }
        [Newtonsoft.Json.JsonProperty("pointValue")]
        public double PointValue { get => _pointValue; set => _pointValue = value; }
        [Newtonsoft.Json.JsonProperty("securityGroup")]
        public string SecurityGroup { get => _securityGroup; set => _securityGroup = value; }
        /// <summary>
        /// Kept as a plain string; nothing in these contracts parses it into objects.
        /// </summary>
        [Newtonsoft.Json.JsonProperty("exchangeDetailsJSON")]
        public string ExchangeDetailsJSON { get => _exchangeDetailsJson; set => _exchangeDetailsJson = value; }
        [Newtonsoft.Json.JsonProperty("messageType")]
        public string MessageType { get => _messageType; set => _messageType = value; }
        [Newtonsoft.Json.JsonProperty("messageCategory")]
        public string MessageCategory { get => _messageCategory; set => _messageCategory = value; }
        [Newtonsoft.Json.JsonProperty("messageVersion")]
        public int MessageVersion { get => _messageVersion; set => _messageVersion = value; }

        /// <summary>
        /// Joins the three parts in exchange, contract, market order, with Literals.IdSeparator()
        /// between each pair. A null part becomes an empty string, so exchange "X", a null contract
        /// and market "M" give X, separator, separator, M. Changing the order or the separator
        /// changes every Id built by both market types.
        /// </summary>
        internal static string BuildId(string exchangeId, string contractId, string marketId) => $"{exchangeId}{Literals.IdSeparator()}{contractId}{Literals.IdSeparator()}{marketId}";

        // The id builder under the names the vendor (ValvatixSymbol.CreateID) and src/LorneRixClient's classes (MarketDefinition.낿) call it by.
        internal static string CreateID(string exchangeId, string contractId, string marketId) => BuildId(exchangeId, contractId, marketId);

        internal static string 낿(string exchangeId, string contractId, string marketId) => BuildId(exchangeId, contractId, marketId);
    }
    /// <summary>
    /// Lighter market record that carries only the identity fields, the description, the type and
    /// the expiry fields.
    /// </summary>
    internal class MarketSummary
    {
        private string _exchangeId;
        private string _contractId;
        private string _marketId;
        private string _description;
        private ValvatixSymbolType _symbolType;
        private int _expiryDateCode;
        private DateTime _lastTradingDate;

        /// <summary>
        /// Uses the same builder as MarketDefinition.Id, so a summary and a definition with the
        /// same three ids match and can key the same dictionary.
        /// </summary>
        public string Id => MarketDefinition.BuildId(ExchangeID, ContractID, MarketID);

        [Newtonsoft.Json.JsonProperty("exchangeID")]
        public string ExchangeID { get => _exchangeId; set => _exchangeId = value; }
        [Newtonsoft.Json.JsonProperty("contractID")]
        public string ContractID { get => _contractId; set => _contractId = value; }
        [Newtonsoft.Json.JsonProperty("marketID")]
        public string MarketID { get => _marketId; set => _marketId = value; }
        [Newtonsoft.Json.JsonProperty("description")]
        public string Description { get => _description; set => _description = value; }
        [Newtonsoft.Json.JsonProperty("contractType")]
        public ValvatixSymbolType SymbolType { get => _symbolType; set => _symbolType = value; }
        [Newtonsoft.Json.JsonProperty("expiryDate")]
        public int ExpiryDateCode { get => _expiryDateCode; set => _expiryDateCode = value; }
        [Newtonsoft.Json.JsonProperty("lastTradingDate")]
        public DateTime LastTradingDate { get => _lastTradingDate; set => _lastTradingDate = value; }
    }
}
