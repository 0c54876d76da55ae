/*
 * Exposes the protected setChanged of its Observable base through a public change method.
 */
using com.prideren.omne.om;

namespace com.prideren.omne.ose
{
    /// <summary>
    /// Flasher
    /// </summary>
    internal class Flasher : Observable
    {
        public Flasher()
        {

        }

        public void change()
        {
            setChanged();
        }


    }
}
