/*
 * Listener contract whose statusChange receives an OMConnectionEvent.
 */
namespace com.prideren.omne.om
{
    internal interface OMConnectionListener
    {
        void statusChange(OMConnectionEvent oEvent);
    }
}
