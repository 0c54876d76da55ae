/*
 * Listener contract receiving the lLastMsgRcvd value, the OmneChannel and a context object.
 */
namespace com.prideren.omne.omnechannel
{
    internal interface HeartbeatListener
    {
        void quietChannel(long lLastMsgRcvd, OmneChannel oChannel, object oContext);
    }
}
