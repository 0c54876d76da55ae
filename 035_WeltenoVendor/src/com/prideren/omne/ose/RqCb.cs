/*
 * Callback contract whose notify receives an OMRequest, an OMNM object and a context.
 */
using com.prideren.omne.om;

namespace com.prideren.omne.ose
{
    internal interface RqCb
    {
        void notify(OMRequest oRq, OMNM oNM, object oContext);
    }
}
