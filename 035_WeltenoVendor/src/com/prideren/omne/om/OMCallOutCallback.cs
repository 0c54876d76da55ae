/*
 * Callback contract whose OMcall receives only a caller-supplied context object.
 */
namespace com.prideren.omne.om
{
    internal interface OMCallOutCallback : OMCallback
    {
        void OMcall(object oContext);
    }
}
