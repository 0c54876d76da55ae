/*
 * Pairs a protocol order message with the id of the account it belongs to.
 */
using miriNex.ProtoFiles;

namespace miriNexV20Vendor
{
    internal class miriNexOrder
    {
        public ProtoOAOrder MetaData { get; set; }
        public long AccountId { get; set; }
    
    }
}
