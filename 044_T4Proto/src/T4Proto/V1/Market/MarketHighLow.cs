using Google.Protobuf;
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using Google.Protobuf.Collections;
using Google.Protobuf.Reflection;
using Google.Protobuf.WellKnownTypes;
namespace T4Proto.V1.Market;

[DebuggerDisplay("{ToString(),nq}")]
public sealed class MarketHighLow : IMessage<MarketHighLow>, IMessage, IEquatable<MarketHighLow>, IDeepCloneable<MarketHighLow>, IBufferMessage
{
	private UnknownFieldSet _unknownFields;

	public const int MarketIdFieldNumber = 1;

	public const int OpenPriceFieldNumber = 2;

	private global::T4Proto.V1.Common.Price openPrice_;

	public const int HighPriceFieldNumber = 3;

	private global::T4Proto.V1.Common.Price highPrice_;

	public const int LowPriceFieldNumber = 4;

	private global::T4Proto.V1.Common.Price lowPrice_;

	public const int TradeDateFieldNumber = 5;

	private long tradeDate_;

	public const int TimeFieldNumber = 6;

	private Timestamp time_;

	public const int DelayedFieldNumber = 7;

	private bool delayed_;

	private static readonly MessageParser<MarketHighLow> _parser = new MessageParser<MarketHighLow>(() => new MarketHighLow());

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public static MessageParser<MarketHighLow> Parser => _parser;

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public static MessageDescriptor Descriptor => MarketReflection.Descriptor.MessageTypes[7];

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	MessageDescriptor IMessage.Descriptor => Descriptor;

	private string marketId_ = a.ba.넌냻();

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public MarketHighLow()
	{
	}

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public MarketHighLow(MarketHighLow other)
		: this()
	{
		marketId_ = other.marketId_;
		openPrice_ = ((other.openPrice_ != null) ? other.openPrice_.Clone() : null);
		highPrice_ = ((other.highPrice_ != null) ? other.highPrice_.Clone() : null);
		lowPrice_ = ((other.lowPrice_ != null) ? other.lowPrice_.Clone() : null);
		tradeDate_ = other.tradeDate_;
		time_ = ((other.time_ != null) ? other.time_.Clone() : null);
		delayed_ = other.delayed_;
		_unknownFields = UnknownFieldSet.Clone(other._unknownFields);
	}

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public MarketHighLow Clone()
	{
		return new MarketHighLow(this);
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
	public global::T4Proto.V1.Common.Price OpenPrice
	{
		get
		{
			return openPrice_;
		}
		set
		{
			openPrice_ = value;
		}
	}

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public global::T4Proto.V1.Common.Price HighPrice
	{
		get
		{
			return highPrice_;
		}
		set
		{
			highPrice_ = value;
		}
	}

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public global::T4Proto.V1.Common.Price LowPrice
	{
		get
		{
			return lowPrice_;
		}
		set
		{
			lowPrice_ = value;
		}
	}

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public long TradeDate
	{
		get
		{
			return tradeDate_;
		}
		set
		{
			tradeDate_ = value;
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
	public bool Delayed
	{
		get
		{
			return delayed_;
		}
		set
		{
			delayed_ = value;
		}
	}

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public override bool Equals(object other)
	{
		return Equals(other as MarketHighLow);
	}

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public bool Equals(MarketHighLow other)
	{
		if (other == null)
		{
			return false;
		}
		if (other == this)
		{
			return true;
		}
		if (MarketId != other.MarketId)
		{
			return false;
		}
		if (!object.Equals(OpenPrice, other.OpenPrice))
		{
			return false;
		}
		if (!object.Equals(HighPrice, other.HighPrice))
		{
			return false;
		}
		if (!object.Equals(LowPrice, other.LowPrice))
		{
			return false;
		}
		if (TradeDate != other.TradeDate)
		{
			return false;
		}
		if (!object.Equals(Time, other.Time))
		{
			return false;
		}
		if (Delayed != other.Delayed)
		{
			return false;
		}
		return object.Equals(_unknownFields, other._unknownFields);
	}

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public override int GetHashCode()
	{
		int num = 1;
		if (MarketId.Length != 0)
		{
			num ^= MarketId.GetHashCode();
		}
		if (openPrice_ != null)
		{
			num ^= OpenPrice.GetHashCode();
		}
		if (highPrice_ != null)
		{
			num ^= HighPrice.GetHashCode();
		}
		if (lowPrice_ != null)
		{
			num ^= LowPrice.GetHashCode();
		}
		if (TradeDate != 0L)
		{
			num ^= TradeDate.GetHashCode();
		}
		if (time_ != null)
		{
			num ^= Time.GetHashCode();
		}
		if (Delayed)
		{
			num ^= Delayed.GetHashCode();
		}
		if (_unknownFields != null)
		{
			num ^= _unknownFields.GetHashCode();
		}
		return num;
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
		if (MarketId.Length != 0)
		{
			output.WriteRawTag(10);
			output.WriteString(MarketId);
		}
		if (openPrice_ != null)
		{
			output.WriteRawTag(18);
			output.WriteMessage(OpenPrice);
		}
		if (highPrice_ != null)
		{
			output.WriteRawTag(26);
			output.WriteMessage(HighPrice);
		}
		if (lowPrice_ != null)
		{
			output.WriteRawTag(34);
			output.WriteMessage(LowPrice);
		}
		if (TradeDate != 0L)
		{
			output.WriteRawTag(40);
			output.WriteInt64(TradeDate);
		}
		if (time_ != null)
		{
			output.WriteRawTag(50);
			output.WriteMessage(Time);
		}
		if (Delayed)
		{
			output.WriteRawTag(56);
			output.WriteBool(Delayed);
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
		if (MarketId.Length != 0)
		{
			num += 1 + CodedOutputStream.ComputeStringSize(MarketId);
		}
		if (openPrice_ != null)
		{
			num += 1 + CodedOutputStream.ComputeMessageSize(OpenPrice);
		}
		if (highPrice_ != null)
		{
			num += 1 + CodedOutputStream.ComputeMessageSize(HighPrice);
		}
		if (lowPrice_ != null)
		{
			num += 1 + CodedOutputStream.ComputeMessageSize(LowPrice);
		}
		if (TradeDate != 0L)
		{
			num += 1 + CodedOutputStream.ComputeInt64Size(TradeDate);
		}
		if (time_ != null)
		{
			num += 1 + CodedOutputStream.ComputeMessageSize(Time);
		}
		if (Delayed)
		{
			num += 2;
		}
		if (_unknownFields != null)
		{
			num += _unknownFields.CalculateSize();
		}
		return num;
	}

	[DebuggerNonUserCode]
	[GeneratedCode("protoc", null)]
	public void MergeFrom(MarketHighLow other)
	{
		if (other == null)
		{
			return;
		}
		if (other.MarketId.Length != 0)
		{
			MarketId = other.MarketId;
		}
		if (other.openPrice_ != null)
		{
			if (openPrice_ == null)
			{
				OpenPrice = new global::T4Proto.V1.Common.Price();
			}
			OpenPrice.MergeFrom(other.OpenPrice);
		}
		if (other.highPrice_ != null)
		{
			if (highPrice_ == null)
			{
				HighPrice = new global::T4Proto.V1.Common.Price();
			}
			HighPrice.MergeFrom(other.HighPrice);
		}
		if (other.lowPrice_ != null)
		{
			if (lowPrice_ == null)
			{
				LowPrice = new global::T4Proto.V1.Common.Price();
			}
			LowPrice.MergeFrom(other.LowPrice);
		}
		if (other.TradeDate != 0L)
		{
			TradeDate = other.TradeDate;
		}
		if (other.time_ != null)
		{
			if (time_ == null)
			{
				Time = new Timestamp();
			}
			Time.MergeFrom(other.Time);
		}
		if (other.Delayed)
		{
			Delayed = other.Delayed;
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
			if ((num & 7u) == 4)
			{
				break;
			}
			switch (num)
			{
			default:
				_unknownFields = UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
				continue;
			case 10u:
				MarketId = input.ReadString();
				continue;
			case 18u:
				if (openPrice_ == null)
				{
					OpenPrice = new global::T4Proto.V1.Common.Price();
				}
				input.ReadMessage(OpenPrice);
				continue;
			case 26u:
				if (highPrice_ == null)
				{
					HighPrice = new global::T4Proto.V1.Common.Price();
				}
				input.ReadMessage(HighPrice);
				continue;
			case 34u:
				if (lowPrice_ == null)
				{
					LowPrice = new global::T4Proto.V1.Common.Price();
				}
				input.ReadMessage(LowPrice);
				continue;
			case 40u:
				TradeDate = input.ReadInt64();
				continue;
			case 50u:
				if (time_ == null)
				{
					Time = new Timestamp();
				}
				input.ReadMessage(Time);
				continue;
			case 56u:
				Delayed = input.ReadBool();
				continue;
			}
		}
	}
}
