/*
 * Callback contract receiving two long counts, lMsgs and lBytes, plus a context object.
 */
namespace com.prideren.omne.omnechannel
{
    internal interface EndOfRecordCB
    {
        void endOfRcd(long lMsgs, long lBytes, object oContext);
    }
}
