/*
 * Callback contract receiving a device name, an OMNM object and a context object.
 */
namespace com.prideren.omne.om
{
    internal interface OMNmCallback : OMCallback
    {
        void OMcall(string sDeviceName, OMNM oNm, object oContext);
    }
}
