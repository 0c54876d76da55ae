/*
 * Contract with a single update method taking an Observable and an argument object.
 */
namespace com.prideren.omne.om
{
    internal interface Observer
    {
        void update(Observable o, object arg);
    }
}
