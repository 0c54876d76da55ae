namespace IQFeedVendor.IQFeedApi
{
    using IQFeedClient;

    /// <summary>The local port an IQStream opens; its counterpart in SocketChannel (written from IQStream/IQAdminStream).</summary>
    internal enum IQPort
    {
        Level1,
        Lookup,
        Level2,
        Admin
    }

    /// <summary>
    /// The socket under IQStream: the part's IQFeedSocket (same Connect/Send/Disconnect/Connected/MessageReceived),
    /// opened on the channel that the IQPort names.
    /// </summary>
    internal sealed class IQSocket : IQFeedSocket
    {
        public IQSocket(IQPort port) : base(port switch
        {
            IQPort.Level1 => SocketChannel.Level1,
            IQPort.Lookup => SocketChannel.Lookup,
            IQPort.Level2 => SocketChannel.Level2,
            _ => SocketChannel.Admin
        })
        {
        }
    }

    /// <summary>A line IQStream writes: the named form of IQFeedClient.IQFeedRequest.</summary>
    internal abstract class IQRequest : IQFeedRequest
    {
    }

    /// <summary>Base of the messages IQStream raises.</summary>
    internal abstract class IQMessage
    {
    }

    /// <summary>A message that answers one request, carrying its id.</summary>
    internal abstract class IQRequestMessage : IQMessage
    {
        public long RequestId;
    }

    /// <summary>Field parsers of the IQFeedApi messages: null for empty or unparsable text.</summary>
    internal static class IQParser
    {
        private static readonly System.Globalization.CultureInfo Inv = System.Globalization.CultureInfo.InvariantCulture;

        public static int? ParseInt(string s) => int.TryParse(s, System.Globalization.NumberStyles.Integer, Inv, out var v) ? v : null;

        public static long? ParseLong(string s) => long.TryParse(s, System.Globalization.NumberStyles.Integer, Inv, out var v) ? v : null;

        public static double? ParseDouble(string s) => double.TryParse(s, System.Globalization.NumberStyles.Float, Inv, out var v) ? v : null;

        public static DateTime? ParseDateTime(string s) => DateTime.TryParse(s, Inv, System.Globalization.DateTimeStyles.None, out var v) ? v : null;

        public static int? ParseHexInt(string s) => int.TryParse(s, System.Globalization.NumberStyles.HexNumber, Inv, out var v) ? v : null;

        public static TimeSpan? ParseTimeSpan(string s) => TimeSpan.TryParse(s, Inv, out var v) ? v : null;

        /// <summary>Feed times are exchange-local (see MsgDataConverter); they are given back as UTC.</summary>
        public static DateTime? ConvertTime(DateTime? time) => ((DateTime?)time).ParseStockDateTime();
    }
}
