/*
 * Data contracts for a serialized correction list: an "Items" array whose entries each pair an
 * "OldItems" string array with a "NewItems" string array.
 */
using System.Runtime.Serialization;

namespace QUAREVIAVendor
{
    [DataContract]
    public sealed class AllowedSymbolsFilesCorrection
    {
        [DataMember(Name = "Items")]
        public AllowedSymbolsFilesCorrectionItem[] Items { get; set; }
    }


    [DataContract]
    public sealed class AllowedSymbolsFilesCorrectionItem
    {
        [DataMember(Name = "OldItems")]
        public string[] OldItems { get; set; }

        [DataMember(Name = "NewItems")]
        public string[] NewItems { get; set; }
    }
}
