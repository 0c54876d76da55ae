// Stand-in for the R|API alert (com.prideren.rapi.AlertInfo): what happened to a connection or a session.
using System.Text;

namespace com.prideren.rapi
{
    public class AlertInfo
    {
        public AlertType AlertType { get; set; }

        /// <summary>Writes the alert as "name : value" lines into the buffer (the engine's log form).</summary>
        public void Dump(StringBuilder oBuf)
        {
            oBuf.Append("AlertType : ").Append(this.AlertType).AppendLine();
        }
    }
}
