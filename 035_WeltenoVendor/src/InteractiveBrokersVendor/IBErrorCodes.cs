/*
 * Holds named integer codes that the broker API reports in its error and notice messages, so
 * handlers can compare a received code to a name instead of a bare number. Every member is a const
 * int, so its value is compiled into each place that uses it, and the static class is never
 * instantiated. The constants are grouped by band: connection-state codes in the 1100s and 1300,
 * notices from 2100 to 2137, client connection codes 501 to 503, then request and order errors
 * rising from 100 to 449, then 507, then a 10000 band. No two constants share a value.
 */
namespace InteractiveBrokersVendor
{
    /// <summary>
    /// Error codes that have specific meaning in the Interactive Brokers API.
    /// </summary>
    /// <remarks>
    /// More info: https://interactivebrokers.github.io/tws-api/message_codes.html
    /// </remarks>
    internal static class IBErrorCodes
    {
        /// <summary>
        /// Codes 1100 to 1102 track the server link. 1100 reports it lost, and the two restore
        /// codes differ only in whether data was kept, so a handler must test 1101 and 1102
        /// separately to tell those cases apart.
        /// </summary>
        public const int CONNECTION_TO_IB_SERVER_LOST = 1100;
	    public const int CONNECTION_TO_IB_SERVER_RESTORED_DATA_LOST = 1101;
	    public const int CONNECTION_TO_IB_SERVER_RESTORED_DATA_MAINTAINED = 1102;
	    /// <summary>
	    /// 1300 stands alone between the 1100 band and the 2100 band; no constant here falls from
	    /// 1103 to 1299.
	    /// </summary>
	    public const int SOCKET_PORT_RESET = 1300;
	    /// <summary>
	    /// The 2100 band holds status notices. 2103 and 2104 pair a market data disconnect with its
	    /// recovery, 2105 and 2106 do the same for historical data, and 2107 and 2108 flag each as
	    /// inactive.
	    /// </summary>
	    public const int NEW_ACCOUNT_DATA_REQUESTED = 2100;
	    public const int UNABLE_TO_SUBSCRIBE_ACCOUNT = 2101;
	    public const int ORDER_IS_IN_PROCESS = 2102;
	    public const int MARKET_DATA_DISCONNECTED = 2103;
	    public const int MARKET_DATA_CONNECTION_OK = 2104;
	    public const int HISTORICAL_DATA_DISCONNECTED = 2105;
	    public const int HISTORICAL_DATA_CONNECTION_OK = 2106;
	    public const int HISTORICAL_DATA_INACTIVE = 2107;
	    public const int MARKET_DATA_INACTIVE = 2108;
	    public const int OUTSIDE_REGULAR_TRADING_HOURS_IGNORED = 2109;
	    public const int CONNECTION_IS_BROKEN = 2110;
	    /// <summary>
	    /// 2110, 2119 and 2137 leave gaps in the band, so a code such as 2111 to 2118 matches no
	    /// constant here.
	    /// </summary>
	    public const int MARKET_DATA_CONNECTING = 2119;
	    public const int CROSS_SIDE_WARNING = 2137;
	    /// <summary>
	    /// These three connection codes break the ascending order: they sit after the 2100 band
	    /// although 501 to 503 are numerically below it.
	    /// </summary>
	    public const int ALREADY_CONNECTED = 501;
	    public const int COULD_NOT_CONNECT_TO_TWS = 502;
	    public const int NOT_CONNECTED = 503;
	    /// <summary>
	    /// From here the codes ascend from 100 with gaps, for example at 108, 112, 114, 115, 121
	    /// and 123, and a received code in a gap matches none of these names.
	    /// </summary>
	    public const int MAX_RATE_MESSAGES = 100;
	    public const int MAX_TICKERS_NUMBER = 101;
	    /// <summary>
	    /// 102 is one of three duplicate-ticker codes; 385 and 386 cover the scanner and the
	    /// historical data query, so matching 102 alone misses those two.
	    /// </summary>
	    public const int DUPLICEATE_TICKER_ID = 102;
	    public const int DUPLICATE_ORDER_ID = 103;
	    public const int TRY_TO_MODIFY_FILLED_ORDER = 104;
	    public const int MODIFIED_ORDER_DOES_NOT_MATCH_ORIGINAL = 105;
	    public const int CAN_NOT_TRANSMIN_ORDER_ID = 106;
	    public const int CAN_NOT_TRANSMIN_INCOMPLETE_ORDER = 107;
	    public const int INVALID_MINIMUM_PRICE_VARIATION_DEFINED_BY_PERCENTAGE_SETTINGS = 109;
	    public const int INVALID_MINIMUM_PRICE_VARIATION = 110;
	    /// <summary>
	    /// 111 and 113 both concern the TIFF setting of an order, and 112 has no constant.
	    /// </summary>
	    public const int INCOMPATIBLE_TIFF = 111;
	    public const int TIFF_SHOLD_BE_DAY = 113;
	    public const int EXCHANGE_IS_INVALID = 116;
	    public const int BLOCK_ORDER_SIZE = 117;
	    /// <summary>
	    /// VWAP codes are spread through the table at 118, 119, 120, 129, 137 and 167 instead of
	    /// grouped, so a check for every VWAP case needs all six.
	    /// </summary>
	    public const int VWAP_ORDERS_THOUGH_VWAP_EXCAHNEG = 118;
	    public const int ONLY_VWAP_ORDERS_THOUGH_VWAP_EXCAHNEG = 119;
	    public const int VWAP_TOO_LATE = 120;
	    public const int NO_REQUEST_TAG_FOR_ORDER = 122;
	    public const int NO_MARKET_RULE_FOR_CONID = 124;
	    public const int WRONG_BUY_PRICE = 125;
	    public const int WRONG_SELL_PRICE = 126;
	    public const int VWAP_START_TIME_ERROR = 129;
	    public const int SWEEP_TO_FILL_AND_DISPLAY_SIZE_IGNORED = 131;
	    public const int ACCOUNT_CLEARING_NEADED = 132;
	    public const int SUBMINT_NEW_ORDER_FAILED = 133;
	    public const int MODIFY_ORDER_FAILED = 134;
	    public const int CAN_NOT_FIND_ORDER_ID = 135;
	    public const int CAN_NOT_CANCEL_ORDER = 136;
	    /// <summary>
	    /// 129 and 137 share the start-time wording; the suffix on this name marks 137 as the
	    /// cancel case and keeps the two names distinct.
	    /// </summary>
	    public const int VWAP_START_TIME_ERROR_ON_CANCEL = 137;
	    /// <summary>
	    /// 138 to 143 report request fields that failed to parse or had the wrong type, such as a
	    /// size that is not an int or a price that is not a double.
	    /// </summary>
	    public const int COULD_NOT_PARCE_TICKER_REQUEST = 138;
	    public const int PRASING_ERROR = 139;
	    public const int SIZE_SHOULD_BE_INT = 140;
	    public const int PRICE_SHOULD_BE_DOUBLE = 141;
	    public const int INSTITUTIONAL_CUSTUMER_ACCOUNT_NO_ACCOUNT_INFO = 142;
	    public const int REQUEST_ID_IS_NOT_INT = 143;
	    public const int ORDER_SIZE_DOES_NOT_MATCH_TOTAL_SHARE_ALLOCATION = 144;
	    public const int ERROR_IN_VALIDATING_ENTRY_FIELDS = 145;
	    public const int INVALID_TRIGGER_METHOD = 146;
	    public const int CONDITIONAL_CONTRACT_INFO_INCOMPLETE = 147;
	    public const int ORDER_USER_NAME_ERROR = 151;
	    public const int HIDDEN_ORDER_ATRIBUTE_MAY_NOT_BE_SPECIFIED = 152;
	    public const int HALTED_SECURITY = 154;
	    public const int ICEBERG_DISCRETIONARY_AMOUNT_AND_DISPLAY_SIZE = 157;
	    public const int SPECIFY_OFFSET_AMOUNT_OR_PERCENT_OFFSET_VALUE = 158;
	    public const int WRONG_PERCENT_OFFCET = 159;
	    /// <summary>
	    /// 160 and 434 both describe a zero size, but they are separate codes, so a handler testing
	    /// one does not catch the other.
	    /// </summary>
	    public const int SIZE_CAN_NOT_BE_ZERO = 160;
	    public const int CANCEL_INACTIVE_ORDER = 161;
	    public const int HISTORICAL_MARKET_DATA_SERVICE_ERROR = 162;
	    public const int ORDER_PRICE_OUT_OF_RANGE = 163;
	    public const int NO_MARKET_DATA_TO_CHECK_PRICE_VIOLATION = 164;
	    public const int HISTORICAL_MARKET_DATA_QUERY = 165;
	    public const int HDMS_EXPIRED_CONTRACT_VIOLATION = 166;
	    public const int VWAP_ORDER_TIME_MUST_BE_IN_FUTURE = 167;
	    public const int DISCRETIONARY_AMOUNT_DOES_NOT_CONFORM = 168;
	    /// <summary>
	    /// The 200 band covers a missing security definition, rejected and cancelled orders, and a
	    /// security barred for the account; 204 to 299 have no constant.
	    /// </summary>
	    public const int NO_SECURITY_DEFINITION = 200;
	    public const int ORDER_REJECTED = 201;
	    public const int ORDER_CANCELLED = 202;
	    public const int SECURITY_IS_NOT_ALLOWED_FOR_ACCOUNT = 203;
	    /// <summary>
	    /// 300 to 317 concern ticker, DDE and market depth requests; 318 is absent, and 316 and 317
	    /// report market depth halted and reset.
	    /// </summary>
	    public const int CAN_NOT_FIND_ELD_WITH_TICKER_ID = 300;
	    public const int INVALID_TICKER_ACTION = 301;
	    public const int ERROR_PARCING_STOP_TICKER_STRING = 302;
	    public const int INVALID_ACTION = 303;
	    public const int INVALID_ACCOUNT_VALUE_ACTION = 304;
	    public const int REQUEST_PARCING_ERROR = 305;
	    public const int ERROR_PROCESSING_DDE_REQUEST = 306;
	    public const int INVALID_REQUEST_TOPIC = 307;
	    public const int MAXIMUM_NUMBER_OF_PAGES = 308;
	    public const int MAX_NUMBER_OF_MARKET_DEPTH_REQUEST = 309;
	    public const int CAN_NOT_FIND_SUBSCRIBED_MARKET_DEPTH = 310;
	    public const int ORIGIN_IS_INVALID = 311;
	    public const int COMBO_DETAILS_INVALID = 312;
	    public const int COMBOL_DETAILS_LEG_INVALID = 313;
	    public const int SECURITY_TYPE_BAG_REQUIRES_COMBO_LEG = 314;
	    public const int STOCK_COMBO_RESTRICTED_TO_SMART = 315;
	    public const int MARKET_DEPTH_HALTED = 316;
	    public const int MARKET_DEPTH_RESET = 317;
	    public const int INVALID_LOG_LEVEL = 319;
	    /// <summary>
	    /// 320 to 324 are server-side failures, split by whether reading, validating or processing
	    /// the request failed, with a cause code at 323.
	    /// </summary>
	    public const int SERVER_ERROR_READING_API_REQUEST = 320;
	    public const int SERVER_ERROR_VALIDATING_API_REQUEST = 321;
	    public const int SERVER_ERROR_PROCESSING_API_REQUEST = 322;
	    public const int SERVER_ERROR_CAUSE = 323;
	    public const int SERVER_ERROR_READING_DDE_REQUEST = 324;
	    public const int DISCRETIONARY_ORDER_NOT_SUPORTED_COMBINATION_OF_EXCHANGE_AND_ORDER_TYPE = 325;
	    /// <summary>
	    /// 326 and 327 both concern the client id: 326 names an id already in use and 327 a
	    /// required id of 0.
	    /// </summary>
	    public const int CLIENT_ID_ALREADY_USED = 326;
	    public const int CLIENT_ID_0_REQUIRED = 327;
	    public const int TRAING_STOP_ORDERS_ONLY_FOR_LIMIT_OR_STOP_LIMIT = 328;
	    public const int CAN_NOT_CHANGE_ORDER_TYPE = 329;
	    public const int FA_OR_STL_CUSTUMERS_REQUIRED = 330;
	    public const int FA_OR_STL_NO_MANAGED_ACCOUNTS = 331;
	    public const int ACCOUNT_CODES_INVALID = 332;
	    public const int INVALID_SHARE_ALLOCATION_SYNTAX = 333;
	    public const int INVALID_GTD_ORDER = 334;
	    public const int INVALID_DELTA = 335;
	    /// <summary>
	    /// Four codes describe an invalid time or time zone entry, 336, 337, 343 and 391, so a
	    /// check for that condition needs all four.
	    /// </summary>
	    public const int TIME_OR_TIME_ZONE_INVALID = 336;
	    public const int DATE_OR_TIME_OR_TIMEZONE_INVALID = 337;
	    public const int GOOD_AFTER_DISABLE_ON_EXCHANGE = 338;
	    public const int FUTURES_SPREAD_NOT_SUPPORTED = 339;
	    public const int INVALID_IMPROVEMENT_AMOUNT = 340;
	    /// <summary>
	    /// The numeric suffix keeps this name distinct from INVALID_DELTA at 335, since two C#
	    /// constants in one class cannot share a name.
	    /// </summary>
	    public const int INVALID_DELTA_341 = 341;
	    public const int PEGGED_ORDER_NOT_SUPPORTED_ON_EXCHANGE = 342;
	    public const int DATE_TIME_TIME_ZONE_ENTERED_INVALID = 343;
	    public const int NOT_FINANCIAL_ADVISOR_ACCOUNT = 344;
	    public const int GENERIC_COMBO_NOT_SUPPORTED_FOR_FA_ACCOUNT = 345;
	    public const int AWAY_CLEARING_ACCOUNT = 346;
	    /// <summary>
	    /// 347, 352 and 353 cover short sale slots, with slots 1 and 2 each needing a location.
	    /// </summary>
	    public const int SHORT_SALE_SLOT_ERROR = 347;
	    public const int ORDER_NOT_SSHORT = 348;
	    public const int GENERIC_COMBO_NOT_SUPPORT_GOOD_AFTER = 349;
	    public const int MINIMUM_QTY_NOT_SUPPORTED_BEST_COMBO_ORDER = 350;
	    public const int RTH_FLAG_NOT_VALID_FOR_ORDER = 351;
	    public const int SHORT_SLOT_2_REQUIRE_LOCATION = 352;
	    public const int SHORT_SLOT_1_REQUIRE_LOCATION = 353;
	    public const int NOT_SUBSCRIBED_TO_REQUEST_MARKET_DATA = 354;
	    public const int ORDER_SIZE_NOT_CONFORM = 355;
	    public const int SMART_COMBO_NOT_SUPPORT_OCA_GROUP = 356;
	    public const int CLIENT_VERSION_OUT_OF_DATE = 357;
	    public const int SMART_COMBO_CHILD_NOT_SUPPORTED = 358;
	    public const int COMBO_ORDER_ONLY_SUPPORTS_REDUCE_ON_FILL = 359;
	    public const int NO_WHATIF_FOR_COMBO = 360;
	    public const int INVALID_TRIGGER_PRICE = 361;
	    public const int INVALID_ADJUSTED_STOP_PRICE = 362;
	    public const int INVALID_ADJUSTED_STOP_LIMIT_PRICE = 363;
	    public const int INVALID_ADJUSTED_TRALING_AMOUNT = 364;
	    public const int NO_SCANNER_SUBSCRIBTION = 365;
	    public const int NO_HISTORICAL_DATA_QUERY = 366;
	    /// <summary>
	    /// 367 to 380 deal with volatility and delta hedge orders; 377 to 379 check the hedge
	    /// order's aux price, which must be present or absent as each code states.
	    /// </summary>
	    public const int VOLATILITY_TYPE_ERROR = 367;
	    public const int REFERENCE_PRICE_TYPE_ERROR = 368;
	    public const int VOLATILITY_OPTIONS_ONLY_FOR_US_STOCK = 369;
	    public const int DINAMIC_VOLATILITY_ORDERS_MUST_BE_SMART_ROUTED = 370;
	    public const int VOL_ORDER_REQUIRE_POSITIVE_VOLATILITY_VALUE = 371;
	    public const int DINAMIC_VOL_FOR_NON_VOL_ORDER = 372;
	    public const int STOCK_RANGE_ON_VOL = 373;
	    public const int INVALID_UPPER_AND_LOWER_STOCK_RANGE_ATRIBUTES = 374;
	    public const int STOCK_RANGE_NEGATIVE = 375;
	    public const int ORDER_NOT_ELIGIBLE_FOR_CONTINUOUS_UPDATE = 376;
	    public const int INVALID_DELTA_HEDGE_ORDER_AUX_PRICE = 377;
	    public const int DELTA_HEDGE_ORDER_AUX_PRICE_NOT_SPECIFIED = 378;
	    public const int DELTA_HEDGE_ORDER_AUX_PRICE_MUST_NOT_SPECIFIED = 379;
	    public const int ORDER_TYPE_NOT_ALLOWED_FOR_DELTA_HEDGE_ORDERS = 380;
	    public const int DDE_DLL_NEED_UPGRADE = 381;
	    public const int PRICE_SPECIFIED_VIOLATES_NUMBER_TICKS_CONSTRAINT_DEFAULT_SETTINGS = 382;
	    public const int SIZE_SPECIFIED_VIOLATES_NUMBER_TICKS_CONSTRAINT_DEFAULT_SETTINGS = 383;
	    public const int INVALID_DDE_ARRAY_REQUEST = 384;
	    public const int DUPLICATE_TICKER_ID_SCANNER = 385;
	    public const int DUPLICATE_TICKER_ID_HSITORICAL_DATA_QUERY = 386;
	    public const int UNSUPPORTED_ORDER_TYPE_FOR_EXCHANGE_AND_SECURITY_TYPE = 387;
	    public const int ORDER_SIZE_SMALLER_MINIMUM = 388;
	    public const int SUPPLIED_ROUTED_ORDER_ID_NOT_UNIQUE = 389;
	    public const int SUPPLIED_ROUTED_ORDER_ID_INVALID = 390;
	    public const int TIME_OR_TIME_ZONE_ENTERED_INVALID = 391;
	    public const int INVALID_ORDER_CONTRACT_EXPIRED = 392;
	    public const int SHORT_SALE_FOR_DELTA_HEDGE_ORDERS_ONLY = 393;
	    public const int INVALID_PROCESS_TIME = 394;
	    public const int SYSTEM_PROBLEMS_OCA_GROUPS_NOT_ACCEPTED = 395;
	    public const int SYSTEM_PROBLEMS_APP_ACCEPT_ONLY_MARKET_AND_LIMIT_ORDERS = 396;
	    /// <summary>
	    /// The _1 suffix separates this name from 396 above, which has the same wording, and the
	    /// two codes still differ by value.
	    /// </summary>
	    public const int SYSTEM_PROBLEMS_APP_ACCEPT_ONLY_MARKET_AND_LIMIT_ORDERS_1 = 397;
	    public const int INVALID_CONDITION_TRIGER = 398;
	    public const int ORDER_MESSAGE_ERROR = 399;
	    /// <summary>
	    /// 400 to 449 cover algo, scale, RFQ and other order attributes; 405, 421, 424, 425, 427,
	    /// 428, 431, 432, 437 and 438 have no constant.
	    /// </summary>
	    public const int ALGO_ORDER_ERROR = 400;
	    public const int LENTH_RESTRICTION = 401;
	    public const int CONDITIONS_NOT_ALLOWED_THIS_CONTRACT = 402;
	    public const int INVALID_STOP_PRICE = 403;
	    public const int ORDER_HELD_BY_TWS = 404;
	    public const int INVALID_CURRENCY = 406;
	    public const int SYMBOL_NON_UNICODE_CHARACTERS = 407;
	    /// <summary>
	    /// Scale order checks appear at 408 to 410, 417 to 419 and 446 to 449, so they are not one
	    /// contiguous run.
	    /// </summary>
	    public const int INVALID_SCALE_ORDER_INCREMENT = 408;
	    public const int INVALID_SCALE_ORDER = 409;
	    public const int INVALID_SUBSEQUENT_FOR_SCALE_ORDER = 410;
	    public const int OUTSIDE_RTH_FLAG_NOT_VALID = 411;
	    public const int CONTRACT_NOT_AVAILABLE_FOR_TRADING = 412;
	    public const int WHAT_IF_SHOULD_HAVE_TRANSMIT_FLAG = 413;
	    public const int SNAPSHOT_MARKET_DATA_NOT_APPLICABLE_GENERIC_TICKS = 414;
	    public const int WAIT_PREVIOUS_RFQ = 415;
	    public const int RFQ_NOT_APPLICABLE_FOR_CONTRACT = 416;
	    public const int INVALID_INITIAL_COMPONENT_SIZE_SCALE_ORDER = 417;
	    public const int INVALID_SCALE_ORDER_PROFIT_OFFSET = 418;
	    public const int MISSING_INITIAL_COMPONET_SIZE_SCALE_ORDER = 419;
	    public const int INVALID_REAL_TIME_QUERY = 420;
	    public const int ACCOUNT_CAN_NOT_BE_CHANGED = 422;
	    public const int CROSS_ORDER_RFQ_EXPIRED = 423;
	    public const int ACCOUNTS_HAVE_ENOUGH_SHARES = 426;
	    public const int DELTA_NEUTRAL_ORDERS_SUPPORT_ONLY_BAG = 429;
	    public const int FUNDAMENTAL_DATA_NOT_AVALIABLE = 430;
	    public const int INVALID_RESTOR_SIZE_AFTER_TAKING_PROFIT = 433;
	    public const int ORDER_SIZE_CAN_NOT_BE_ZERO = 434;
	    public const int ACCOUNT_MUST_BE_SPECIFIED = 435;
	    public const int ALLOCATION_MUST_BE_SPECIFIED = 436;
	    public const int ALGORITHM_DEFINITION_NOT_FOUND = 439;
	    public const int ALGORITHM_CAN_NOT_BE_MODIFIED = 440;
	    public const int ALGO_ATRIBUTES_VALIDATION_FAILED = 441;
	    public const int SPECIFIED_ALGORITHM_NOT_ALLOWED_FOR_THIS_ORDER = 442;
	    public const int UNKNOWN_ALGO_ATRIBUTE = 443;
	    public const int VOLATILITY_COMBO_ORDER_NOT_YET_ACKNOWLEDGED = 444;
	    public const int RFQ_FOR_ORDER_NO_LONGE_VALID = 445;
	    public const int MISSING_SCALE_ORDER_PROFIT_OFFSET = 446;
	    public const int MISSING_SCALE_PRICE_ADJUSTMENT = 447;
	    public const int INVALID_SCALE_PRICE_ADJUSTMENT_INTERVAL = 448;
	    public const int UNEXPECTED_SCALE_PRICE_ADJUSTMENT_AMOUNT = 449;
	    /// <summary>
	    /// 507 sits between the 400 band and the 10000 band and is the only code here from 504 to
	    /// 999.
	    /// </summary>
	    public const int BAD_MESSAGE_LENGTH = 507;
	    /// <summary>
	    /// The 10000 band covers combo, hedge and allocation checks; 10004, 10014, 10016 and 10017
	    /// have no constant.
	    /// </summary>
	    public const int CROSS_CURRENCY_COMBO_ERROR = 10000;
	    public const int CROSS_CURRENCY_VOL_ERROR = 10001;
	    public const int INVALID_NON_GUARANTEED_LEGS = 10002;
	    public const int IBSX_NOT_ALLOWED = 10003;
	    public const int READ_ONLY_MODELS = 10005;
	    public const int MISSING_PARENT_ORDER = 10006;
	    public const int INVALID_HEDGE_TYPE = 10007;
	    public const int INVALID_BETA_VALUE = 10008;
	    public const int INVALID_HEDGE_RATIO = 10009;
	    public const int INVALID_DELTA_HEDGE_ORDER = 10010;
	    public const int CURRENCY_NOT_SUPPORTED_FOR_SMART_COMBO = 10011;
	    public const int INVALID_ALLOCATION_PERCENTAGE = 10012;
	    public const int SMART_ROUTING_OPT_OUT_REQUIRED = 10013;
	    public const int TRADING_NOT_ALLOWED_IN_API = 10015;
	    /// <summary>
	    /// 10018 and 10019 are paired warnings, one for orders and one for trades.
	    /// </summary>
	    public const int ORDERS_USE_EV_WARNING = 10018;
	    public const int TRADES_USE_EV_WARNING = 10019;
	    public const int DISPLAY_SIZE_SHOULD_BE_SMALLER_THAN_ORDER_SIZE = 10020;
	    /// <summary>
	    /// 10090 and 10167 both concern market data subscriptions: the first covers part of a
	    /// request that is not subscribed, the second data shown delayed instead.
	    /// </summary>
	    public const int PART_OF_REQUESTED_MARKET_DATA_NOT_SUBSCRIBED = 10090;
	    public const int REQUESTED_MARKET_DATA_NOT_SUBSCRIBED_DISPLAYED_DELAYED = 10167;
    }
}
