using System.IO;
using ProtoBuf;

namespace VisualStudioExtension.TransportProtocol
{
    /// <summary>
    /// A message the Visual Studio extension sends the platform's VS link (Tests/Hooks/VSExtensionConnector). The
    /// extension's protocol is absent from the repository: written from the link's use, protobuf with the message's
    /// kind as its included subtype.
    /// </summary>
    [ProtoContract]
    [ProtoInclude(10, typeof(MessageVSStartDebugStrategy))]
    [ProtoInclude(11, typeof(MessageVSStartDebugIndicator))]
    [ProtoInclude(12, typeof(MessageVSStopDebug))]
    public abstract class VSCustomMessageBase
    {
        public static VSCustomMessageBase FromProtoBufBytes(byte[] data)
        {
            using var stream = new MemoryStream(data);
            return Serializer.Deserialize<VSCustomMessageBase>(stream);
        }
    }

    /// <summary>Debug a strategy: its key and where the debugging console listens.</summary>
    [ProtoContract]
    public sealed class MessageVSStartDebugStrategy : VSCustomMessageBase
    {
        [ProtoMember(1)] public string StrategyKey { get; set; }
        [ProtoMember(2)] public string ConsoleIpAddress { get; set; }
        [ProtoMember(3)] public int ConsolePort { get; set; }
    }

    /// <summary>Debug an indicator: its key.</summary>
    [ProtoContract]
    public sealed class MessageVSStartDebugIndicator : VSCustomMessageBase
    {
        [ProtoMember(1)] public string IndicatorKey { get; set; }
    }

    /// <summary>Stop debugging a script.</summary>
    [ProtoContract]
    public sealed class MessageVSStopDebug : VSCustomMessageBase
    {
        [ProtoMember(1)] public string ScriptKey { get; set; }
    }
}
