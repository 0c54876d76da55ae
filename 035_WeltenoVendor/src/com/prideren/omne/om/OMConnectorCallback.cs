/*
 * Callback contract receiving a device name, an OMServerStream and a context object.
 */
namespace com.prideren.omne.om
{
    internal interface OMConnectorCallback : OMCallback
    {
        void OMcall(string sDeviceName, OMServerStream oServer, object oContext);
    }
}
