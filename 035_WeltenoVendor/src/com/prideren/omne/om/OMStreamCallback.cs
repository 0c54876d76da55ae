/*
 * Callback contract receiving a device name, an OMMessage and a context object.
 */
namespace com.prideren.omne.om
{
    internal interface OMStreamCallback : OMCallback
    {
        void OMcall(string sDeviceName, OMMessage oMsg, object oContext);
    }
}
