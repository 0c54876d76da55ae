// Stand-in for the R|API constants (com.prideren.rapi.Constants): the codes its orders, lines and reports carry. The
// values only need to differ from each other here; the vendor passes them through unchanged.
namespace com.prideren.rapi
{
    public static class Constants
    {
        public const int PRICE_ID_TRADE = 1;
        public const int PRICE_ID_BEST_BID = 2;
        public const int PRICE_ID_BEST_ASK = 3;

        public const string ACCOUNT_STATUS_ACTIVE = "active";
        public const string REMOVE_ACCOUNT_FROM_USER = "remove account from user";

        public const string BUY_SELL_TYPE_BUY = "B";
        public const string BUY_SELL_TYPE_SELL = "S";

        public const string ORDER_TYPE_MARKET = "market";
        public const string ORDER_TYPE_LIMIT = "limit";
        public const string ORDER_TYPE_STOP_MARKET = "stop market";
        public const string ORDER_TYPE_STOP_LIMIT = "stop limit";
        public const string ORDER_TYPE_MKT_IF_TOUCHED = "market if touched";
        public const string ORDER_TYPE_LMT_IF_TOUCHED = "limit if touched";
        public const string ORDER_TYPE_EXTERNAL = "external";

        public const string ORDER_DURATION_DAY = "day";
        public const string ORDER_DURATION_GTC = "gtc";
        public const string ORDER_DURATION_IOC = "ioc";
        public const string ORDER_DURATION_FOK = "fok";

        public const string ORDER_ENTRY_TYPE_AUTO = "auto";
        public const string ORDER_OPERATION_TYPE_FCA = "fca";
        public const string ORDER_OPERATION_TYPE_FOCCA = "focca";

        public const string BRACKET_TYPE_TARGET_AND_STOP = "target_and_stop";
        public const string BRACKET_TYPE_TARGET_ONLY = "target_only";
        public const string BRACKET_TYPE_STOP_ONLY = "stop_only";

        public const string REPORT_TYPE_SOD = "sod";
        public const string REPORT_TYPE_SOD_MODIFY = "sod modify";

        public const string LINE_STATUS_OPEN_PENDING = "open pending";
        public const string LINE_STATUS_ORDER_RECEIVED = "order received by welteno";
        public const string LINE_STATUS_ORDER_SENT_TO_EXCH = "order sent to exch";
        public const string LINE_STATUS_ORDER_RCVD_BY_EXCH_GWAY = "order received by exch gateway";
        public const string LINE_STATUS_TRIGGER_PENDING = "trigger pending";
        public const string LINE_STATUS_OPEN = "open";
        public const string LINE_STATUS_PARTIAL = "partial";
        public const string LINE_STATUS_COMPLETE = "complete";
        public const string LINE_STATUS_MODIFY_PENDING = "modify pending";
        public const string LINE_STATUS_MODIFY_RECEIVED = "modify received by welteno";
        public const string LINE_STATUS_MODIFY_SENT_TO_EXCH = "modification sent to exch";
        public const string LINE_STATUS_MODIFY_RCVD_BY_EXCH_GWAY = "modification received by exch gateway";
        public const string LINE_STATUS_MODIFIED = "modified";
        public const string LINE_STATUS_MODIFY_FAILED = "modify failed";
        public const string LINE_STATUS_MOD_TRIGGER_PENDING = "modify trigger pending";
        public const string LINE_STATUS_CANCEL_PENDING = "cancel pending";
        public const string LINE_STATUS_CANCEL_RECEIVED = "cancel received by welteno";
        public const string LINE_STATUS_CANCEL_SENT_TO_EXCH = "cancellation sent to exch";
        public const string LINE_STATUS_CANCEL_RCVD_BY_EXCH_GWAY = "cancellation received by exch gateway";
        public const string LINE_STATUS_CANCEL_FAILED = "cancel failed";

        public const string COMPLETION_REASON_FILL = "F";
        public const string COMPLETION_REASON_CANCEL = "C";
        public const string COMPLETION_REASON_REJECT = "R";
        public const string COMPLETION_REASON_FAILURE = "Failure";
        public const string COMPLETION_REASON_PFBC = "P";
        public const string COMPLETION_REASON_UNKNOWN = "U";
    }
}
