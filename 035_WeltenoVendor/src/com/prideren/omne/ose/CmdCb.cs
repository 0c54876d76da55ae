/*
 * Callback contract whose notify receives an integer command code and a context object.
 */
namespace com.prideren.omne.ose
{
    internal interface CmdCb
    {
        void notify(int iCmd, object oContext);
    }
}
