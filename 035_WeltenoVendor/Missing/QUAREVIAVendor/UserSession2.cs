// Session messages of the web API that the repository's UserSession2 files lack (QUAREVIAVendor.Connection.cs, QUAREVIAVendor.Messaging.cs):
// log off, the server's logged-off notice, ping/pong, and the password messages LogonRoutineServer.cs names.
// Written from the callers; field numbers are this program's own.
using ProtoBuf;

namespace UserSession2
{
    [ProtoContract]
    public class Logoff
    {
        [ProtoMember(1)] public string TextMessage { get; set; }
    }

    [ProtoContract]
    public class LoggedOff
    {
        public enum LogoffReason
        {
            LogoffReasonByRequest = 1,
            LogoffReasonRedirected = 2,
            LogoffReasonForced = 3,
            LogoffReasonReassigned = 4,
        }

        [ProtoMember(1)] public uint logoff_reason { get; set; }
        [ProtoMember(2)] public string TextMessage { get; set; }
    }

    /// <summary>Either side may ping; the other answers with a <see cref="Pong"/> carrying the same token.</summary>
    [ProtoContract]
    public class Ping
    {
        [ProtoMember(1)] public string Token { get; set; }
        [ProtoMember(2)] public long PingUtcTime { get; set; }
    }

    [ProtoContract]
    public class Pong
    {
        [ProtoMember(1)] public string Token { get; set; }
        [ProtoMember(2)] public long PingUtcTime { get; set; }
        [ProtoMember(3)] public long PongUtcTime { get; set; }
    }
}

namespace UserSession2
{
    /// <summary>A step of the server's password routine (LogonRoutineServer.PasswordRequests); nothing reads its
    /// members here.</summary>
    [ProtoContract]
    public class PasswordRequest
    {
    }

    /// <summary>The client's answer to a <see cref="PasswordRequest"/> (PasswordChangeRoutineClient).</summary>
    [ProtoContract]
    public class PasswordResponse
    {
    }

    /// <summary>The outcome of a password change (PasswordChangeRoutineServer).</summary>
    [ProtoContract]
    public class PasswordChangeResult
    {
    }
}
