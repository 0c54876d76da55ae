// Stand-in for the R|API administration callbacks (com.prideren.rapi.AdmCallbacks): the engine calls Alert for each
// connection/login alert of its administration session. A caller overrides the callbacks it wants.
namespace com.prideren.rapi
{
    public abstract class AdmCallbacks
    {
        public virtual void Alert(AlertInfo oInfo)
        {
        }
    }
}
