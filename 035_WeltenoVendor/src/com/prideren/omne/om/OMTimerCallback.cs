/*
 * Callback contract taking a device name and a context object, the same shape as
 * OMOpenCloseCallback.
 */
namespace com.prideren.omne.om
{
    internal interface OMTimerCallback : OMCallback
    {
        void OMcall(string sDeviceName, object oContext);
    }
}
