/*
 * Defines the requests a client can send: each names its channel through SocketType and builds its
 * text through RawData. LevelOneConnector.Send routes on SocketType alone, and for the Lookup
 * channel it also needs the request to be a LookupRequest, whose RequestId keys a socket of its
 * own. The concrete classes differ in prefix and in the order of the fields they join with
 * a.g.낒남().
 */
namespace IQFeedClient
{
    internal abstract class IQFeedRequest
    {
        public abstract SocketChannel SocketType { get; }

        /// <summary>
        /// Recomputed on every read from the current property values, so set those before reading
        /// it.
        /// </summary>
        public abstract string RawData { get; }
    }

    internal abstract class LookupRequest : IQFeedRequest
    {
        public abstract LookupResponseType ResponceType { get; }

        /// <summary>
        /// Must be unique among Lookup-channel requests in flight, since LevelOneConnector keys its
        /// per-request sockets on it.
        /// </summary>
        public long RequestId { get; set; }
    }

    internal class SelectFieldsRequest : IQFeedRequest
    {
        public string[] FieldNames { get; set; }

        /// <summary>
        /// A null FieldNames makes string.Join throw when RawData is read; an empty array leaves
        /// just the prefix.
        /// </summary>
        public override string RawData => a.g.낒날() + string.Join(a.g.낒남(), FieldNames);

        public override SocketChannel SocketType => SocketChannel.Level1;
    }

    internal class AdminCommandRequest : IQFeedRequest
    {
        public override string RawData => a.g.낒낺();

        public override SocketChannel SocketType => SocketChannel.Admin;
    }

    internal abstract class ChainRequest : LookupRequest
    {
        public string Symbol { get; set; }

        public string MonthCodes { get; set; }

        public string Years { get; set; }

        public int? NearMonths { get; set; }

        /// <summary>
        /// Chain requests use the shared chains socket, so their RequestId doesn't pick a socket in
        /// LevelOneConnector.
        /// </summary>
        public override SocketChannel SocketType => SocketChannel.Chains;
    }

    internal class FutureChainRequest : ChainRequest
    {
        public override LookupResponseType ResponceType => LookupResponseType.FutureChain;

        /// <summary>
        /// Fields in order: Symbol, MonthCodes, Years, NearMonths, RequestId; a null NearMonths
        /// becomes an empty field, so two separators end up side by side before the id.
        /// </summary>
        public override string RawData => $"{a.g.낭냪()}{Symbol}{a.g.낒남()}{MonthCodes}{a.g.낒남()}{Years}{a.g.낒남()}{NearMonths}{a.g.낒남()}{RequestId}";
    }

    internal class SpreadChainRequest : ChainRequest
    {
        public override LookupResponseType ResponceType => LookupResponseType.FutureChain;

        public override string RawData => $"{a.g.낭냟()}{Symbol}{a.g.낒남()}{MonthCodes}{a.g.낒남()}{Years}{a.g.낒남()}{NearMonths}{a.g.낒남()}{RequestId}";
    }

    internal class OptionChainRequest : ChainRequest
    {
        public string PutsCalls { get; set; }

        public override LookupResponseType ResponceType => LookupResponseType.OptionChain;

        /// <summary>
        /// Same layout as the future chain with PutsCalls inserted right after Symbol.
        /// </summary>
        public override string RawData => $"{a.g.낭넑()}{Symbol}{a.g.낒남()}{PutsCalls}{a.g.낒남()}{MonthCodes}{a.g.낒남()}{Years}{a.g.낒남()}{NearMonths}{a.g.낒남()}{RequestId}";
    }

    internal class EquityOptionChainRequest : ChainRequest
    {
        public string PutsCalls { get; set; }

        public string FilterType { get; set; }

        public string FilterValueOne { get; set; }

        public string FilterValueTwo { get; set; }

        public string IncludeNonStandardOptions { get; set; }

        public override LookupResponseType ResponceType => LookupResponseType.OptionChain;

        /// <summary>
        /// Unlike the other chains this leaves out Years, adds three filter fields after
        /// NearMonths, and puts RequestId before IncludeNonStandardOptions rather than last.
        /// </summary>
        public override string RawData => $"{a.g.낭낵()}{Symbol}{a.g.낒남()}{PutsCalls}{a.g.낒남()}{MonthCodes}{a.g.낒남()}{NearMonths}{a.g.낒남()}{FilterType}{a.g.낒남()}{FilterValueOne}{a.g.낒남()}{FilterValueTwo}{a.g.낒남()}{RequestId}{a.g.낒남()}{IncludeNonStandardOptions}";
    }

    internal abstract class SearchRequest : LookupRequest
    {
        public string SearchString { get; set; }

        /// <summary>
        /// Lookup channel, so each subclass gets its own socket per RequestId in
        /// LevelOneConnector.Send.
        /// </summary>
        public override SocketChannel SocketType => SocketChannel.Lookup;
    }

    internal class MarketsLookupRequest : LookupRequest
    {
        public override SocketChannel SocketType => SocketChannel.Lookup;

        public override LookupResponseType ResponceType => LookupResponseType.Markets;

        /// <summary>
        /// Index {1} is the prefix and {0} the id, so RequestId 7 produces the prefix followed by
        /// "7" with no separator.
        /// </summary>
        public override string RawData => string.Format("{1}{0}", RequestId, a.g.낭냎());
    }

    internal class SecurityTypesLookupRequest : LookupRequest
    {
        public override SocketChannel SocketType => SocketChannel.Lookup;

        public override LookupResponseType ResponceType => LookupResponseType.SecurityTypes;

        public override string RawData => string.Format("{1}{0}", RequestId, a.g.낭낰());
    }

    internal class TradeConditionsLookupRequest : LookupRequest
    {
        public override SocketChannel SocketType => SocketChannel.Lookup;

        public override LookupResponseType ResponceType => LookupResponseType.TradeConditions;

        public override string RawData => string.Format("{1}{0}", RequestId, a.g.낭낣());
    }

    internal class CodesLookupRequest : LookupRequest
    {
        public override SocketChannel SocketType => SocketChannel.Lookup;

        public override LookupResponseType ResponceType => LookupResponseType.Codes;

        public override string RawData => string.Format("{1}{0}", RequestId, a.g.낭냯());
    }
}
