/*
 * Describes a bracket strategy as a protobuf message: a TypeEnum, repeated stop and target
 * BracketParam legs, and trailing settings. BracketInsertMsg and OrderInsertMsg embed it as a
 * nested message. The Stops and Targets lists are created with the object and are never replaced,
 * so protobuf-net fills them by adding each leg it reads from the wire.
 */
using System.Collections.Generic;
using ProtoBuf;

namespace ProtoProtocol
{
    [ProtoContract]
    public class BracketStrategyParam : IExtensible
    {
        [ProtoContract]
        public enum TypeEnum
        {
            /// <summary>
            /// The ProtoEnum names set the member names used in a generated .proto schema; the wire
            /// carries only the numbers 0 to 5.
            /// </summary>
            [ProtoEnum(Name = "STOP_AND_TARGET")] StopAndTarget = 0,
            [ProtoEnum(Name = "STOP_AND_TARGET_STATIC")] StopAndTargetStatic = 1,
            [ProtoEnum(Name = "STOP")] Stop = 2,
            [ProtoEnum(Name = "STOP_STATIC")] StopStatic = 3,
            [ProtoEnum(Name = "TARGET")] Target = 4,
            [ProtoEnum(Name = "TARGET_STATIC")] TargetStatic = 5
        }

        [ProtoContract]
        public enum StopTrailingModeEnum
        {
            /// <summary>
            /// None is the zero value, so an unset trailing mode reads as None.
            /// </summary>
            None = 0,
            Breakeven = 1,
            Trailing = 2
        }

        private IExtension extensionObject;
        private TypeEnum _type;
        /// <summary>
        /// This list is readonly and never null; callers add legs through Stops.Add, because the
        /// property has no setter.
        /// </summary>
        private readonly List<BracketParam> _stops = new List<BracketParam>();
        private readonly List<BracketParam> _targets = new List<BracketParam>();
        private StopTrailingModeEnum _trailingMode;
        private int _trailingTicks;
        private int _trailingMinOffsetTicks;

        [ProtoMember(1)]
        public TypeEnum Type
        {
            get { return _type; }
            set { _type = value; }
        }

        /// <summary>
        /// This is a repeated message field: each leg is written as its own tag 2 entry, in list
        /// order, and an empty list writes nothing.
        /// </summary>
        [ProtoMember(2)]
        public List<BracketParam> Stops
        {
            get { return _stops; }
        }

        [ProtoMember(3)]
        public List<BracketParam> Targets
        {
            get { return _targets; }
        }

        [ProtoMember(4)]
        public StopTrailingModeEnum TrailingMode
        {
            get { return _trailingMode; }
            set { _trailingMode = value; }
        }

        /// <summary>
        /// TrailingTicks and TrailingMinOffsetTicks are plain varints; the class does not check
        /// them against TrailingMode.
        /// </summary>
        [ProtoMember(5)]
        public int TrailingTicks
        {
            get { return _trailingTicks; }
            set { _trailingTicks = value; }
        }

        [ProtoMember(6)]
        public int TrailingMinOffsetTicks
        {
            get { return _trailingMinOffsetTicks; }
            set { _trailingMinOffsetTicks = value; }
        }

        IExtension IExtensible.GetExtensionObject(bool s)
        {
            return Extensible.GetExtensionObject(ref extensionObject, s);
        }
    }
}
