// The wire client's texts (LocalizationStrings) and log helper (LogFormattingHelper) that src/MelviRio/WSSClient.cs
// names; the part's resource of texts is absent, so each text is a marker made from its own name.
namespace MelviRio
{
    internal static class LocalizationStrings
    {
        internal static string AchAccsReqFailed => "{AchAccsReqFailed}";
        internal static string CancelOrdersFormat => "{CancelOrdersFormat}";
        internal static string ClosedWSS => "{ClosedWSS}";
        internal static string DisconnectedRemotely => "{DisconnectedRemotely}";
        internal static string Exception => "{Exception}";
        internal static string Exception24 => "{Exception24}";
        internal static string Exception25 => "{Exception25}";
        internal static string ExecuteActionFormat => "{ExecuteActionFormat}";
        internal static string FailedLoadPositions => "{FailedLoadPositions}";
        internal static string FailedToContractInfo => "{FailedToContractInfo}";
        internal static string FailedToLoadOrders => "{FailedToLoadOrders}";
        internal static string NewOrderFormat => "{NewOrderFormat}";
        internal static string OcoSending => "{OcoSending}";
        internal static string OrderCancelError => "{OrderCancelError}";
        internal static string OrderChangeError => "{OrderChangeError}";
        internal static string Ping => "{Ping}";
        internal static string PingBrokenByTimeout => "{PingBrokenByTimeout}";
        internal static string PingMsgReceived => "{PingMsgReceived}";
        internal static string PingTimeoutSuffix => "{PingTimeoutSuffix}";
        internal static string ReceivedRecords => "{ReceivedRecords}";
        internal static string RequestId => "{RequestId}";
        internal static string SeqClientId => "{SeqClientId}";
    }

    /// <summary>One-line log texts of wire messages, joined to the part's own ToLogString.</summary>
    internal static class LogFormattingHelper
    {
        internal static string DescribeSingular(ProtoProtocol.OrderInsertMsg order) => 낗.ProtocolExtensions.ToLogString(order);
        internal static string DescribeSingular(ProtoProtocol.OrderInfoMsg order) => 낗.ProtocolExtensions.ToLogString(order);
    }
}
