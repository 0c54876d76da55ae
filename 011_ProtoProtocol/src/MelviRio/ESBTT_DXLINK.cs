/*
 * Holds client-side state and request models for a trading connection. Order and Position are
 * built from server info messages and then kept current by their Update methods, which copy fields
 * from later messages about the same order or position. Order also tracks its attached stop-loss
 * and take-profit brackets by bracket id. OrderRequestParametersBuilder and OrderRequestParameters
 * carry inputs for new and modified orders, and both store quantity signed by side. The
 * authentication models map to JSON through System.Text.Json property names, CharMemoryComparer
 * compares character memory by content, and EnumValue pairs an enum member's name with its value
 * and its ulong form.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Net.Http;
using System.Collections.Concurrent;
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Buffers;
using TradingPlatform.BusinessLayer;
using ProtoProtocol;
using MelviRio;
using ProtoBuf;

namespace MelviRio
{
    /// <summary>
    /// Mirror of one server order. The constructor fixes the identity fields from the first
    /// message, and Update(OrderInfoMsg) refreshes the mutable ones, so every later message for
    /// this order should go to the same instance.
    /// </summary>
    internal class Order
    {
        public OrderStatus Status { get; private set; }
        /// <summary>
        /// Fill delta since the previous Update. For example, FilledQty 3 followed by a message
        /// with FilledQty 5 gives 2. Canceled messages leave it at its last value.
        /// </summary>
        public int LastTradeQty { get; internal set; }
        public long SeqServerId { get; private set; }
        public long ContractId { get; }
        public string SymbolId { get; }
        public long AccountId { get; }
        public Side Side { get; }
        public long OrderId { get; }
        public string UniqueOrderId { get; }
        public long LinkedGroupId { get; private set; }
        public string OrderTypeId { get; }
        public ProtoProtocol.OrderTypeEnum OrderType { get; }

        public int FilledQty { get; private set; }
        public double Price { get; private set; }
        public double LimitPrice { get; private set; }
        public double AveragePrice { get; private set; }
        public double PendingQty { get; private set; }
        /// <summary>
        /// Both parts are stored as absolute values by Update, so a signed server quantity does not
        /// make this sum mix signs.
        /// </summary>
        public double TotalQty => PendingQty + FilledQty;


        /// <summary>
        /// Brackets attached to this order, keyed by bracket id and changed only through
        /// Update(BracketInfoMsg).
        /// </summary>
        public IDictionary<long, BracketInfoMsg> StopLossList { get; }
        public IDictionary<long, BracketInfoMsg> TakeProfitList { get; }

        public Order(OrderInfoMsg s)
        {
            ContractId = s.ContractId;
            SymbolId = s.FeedSymbol;
            AccountId = s.AccNumber;
            SeqServerId = s.SeqServerId;
            Side = s.ToSide();
            OrderTypeId = s.OrderType.ToStr();
            OrderType = s.OrderType;
            OrderId = s.OrgServerId;
            // Built from OrgServerId rather than SeqServerId, so the key stays fixed while
            // SeqServerId changes on later updates.
            UniqueOrderId = UniqueIdHelper.GetOrderId(s.AccNumber, s.OrgServerId);
            LinkedGroupId = s.OcoLinkedGroupId;
            StopLossList = new Dictionary<long, BracketInfoMsg>();
            TakeProfitList = new Dictionary<long, BracketInfoMsg>();
        }

        internal void Update(OrderInfoMsg s)
        {
            // An ErrorModify message keeps the last known status, but its quantities and prices
            // are still copied below unless the state is Canceled.
            if (s.OrderState != OrderInfoMsg.OrderStateEnum.ErrorModify)
            {
                Status = s.ToTerminalStatus();
            }

            // Canceled messages update only Status. Quantities, prices, SeqServerId and the OCO
            // group keep their last values.
            if (s.OrderState == OrderInfoMsg.OrderStateEnum.Canceled)
                return;

            // Must run before FilledQty is overwritten because it needs the old value. The server
            // quantity may be signed, so the new value is taken as an absolute value to match the
            // stored one.
            LastTradeQty = Math.Abs(s.FilledQty) - FilledQty;

            FilledQty = Math.Abs(s.FilledQty);
            PendingQty = Math.Abs(s.PendingQty);
            Price = s.OrderPrice;
            AveragePrice = s.AvgPrice;
            LimitPrice = s.OrderLimitPrice;
            SeqServerId = s.SeqServerId;

            // Picks up an OCO group id that the server assigns or changes after the order was
            // created.
            if (LinkedGroupId != s.OcoLinkedGroupId)
            {
                LinkedGroupId = s.OcoLinkedGroupId;
            }

        }

        /// <summary>
        /// Created and ModifyCompleted both upsert by BracketId, so a repeated message replaces the
        /// stored one. Cancelled removes the entry, and removing an unknown id does nothing. Any
        /// other state is ignored.
        /// </summary>
        internal void Update(BracketInfoMsg s)
        {
            switch (s.BracketState)
            {
                case BracketInfoMsg.BracketStateEnum.Created:
                case BracketInfoMsg.BracketStateEnum.ModifyCompleted:
                    if (s.IsTarget)
                    {
                        TakeProfitList[s.BracketId] = s;
                    }
                    else
                    {
                        StopLossList[s.BracketId] = s;
                    }

                    break;
                case BracketInfoMsg.BracketStateEnum.Cancelled:
                    if (s.IsTarget)
                    {
                        TakeProfitList.Remove(s.BracketId);
                    }
                    else
                    {
                        StopLossList.Remove(s.BracketId);
                    }

                    break;
            }
        }
    }

    /// <summary>
    /// Mirror of one position for an account and contract. Id is the contract id, so within an
    /// account, positions are told apart by contract.
    /// </summary>
    internal class Position
    {
        public long ContractId { get; }
        public string SymbolId { get; }
        public long AccountId { get; }
        public long Id => ContractId;
        public string TerminalUniquePosId => UniqueIdHelper.GetPositionId(AccountId, ContractId);

        public int Quantity { get; private set; }
        public double Price { get; private set; }
        public double DailyFee { get; private set; }
        public double OpenPl { get; private set; }
        /// <summary>
        /// Needs both a nonzero quantity and a nonzero open price, so a message with a quantity but
        /// a zero price still counts as not opened.
        /// </summary>
        public bool IsOpened => Quantity != 0 && Price != 0;
        public Side Side => Quantity.ToSide();

        public Position(PositionInfoMsg s)
        {
            ContractId = s.ContractId;
            SymbolId = s.FeedSymbol;
            AccountId = s.AccNumber;
        }

        /// <summary>
        /// Copies each of open price, quantity, daily commissions and open P/L that differs from
        /// the stored value, using exact equality for the doubles. Returns true if at least one
        /// field changed, so a caller can tell whether anything moved.
        /// </summary>
        internal bool Update(PositionInfoMsg s)
        {
            bool needUpdate = false;
            if (Price != s.OpenPrice)
            {
                Price = s.OpenPrice;
                needUpdate = true;
            }

            if (Quantity != s.OpenQuantity)
            {
                Quantity = (int)s.OpenQuantity;
                needUpdate = true;
            }


            if (DailyFee != s.DailyCommissions)
            {
                DailyFee = s.DailyCommissions;
                needUpdate = true;
            }


            if (OpenPl != s.OpenPl)
            {
                OpenPl = s.OpenPl;
                needUpdate = true;
            }

            return needUpdate;
        }
    }

    /// <summary>
    /// Modify request for an existing order, identified by account and original server id. Price,
    /// TriggerPrice and Quantity stay null unless set, and NeedUpdateParentOrder is true only when
    /// at least one of them is set.
    /// </summary>
    internal class OrderRequestParameters
    {
        public long ContractId { get; }

        public long OrgServerId { get; }
        public long AccNumber { get; }


        public int? Quantity { get; private set; }
        public int? NewSeqClientId { get; set; }

        public double? Price { get; set; }
        public double? TriggerPrice { get; set; }

        /// <summary>
        /// Brackets to change, keyed by bracket id. NeedModifyBrackets is true as soon as one entry
        /// exists.
        /// </summary>
        public IDictionary<long, BracketParam> ModifyBrackets { get; }

        /// <summary>
        /// Both insert lists start empty, and NeedPlaceBrackets reads their counts.
        /// </summary>
        public IList<BracketParam> InsertStopBrackets { get; internal set; }
        public IList<BracketParam> InsertTargetBrackets { get; internal set; }

        public bool NeedUpdateParentOrder => Price != null || TriggerPrice != null || Quantity != null;
        public bool NeedPlaceBrackets => InsertStopBrackets.Count > 0 || InsertTargetBrackets.Count > 0;

        public bool NeedModifyBrackets => ModifyBrackets.Count > 0;


        public OrderRequestParameters(long contractId, long accountId, long orgServerId)
        {
            ContractId = contractId;
            AccNumber = accountId;
            OrgServerId = orgServerId;

            ModifyBrackets = new Dictionary<long, BracketParam>();
            InsertStopBrackets = new List<BracketParam>();
            InsertTargetBrackets = new List<BracketParam>();
        }

        /// <summary>
        /// Stores quantity signed by side: Buy 5 becomes 5, and any other side gives -5.
        /// </summary>
        internal void SetQuantity(TradingPlatform.BusinessLayer.Side side, int qty)
        {
            Quantity = side == TradingPlatform.BusinessLayer.Side.Buy ? qty : -qty;
        }
    }

    /// <summary>
    /// Collects parameters for a new order. Each instance takes the next client sequence id when it
    /// is constructed.
    /// </summary>
    internal class OrderRequestParametersBuilder
    {
        /// <summary>
        /// Shared by all builders and incremented with Interlocked, so concurrent constructions get
        /// distinct, increasing ids, and the first builder gets 1.
        /// </summary>
        private static int SharedSeqClientId;

        public IList<BracketParam> StopLossList { get; }
        public IList<BracketParam> TakeProfitList { get; }

        public long ContractId { get; }
        public int SeqClientId { get; private set; }
        public int Quantity { get; }
        public ProtoProtocol.OrderTypeEnum OrderType { get; }
        public long AccountId { get; }

        public double Price { get; private set; }
        public double TriggerPrice { get; private set; }

        public OrderRequestParametersBuilder(long accountId, long contractId, TradingPlatform.BusinessLayer.Side side, int qty, ProtoProtocol.OrderTypeEnum type)
        {
            AccountId = accountId;
            ContractId = contractId;
            // Same sign rule as OrderRequestParameters.SetQuantity, so Sell 3 is stored as -3.
            Quantity = side == TradingPlatform.BusinessLayer.Side.Buy ? qty : -qty;
            OrderType = type;
            SeqClientId = Interlocked.Increment(ref SharedSeqClientId);

            StopLossList = new List<BracketParam>();
            TakeProfitList = new List<BracketParam>();
        }

        /// <summary>
        /// Market orders leave Price and TriggerPrice at 0.
        /// </summary>
        internal static OrderRequestParametersBuilder CreateMarket(long accountId, long contractId, TradingPlatform.BusinessLayer.Side side, int qty)
        {
            return new OrderRequestParametersBuilder(accountId, contractId, side, qty, ProtoProtocol.OrderTypeEnum.Market);
        }

        internal static OrderRequestParametersBuilder CreateLimit(long accountId, long contractId, TradingPlatform.BusinessLayer.Side side, double price, int qty)
        {
            // The object initializer can set Price despite its private setter because the factory
            // is inside the class.
            return new OrderRequestParametersBuilder(accountId, contractId, side, qty, ProtoProtocol.OrderTypeEnum.Limit) { Price = price };
        }

        internal static OrderRequestParametersBuilder CreateStop(long accountId, long contractId, TradingPlatform.BusinessLayer.Side side, double price, int qty)
        {
            return new OrderRequestParametersBuilder(accountId, contractId, side, qty, ProtoProtocol.OrderTypeEnum.Stop) { Price = price };
        }

        /// <summary>
        /// Only this factory sets TriggerPrice. The other order types leave it at 0.
        /// </summary>
        internal static OrderRequestParametersBuilder CreateStopLimit(long accountId, long contractId, TradingPlatform.BusinessLayer.Side side, double price, double triggerPrice, int qty)
        {
            return new OrderRequestParametersBuilder(accountId, contractId, side, qty, ProtoProtocol.OrderTypeEnum.StopLimit)
            { Price = price, TriggerPrice = triggerPrice };
        }

    }

    /// <summary>
    /// Common shape for plugin responses: each subclass decides what success means and exposes a
    /// message.
    /// </summary>
    internal abstract class BasePluginResponse
    {
        internal abstract bool IsSuccess { get; }
        internal abstract string Message { get; set; }
    }
}

namespace MelviRio
{
    /// <summary>
    /// Serialized with the lowercase JSON names given in the attributes.
    /// </summary>
    internal class AuthenticationRequestModel
    {
        [JsonPropertyName("login")]
        public string Login { get; set; }
        [JsonPropertyName("password")]
        public string Password { get; set; }
        [JsonPropertyName("withDetails")]
        public bool WithDetails { get; set; }
        [JsonPropertyName("version")]
        public ClientVersion Version { get; set; }
        [JsonPropertyName("environment")]
        public ServerEnvironment Environment { get; set; }
    }

    internal class AuthenticationResponseModel : BasePluginResponse
    {
        [JsonPropertyName("status")]
        public string Status { get; set; }
        [JsonPropertyName("reason")]
        public string Reason { get; set; }
        [JsonPropertyName("token")]
        public string Token { get; set; }
        [JsonPropertyName("details")]
        public string[] Details { get; set; }
        /// <summary>
        /// Has no JSON name attribute and a non-public setter, so default System.Text.Json
        /// deserialization leaves it null. Only code in this assembly can assign it.
        /// </summary>
        public string Wss { get; internal set; }


        /// <summary>
        /// Success is an exact, case-sensitive string match on Status, and a null Status is
        /// compared without throwing.
        /// </summary>
        internal override bool IsSuccess => Status == a.k.낒낰();
        /// <summary>
        /// Reads and writes Reason, so setting Message replaces the server's reason text.
        /// </summary>
        internal override string Message { get => Reason; set => Reason = value; }
    }
}

namespace MelviRio.API.JsonConverters
{
    /// <summary>
    /// Lets ReadOnlyMemory&lt;char&gt; keys, such as slices of a larger buffer, work in
    /// dictionaries by comparing their characters instead of the memory reference.
    /// </summary>
    public class CharMemoryComparer : IEqualityComparer<ReadOnlyMemory<char>>
    {
        private readonly StringComparison _comparisonType;

        public static CharMemoryComparer OrdinalIgnoreCase { get; } = new CharMemoryComparer(StringComparison.OrdinalIgnoreCase);

        public static CharMemoryComparer Ordinal { get; } = new CharMemoryComparer(StringComparison.Ordinal);

        private CharMemoryComparer(StringComparison comparisonType)
        {
            _comparisonType = comparisonType;
        }

        public bool Equals(ReadOnlyMemory<char> x, ReadOnlyMemory<char> y) => x.Span.Equals(y.Span, _comparisonType);

        /// <summary>
        /// Hashes with the same comparison type as Equals, so two slices that are equal ignoring
        /// case also hash the same under OrdinalIgnoreCase.
        /// </summary>
        public int GetHashCode(ReadOnlyMemory<char> obj) => string.GetHashCode(obj.Span, _comparisonType);
    }
}

namespace MelviRio
{
    /// <summary>
    /// Holds an enum member's name as character memory, the typed value, and the value widened to
    /// ulong.
    /// </summary>
    internal readonly record struct EnumValue<T>(ReadOnlyMemory<char> name, T value, ulong UInt64Value)
    where T : struct, Enum
    {
        /// <summary>
        /// Builds a record-style text from fixed prefix pieces, then the members, a space and a
        /// closing brace.
        /// </summary>
        public override string ToString()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(a.k.넇());
            sb.Append(a.k.냾());
            // PrintMembers always returns true, so the space before the brace is always added.
            if (PrintMembers(sb))
            {
                sb.Append(' ');
            }

            sb.Append('}');
            return sb.ToString();
        }

        /// <summary>
        /// Writes name, value and UInt64Value, each after a label piece. name.ToString() copies the
        /// memory into a new string.
        /// </summary>
        bool PrintMembers(StringBuilder builder)
        {
            builder.Append(a.k.낖());
            builder.Append(name.ToString());
            builder.Append(a.k.넃());
            builder.Append(value.ToString());
            builder.Append(a.k.냔());
            builder.Append(UInt64Value.ToString());
            return true;
        }

        /// <summary>
        /// Lets the struct be deconstructed as (name, value, UInt64Value).
        /// </summary>
        public void Deconstruct(out ReadOnlyMemory<char> name, out T value, out ulong UInt64Value)
        {
            name = this.name;
            value = this.value;
            UInt64Value = this.UInt64Value;
        }
    }

}
