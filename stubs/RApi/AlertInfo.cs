// Stand-in for the R|API alert (com.prideren.rapi.AlertInfo): what happened to a connection or a session.
using System.Text;

namespace com.prideren.rapi
{
    public class AlertInfo
    {
        public AlertType AlertType { get; set; }
        public ConnectionId ConnectionId { get; set; }
        public int RpCode { get; set; }
        public string Message { get; set; }

        /// <summary>Writes the alert as "name : value" lines into the buffer (the engine's log form).</summary>
        public void Dump(StringBuilder oBuf)
        {
            oBuf.Append("AlertType : ").Append(this.AlertType).AppendLine();
            oBuf.Append("ConnectionId : ").Append(this.ConnectionId).AppendLine();
            oBuf.Append("RpCode : ").Append(this.RpCode).AppendLine();
            oBuf.Append("Message : ").Append(this.Message).AppendLine();
        }
    }
}
