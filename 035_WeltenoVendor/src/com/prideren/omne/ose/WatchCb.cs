/*
 * Callback contract whose notify receives an OMNM, an integer type, a WatchInfo and a context.
 */
using com.prideren.omne.om;

namespace com.prideren.omne.ose
{
    internal interface WatchCb
    {
        void notify(OMNM oNM, int iType, WatchInfo oWatch, object oContext);
    }
}
