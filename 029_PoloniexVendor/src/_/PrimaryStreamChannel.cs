/*
 * Passes the value of a.aw.낒냯() to the base constructor and adds no members of its own.
 */
using Newtonsoft.Json;

namespace 낷
{
    class PrimaryStreamChannel : 낷냗
    {
        public PrimaryStreamChannel() : 
            base(a.aw.낒냯())
        {}
    }
}
