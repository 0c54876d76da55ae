/*
 * Pairs a required leverage id with an ordered list of tiers, which protobuf-net serializes as
 * repeated tag 2.
 */
using System.Collections.Generic;
using ProtoBuf;

namespace miriNex.ProtoFiles
{
    [ProtoContract()]
    public class ProtoOADynamicLeverage : IExtensible
    {
        private IExtension __pbn__extensionData;

        IExtension IExtensible.GetExtensionObject(bool createIfMissing)
            => Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing);
        [ProtoMember(1, IsRequired = true)]
        public long leverageId {
            get;
            set;
        }

        /// <summary>
        /// Readonly and created up front, so Tiers is never null; an empty list writes no tier
        /// entries.
        /// </summary>
        private readonly List<ProtoOADynamicLeverageTier> __pbn__Tiers = new List<ProtoOADynamicLeverageTier>();

        [ProtoMember(2, Name = @"tiers")]
        public List<ProtoOADynamicLeverageTier> Tiers => __pbn__Tiers;
    }
}
