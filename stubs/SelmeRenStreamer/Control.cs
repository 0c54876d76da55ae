// Stand-in for the SelmeRen streamer client library: a control (non market-data) message of the stream,
// e.g. the login reply or a subscription acknowledgement.
namespace SelmeRen.Streamer.Message.Control
{
    public class CtrlMessage
    {
        public string Code { get; set; }
        public string Status { get; set; }
        public string Message { get; set; }

        public bool IsOk => string.Equals(Status, "ok", StringComparison.OrdinalIgnoreCase);

        public override string ToString() => $"{Code}: {Status} {Message}";
    }
}
