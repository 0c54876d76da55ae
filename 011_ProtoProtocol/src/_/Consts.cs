/*
 * Collects internal string constants in one class: display names for a set of firms, two values
 * used for authentication, and three settings group names. Each group name begins with a '#', a
 * number and a dot in front of its caption.
 */
namespace 낗
{
    class Consts
    {
        internal const string FIRM_ONE = "Firm One dxFeed";
        internal const string FIRM_TWO = "Firm Two";
        internal const string FIRM_THREE = "Firm Three dxFeed";
        internal const string FIRM_FOUR = "dxFeed Firm Four";
        internal const string FIRM_FIVE = "Firm Five";
        internal const string FIRM_SIX = "dxFeed Firm Six";
        internal const string FIRM_SEVEN = "dxFeed Firm Seven";
        internal const string FIRM_EIGHT = "dxFeed Firm Eight";
        internal const string FIRM_NINE = "Firm Nine";
        internal const string DXFEED_PROP = "dxFeed Prop";
        internal const string FIRM_TEN = "Firm Ten";
        internal const string FIRM_ELEVEN = "Firm Eleven";
        internal const string AUTH_URL = "https://auth.vendor.example/api/auth/token";
        internal const string CLIENT_SECRET = "<client-secret>";

        internal const string GROUP_GENERAL = "#10.General";
        internal const string GROUP_INFO = "#80.Info";
        internal const string GROUP_ACCOUNT_ACTIVITY = "#90.Account activity";
    }
}
