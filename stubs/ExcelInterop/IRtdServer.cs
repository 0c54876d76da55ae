// Stand-in for Microsoft.Office.Interop.Excel.IRtdServer (Excel's real-time-data server
// interface). Excel (or a host standing in for it) calls these on an RTD server.
using System;

namespace Microsoft.Office.Interop.Excel
{
    public interface IRtdServer
    {
        int ServerStart(IRTDUpdateEvent CallbackObject);
        object ConnectData(int TopicID, ref Array Strings, ref bool GetNewValues);
        Array RefreshData(ref int TopicCount);
        void DisconnectData(int TopicID);
        int Heartbeat();
        void ServerTerminate();
    }
}
