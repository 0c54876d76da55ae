/*
 * Differs from PrimaryStreamChannel only in passing the value of a.aw.낒낣() to the base
 * constructor.
 */
using Newtonsoft.Json;

namespace 낷
{
    class SecondaryStreamChannel : 낷냗
    {
        public SecondaryStreamChannel() : 
            base(a.aw.낒낣())
        {}
    }
}
