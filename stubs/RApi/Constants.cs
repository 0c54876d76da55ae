// Stand-in for the R|API constants (com.prideren.rapi.Constants): the price ids a trigger can watch. The values only
// need to differ from each other here; the vendor passes them through unchanged.
namespace com.prideren.rapi
{
    public static class Constants
    {
        public const int PRICE_ID_TRADE = 1;
        public const int PRICE_ID_BEST_BID = 2;
        public const int PRICE_ID_BEST_ASK = 3;
    }
}
