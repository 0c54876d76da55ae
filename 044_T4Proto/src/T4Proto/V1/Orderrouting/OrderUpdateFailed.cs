using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using Google.Protobuf;
using Google.Protobuf.Reflection;
using Google.Protobuf.WellKnownTypes;

namespace T4Proto.V1.Orderrouting
{
	[DebuggerDisplay("{ToString(),nq}")]
	public sealed class OrderUpdateFailed : IMessage<OrderUpdateFailed>, IMessage, IEquatable<OrderUpdateFailed>, IDeepCloneable<OrderUpdateFailed>, IBufferMessage
	{
		public const int UniqueIdFieldNumber = 1;

		public const int AccountIdFieldNumber = 2;

		public const int MarketIdFieldNumber = 3;

		public const int TimeFieldNumber = 4;

		public const int ExchangeTimeFieldNumber = 5;

		public const int ChangeFieldNumber = 6;

		public const int StatusFieldNumber = 7;

		public const int StatusDetailFieldNumber = 8;

		public const int ResponsePendingFieldNumber = 9;

		public const int TagClOrdIdFieldNumber = 10;

		public const int SequenceOrderFieldNumber = 11;

		private string uniqueId_ = "";

		private string accountId_ = "";

		private string marketId_ = "";

		private string statusDetail_ = "";

		private string tagClOrdId_ = "";
		private UnknownFieldSet _unknownFields;
		private T4Proto.V1.Common.OrderChange change_;
		private T4Proto.V1.Common.OrderStatus status_;
		private int sequenceOrder_;
		private static readonly MessageParser<OrderUpdateFailed> _parser = new MessageParser<OrderUpdateFailed>(()=> new OrderUpdateFailed());
		private Timestamp time_;
		private Timestamp exchangeTime_;
		private T4Proto.V1.Common.ResponsePending responsePending_;

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public static MessageParser<OrderUpdateFailed> Parser => _parser;

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public static MessageDescriptor Descriptor => OrderroutingReflection.Descriptor.MessageTypes[5];

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		MessageDescriptor IMessage.Descriptor => Descriptor;

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public OrderUpdateFailed()
		{
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public OrderUpdateFailed(OrderUpdateFailed other)
			: this()
		{
			uniqueId_ = other.uniqueId_;
			accountId_ = other.accountId_;
			marketId_ = other.marketId_;
			time_ = ((other.time_ != null) ? other.time_.Clone() : null);
			exchangeTime_ = ((other.exchangeTime_ != null) ? other.exchangeTime_.Clone() : null);
			change_ = other.change_;
			status_ = other.status_;
			statusDetail_ = other.statusDetail_;
			responsePending_ = other.responsePending_;
			tagClOrdId_ = other.tagClOrdId_;
			sequenceOrder_ = other.sequenceOrder_;
			_unknownFields = UnknownFieldSet.Clone(other._unknownFields);
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public OrderUpdateFailed Clone()
		{
			return new OrderUpdateFailed(this);
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public string UniqueId
		{
			get
			{
				return uniqueId_;
			}
			set
			{
				uniqueId_ = ProtoPreconditions.CheckNotNull(value, "value");
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public string AccountId
		{
			get
			{
				return accountId_;
			}
			set
			{
				accountId_ = ProtoPreconditions.CheckNotNull(value, "value");
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public string MarketId
		{
			get
			{
				return marketId_;
			}
			set
			{
				marketId_ = ProtoPreconditions.CheckNotNull(value, "value");
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public Timestamp Time
		{
			get
			{
				return time_;
			}
			set
			{
				time_ = value;
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public Timestamp ExchangeTime
		{
			get
			{
				return exchangeTime_;
			}
			set
			{
				exchangeTime_ = value;
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public T4Proto.V1.Common.OrderChange Change
		{
			get
			{
				return change_;
			}
			set
			{
				change_ = value;
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public T4Proto.V1.Common.OrderStatus Status
		{
			get
			{
				return status_;
			}
			set
			{
				status_ = value;
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public string StatusDetail
		{
			get
			{
				return statusDetail_;
			}
			set
			{
				statusDetail_ = ProtoPreconditions.CheckNotNull(value, "value");
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public T4Proto.V1.Common.ResponsePending ResponsePending
		{
			get
			{
				return responsePending_;
			}
			set
			{
				responsePending_ = value;
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public string TagClOrdId
		{
			get
			{
				return tagClOrdId_;
			}
			set
			{
				tagClOrdId_ = ProtoPreconditions.CheckNotNull(value, "value");
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public int SequenceOrder
		{
			get
			{
				return sequenceOrder_;
			}
			set
			{
				sequenceOrder_ = value;
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public override bool Equals(object other)
		{
			return Equals(other as OrderUpdateFailed);
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public bool Equals(OrderUpdateFailed other)
		{
			if (other == null)
			{
				return false;
			}
			if (other == this)
			{
				return true;
			}
			if (UniqueId != other.UniqueId)
			{
				return false;
			}
			if (AccountId != other.AccountId)
			{
				return false;
			}
			if (MarketId != other.MarketId)
			{
				return false;
			}
			if (!object.Equals(Time, other.Time))
			{
				return false;
			}
			if (!object.Equals(ExchangeTime, other.ExchangeTime))
			{
				return false;
			}
			if (Change != other.Change)
			{
				return false;
			}
			if (Status != other.Status)
			{
				return false;
			}
			if (StatusDetail != other.StatusDetail)
			{
				return false;
			}
			if (ResponsePending != other.ResponsePending)
			{
				return false;
			}
			if (TagClOrdId != other.TagClOrdId)
			{
				return false;
			}
			if (SequenceOrder != other.SequenceOrder)
			{
				return false;
			}
			return object.Equals(_unknownFields, other._unknownFields);
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public override int GetHashCode()
		{
			int hashCode = 1;
			if (UniqueId.Length != 0)
			{
				hashCode ^= UniqueId.GetHashCode();
			}
			if (AccountId.Length != 0)
			{
				hashCode ^= AccountId.GetHashCode();
			}
			if (MarketId.Length != 0)
			{
				hashCode ^= MarketId.GetHashCode();
			}
			if (time_ != null)
			{
				hashCode ^= Time.GetHashCode();
			}
			if (exchangeTime_ != null)
			{
				hashCode ^= ExchangeTime.GetHashCode();
			}
			if (Change != 0)
			{
				hashCode ^= Change.GetHashCode();
			}
			if (Status != 0)
			{
				hashCode ^= Status.GetHashCode();
			}
			if (StatusDetail.Length != 0)
			{
				hashCode ^= StatusDetail.GetHashCode();
			}
			if (ResponsePending != 0)
			{
				hashCode ^= ResponsePending.GetHashCode();
			}
			if (TagClOrdId.Length != 0)
			{
				hashCode ^= TagClOrdId.GetHashCode();
			}
			if (SequenceOrder != 0)
			{
				hashCode ^= SequenceOrder.GetHashCode();
			}
			if (_unknownFields != null)
			{
				hashCode ^= _unknownFields.GetHashCode();
			}
			return hashCode;
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public override string ToString()
		{
			return JsonFormatter.ToDiagnosticString(this);
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public void WriteTo(CodedOutputStream output)
		{
			output.WriteRawMessage(this);
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		void IBufferMessage.InternalWriteTo(ref WriteContext output)
		{
			if (UniqueId.Length != 0)
			{
				output.WriteRawTag(10);
				output.WriteString(UniqueId);
			}
			if (AccountId.Length != 0)
			{
				output.WriteRawTag(18);
				output.WriteString(AccountId);
			}
			if (MarketId.Length != 0)
			{
				output.WriteRawTag(26);
				output.WriteString(MarketId);
			}
			if (time_ != null)
			{
				output.WriteRawTag(34);
				output.WriteMessage(Time);
			}
			if (exchangeTime_ != null)
			{
				output.WriteRawTag(42);
				output.WriteMessage(ExchangeTime);
			}
			if (Change != 0)
			{
				output.WriteRawTag(48);
				output.WriteEnum((int)Change);
			}
			if (Status != 0)
			{
				output.WriteRawTag(56);
				output.WriteEnum((int)Status);
			}
			if (StatusDetail.Length != 0)
			{
				output.WriteRawTag(66);
				output.WriteString(StatusDetail);
			}
			if (ResponsePending != 0)
			{
				output.WriteRawTag(72);
				output.WriteEnum((int)ResponsePending);
			}
			if (TagClOrdId.Length != 0)
			{
				output.WriteRawTag(82);
				output.WriteString(TagClOrdId);
			}
			if (SequenceOrder != 0)
			{
				output.WriteRawTag(88);
				output.WriteInt32(SequenceOrder);
			}
			if (_unknownFields != null)
			{
				_unknownFields.WriteTo(ref output);
			}
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public int CalculateSize()
		{
			int num = 0;
			if (UniqueId.Length != 0)
			{
				num += 1 + CodedOutputStream.ComputeStringSize(UniqueId);
			}
			if (AccountId.Length != 0)
			{
				num += 1 + CodedOutputStream.ComputeStringSize(AccountId);
			}
			if (MarketId.Length != 0)
			{
				num += 1 + CodedOutputStream.ComputeStringSize(MarketId);
			}
			if (time_ != null)
			{
				num += 1 + CodedOutputStream.ComputeMessageSize(Time);
			}
			if (exchangeTime_ != null)
			{
				num += 1 + CodedOutputStream.ComputeMessageSize(ExchangeTime);
			}
			if (Change != 0)
			{
				num += 1 + CodedOutputStream.ComputeEnumSize((int)Change);
			}
			if (Status != 0)
			{
				num += 1 + CodedOutputStream.ComputeEnumSize((int)Status);
			}
			if (StatusDetail.Length != 0)
			{
				num += 1 + CodedOutputStream.ComputeStringSize(StatusDetail);
			}
			if (ResponsePending != 0)
			{
				num += 1 + CodedOutputStream.ComputeEnumSize((int)ResponsePending);
			}
			if (TagClOrdId.Length != 0)
			{
				num += 1 + CodedOutputStream.ComputeStringSize(TagClOrdId);
			}
			if (SequenceOrder != 0)
			{
				num += 1 + CodedOutputStream.ComputeInt32Size(SequenceOrder);
			}
			if (_unknownFields != null)
			{
				num += _unknownFields.CalculateSize();
			}
			return num;
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public void MergeFrom(OrderUpdateFailed other)
		{
			if (other == null)
			{
				return;
			}
			if (other.UniqueId.Length != 0)
			{
				UniqueId = other.UniqueId;
			}
			if (other.AccountId.Length != 0)
			{
				AccountId = other.AccountId;
			}
			if (other.MarketId.Length != 0)
			{
				MarketId = other.MarketId;
			}
			if (other.time_ != null)
			{
				if (time_ == null)
				{
					Time = new Timestamp();
				}
				Time.MergeFrom(other.Time);
			}
			if (other.exchangeTime_ != null)
			{
				if (exchangeTime_ == null)
				{
					ExchangeTime = new Timestamp();
				}
				ExchangeTime.MergeFrom(other.ExchangeTime);
			}
			if (other.Change != 0)
			{
				Change = other.Change;
			}
			if (other.Status != 0)
			{
				Status = other.Status;
			}
			if (other.StatusDetail.Length != 0)
			{
				StatusDetail = other.StatusDetail;
			}
			if (other.ResponsePending != 0)
			{
				ResponsePending = other.ResponsePending;
			}
			if (other.TagClOrdId.Length != 0)
			{
				TagClOrdId = other.TagClOrdId;
			}
			if (other.SequenceOrder != 0)
			{
				SequenceOrder = other.SequenceOrder;
			}
			_unknownFields = UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		public void MergeFrom(CodedInputStream input)
		{
			input.ReadRawMessage(this);
		}

		[DebuggerNonUserCode]
		[GeneratedCode("protoc", null)]
		void IBufferMessage.InternalMergeFrom(ref ParseContext input)
		{
			uint num;
			while ((num = input.ReadTag()) != 0)
			{
				if ((num & 7) == 4)
				{
					break;
				}
				switch (num)
				{
				default:
					_unknownFields = UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
					break;
				case 10u:
					UniqueId = input.ReadString();
					break;
				case 18u:
					AccountId = input.ReadString();
					break;
				case 26u:
					MarketId = input.ReadString();
					break;
				case 34u:
					if (time_ == null)
					{
						Time = new Timestamp();
					}
					input.ReadMessage(Time);
					break;
				case 42u:
					if (exchangeTime_ == null)
					{
						ExchangeTime = new Timestamp();
					}
					input.ReadMessage(ExchangeTime);
					break;
				case 48u:
					Change = (T4Proto.V1.Common.OrderChange)input.ReadEnum();
					break;
				case 56u:
					Status = (T4Proto.V1.Common.OrderStatus)input.ReadEnum();
					break;
				case 66u:
					StatusDetail = input.ReadString();
					break;
				case 72u:
					ResponsePending = (T4Proto.V1.Common.ResponsePending)input.ReadEnum();
					break;
				case 82u:
					TagClOrdId = input.ReadString();
					break;
				case 88u:
					SequenceOrder = input.ReadInt32();
					break;
				}
			}
		}
	}
}
