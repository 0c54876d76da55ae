using System;
using System.Runtime.Serialization;
using System.Text.Json.Serialization;

namespace QUAREVIAVendor
{
    /// <summary>
    /// Server File info item
    /// </summary>
    [DataContract]
    public sealed class ServerFileInfoItem
    {
        /// <summary>
        /// Item name
        /// </summary>
        [DataMember(Name = "name")]
        public string Name { get; set; }

        /// <summary>
        /// File | Directory
        /// </summary>
        [DataMember(Name = "type")]
        public string Type { get; set; }

        /// <summary>
        /// Last modification time
        /// </summary>
        [DataMember(Name = "mtime")]
        [JsonPropertyName("mtime")]
        public DateTime ModificationTime { get; set; }

        /// <summary>
        /// Item size (if its file)
        /// </summary>
        [DataMember(Name = "size")]
        public uint? Size { get; set; }
    }
}
