/*
 * Admin-port stream that counts as connected only while the socket is up and the latest stats line
 * carried the expected status. Connect clears that flag and sends two commands after opening;
 * incoming stats lines set it, and Disconnect clears it before closing.
 */
namespace IQFeedVendor.IQFeedApi
{
    internal class IQAdminStream : IQStream
    {
        private bool isServerConnected;

        public override bool Connected
        {
            get
            {
                return base.Connected && isServerConnected;
            }
        }

        public IQAdminStream() : base(IQPort.Admin) { }

        public override void ProcessMessage(string[] fields)
        {
            if (fields.Length == 0)
            {
                return;
            }

            // Lines with fewer than two fields, or with other leading markers, are dropped without
            // notice.
            if (fields.Length > 1 && fields[0] == a.g.낒냓() && fields[1] == a.g.낒냷())
            {
                var stats = new IQAdminStatsMessage(fields);
                // Every stats line updates the flag, so a later status change is reflected in
                // Connected.
                isServerConnected = stats.Status == a.g.냀();
                RaiseMessage(stats);
            }
        }

        public override bool Connect()
        {
            // Cleared first so a flag left from an earlier session cannot report Connected before
            // fresh stats arrive.
            isServerConnected = false;
            var connected = base.Connect();
            if (connected)
            {
                socket.Send(a.g.낒냌());
                socket.Send(a.g.낒냊());
            }
            return connected;
        }

        public override void Disconnect()
        {
            socket.Send(a.g.낒냛());
            isServerConnected = false;
            base.Disconnect();
        }
    }
}
