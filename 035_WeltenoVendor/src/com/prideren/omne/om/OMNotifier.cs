/*
 * Contract with two hooks per device name: OMpreNotify and OMpostNotify.
 */
namespace com.prideren.omne.om
{
    internal interface OMNotifier
    {
        void OMpreNotify(string sDeviceName);

        void OMpostNotify(string sDeviceName);
    }
}
