// Stand-in for Microsoft.Office.Interop.Excel.IRTDUpdateEvent: the callback an RTD server uses to
// tell Excel (or a host standing in for it) that new data is waiting.
namespace Microsoft.Office.Interop.Excel
{
    public interface IRTDUpdateEvent
    {
        void UpdateNotify();
        int HeartbeatInterval { get; set; }
        void Disconnect();
    }
}
