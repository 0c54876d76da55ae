/*
 * Callback contract receiving a device name and a caller-supplied context object.
 */
namespace com.prideren.omne.om
{
    internal interface OMOpenCloseCallback : OMCallback
    {
        void OMcall(string sDeviceName, object oContext);
    }
}
