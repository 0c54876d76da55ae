/*
 * Holds at most one payload out of six kinds (account position, account update, account details,
 * account currency, market details, multi-order update) and moves it to and from the protobuf wire
 * format. The payload lives in payload_, and payloadCase_ records which kind it is. Every setter
 * writes both fields together, and every getter checks the case before casting. Writing emits only
 * the active payload under its tag, then any unknown fields. Parsing reads tags until the input
 * ends and rebuilds the payload, while Clone and MergeFrom copy or combine the payload and the
 * unknown fields of another instance.
 */
namespace T4Proto.V1.Account;

[global::System.Diagnostics.DebuggerDisplay("{ToString(),nq}")]
public sealed class AccountSnapshotMessage : global::Google.Protobuf.IMessage<AccountSnapshotMessage>, global::Google.Protobuf.IMessage, global::System.IEquatable<AccountSnapshotMessage>, global::Google.Protobuf.IDeepCloneable<AccountSnapshotMessage>, global::Google.Protobuf.IBufferMessage
{
	/// <summary>
	/// Each value equals the protobuf field number of its payload, so the wire tags and the hash
	/// below can be derived from it; None (0) means no payload is set.
	/// </summary>
	public enum PayloadOneofCase
	{
		None = 0,
		AccountPosition = 3,
		AccountUpdate = 4,
		AccountDetails = 5,
		AccountCurrency = 6,
		MarketDetails = 7,
		OrderUpdateMulti = 8
	}

	public const int AccountPositionFieldNumber = 3;

	public const int AccountUpdateFieldNumber = 4;

	public const int AccountDetailsFieldNumber = 5;

	public const int AccountCurrencyFieldNumber = 6;

	public const int MarketDetailsFieldNumber = 7;

	public const int OrderUpdateMultiFieldNumber = 8;

	/// <summary>
	/// Stays null until parsing meets a tag not handled below or a merge brings some in; it is
	/// written back out and counted in size, equality and hash.
	/// </summary>
	private global::Google.Protobuf.UnknownFieldSet _unknownFields;
	/// <summary>
	/// Holds whichever payload is active, typed as object because all six share this one slot; it
	/// is only read through a getter that first checks payloadCase_.
	/// </summary>
	private object payload_;
	private PayloadOneofCase payloadCase_;

	/// <summary>
	/// Creates an empty instance for each parse, which the library then fills through
	/// InternalMergeFrom.
	/// </summary>
	private static readonly global::Google.Protobuf.MessageParser<AccountSnapshotMessage> _parser = new global::Google.Protobuf.MessageParser<AccountSnapshotMessage>(() => new AccountSnapshotMessage());

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public static global::Google.Protobuf.MessageParser<AccountSnapshotMessage> Parser => _parser;

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public static global::Google.Protobuf.Reflection.MessageDescriptor Descriptor => global::T4Proto.V1.Account.AccountReflection.Descriptor.MessageTypes[6];

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	global::Google.Protobuf.Reflection.MessageDescriptor global::Google.Protobuf.IMessage.Descriptor => Descriptor;

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public AccountSnapshotMessage()
	{
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public AccountSnapshotMessage(AccountSnapshotMessage other)
		: this()
	{
		// Only the active payload is cloned, since the six properties share one slot and at most
		// one can be non-null; with None nothing is copied.
		switch (other.PayloadCase)
		{
		case PayloadOneofCase.AccountPosition:
			AccountPosition = other.AccountPosition.Clone();
			break;
		case PayloadOneofCase.AccountUpdate:
			AccountUpdate = other.AccountUpdate.Clone();
			break;
		case PayloadOneofCase.AccountDetails:
			AccountDetails = other.AccountDetails.Clone();
			break;
		case PayloadOneofCase.AccountCurrency:
			AccountCurrency = other.AccountCurrency.Clone();
			break;
		case PayloadOneofCase.MarketDetails:
			MarketDetails = other.MarketDetails.Clone();
			break;
		case PayloadOneofCase.OrderUpdateMulti:
			OrderUpdateMulti = other.OrderUpdateMulti.Clone();
			break;
		}
		// The unknown fields are copied along with the payload, so the new instance gets its own
		// set.
		_unknownFields = global::Google.Protobuf.UnknownFieldSet.Clone(other._unknownFields);
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public AccountSnapshotMessage Clone()
	{
		return new AccountSnapshotMessage(this);
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public AccountPosition AccountPosition
	{
		get
		{
			// Returning null for an inactive case keeps the cast below from running on a payload
			// of another type.
			if (payloadCase_ != PayloadOneofCase.AccountPosition)
			{
				return null;
			}
			return (AccountPosition)payload_;
		}
		set
		{
			// Assigning any payload replaces whatever was active, whatever its kind.
			payload_ = value;
			// A null value sets the case to None even when another kind was active: with
			// AccountPosition set, assigning AccountUpdate = null leaves payload_ null and the
			// case None, so AccountPosition is gone as well.
			payloadCase_ = ((value != null) ? PayloadOneofCase.AccountPosition : PayloadOneofCase.None);
		}
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public AccountUpdate AccountUpdate
	{
		get
		{
			if (payloadCase_ != PayloadOneofCase.AccountUpdate)
			{
				return null;
			}
			return (AccountUpdate)payload_;
		}
		set
		{
			payload_ = value;
			payloadCase_ = ((value != null) ? PayloadOneofCase.AccountUpdate : PayloadOneofCase.None);
		}
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public AccountDetails AccountDetails
	{
		get
		{
			if (payloadCase_ != PayloadOneofCase.AccountDetails)
			{
				return null;
			}
			return (AccountDetails)payload_;
		}
		set
		{
			payload_ = value;
			payloadCase_ = ((value != null) ? PayloadOneofCase.AccountDetails : PayloadOneofCase.None);
		}
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public AccountCurrency AccountCurrency
	{
		get
		{
			if (payloadCase_ != PayloadOneofCase.AccountCurrency)
			{
				return null;
			}
			return (AccountCurrency)payload_;
		}
		set
		{
			payload_ = value;
			payloadCase_ = ((value != null) ? PayloadOneofCase.AccountCurrency : PayloadOneofCase.None);
		}
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public global::T4Proto.V1.Market.MarketDetails MarketDetails
	{
		get
		{
			if (payloadCase_ != PayloadOneofCase.MarketDetails)
			{
				return null;
			}
			return (global::T4Proto.V1.Market.MarketDetails)payload_;
		}
		set
		{
			payload_ = value;
			payloadCase_ = ((value != null) ? PayloadOneofCase.MarketDetails : PayloadOneofCase.None);
		}
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public global::T4Proto.V1.Orderrouting.OrderUpdateMulti OrderUpdateMulti
	{
		get
		{
			if (payloadCase_ != PayloadOneofCase.OrderUpdateMulti)
			{
				return null;
			}
			return (global::T4Proto.V1.Orderrouting.OrderUpdateMulti)payload_;
		}
		set
		{
			payload_ = value;
			payloadCase_ = ((value != null) ? PayloadOneofCase.OrderUpdateMulti : PayloadOneofCase.None);
		}
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public PayloadOneofCase PayloadCase => payloadCase_;

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public void ClearPayload()
	{
		// Both fields are reset, so every getter returns null and the message writes no payload.
		payloadCase_ = PayloadOneofCase.None;
		payload_ = null;
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public override bool Equals(object other)
	{
		return Equals(other as AccountSnapshotMessage);
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public bool Equals(AccountSnapshotMessage other)
	{
		if (other == null)
		{
			return false;
		}
		if ((object)other == this)
		{
			return true;
		}
		// An inactive getter returns null on both sides and object.Equals(null, null) is true, so
		// only the active payload decides these checks; the case and the unknown fields must also
		// match.
		if (!object.Equals(AccountPosition, other.AccountPosition))
		{
			return false;
		}
		if (!object.Equals(AccountUpdate, other.AccountUpdate))
		{
			return false;
		}
		if (!object.Equals(AccountDetails, other.AccountDetails))
		{
			return false;
		}
		if (!object.Equals(AccountCurrency, other.AccountCurrency))
		{
			return false;
		}
		if (!object.Equals(MarketDetails, other.MarketDetails))
		{
			return false;
		}
		if (!object.Equals(OrderUpdateMulti, other.OrderUpdateMulti))
		{
			return false;
		}
		if (PayloadCase != other.PayloadCase)
		{
			return false;
		}
		return object.Equals(_unknownFields, other._unknownFields);
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public override int GetHashCode()
	{
		// Starts at 1, XORs in the hash of the active payload, then the case number, then the
		// unknown fields if any; for AccountDetails with payload hash h and no unknown fields the
		// result is 1 ^ h ^ 5.
		int num = 1;
		if (payloadCase_ == PayloadOneofCase.AccountPosition)
		{
			num ^= AccountPosition.GetHashCode();
		}
		if (payloadCase_ == PayloadOneofCase.AccountUpdate)
		{
			num ^= AccountUpdate.GetHashCode();
		}
		if (payloadCase_ == PayloadOneofCase.AccountDetails)
		{
			num ^= AccountDetails.GetHashCode();
		}
		if (payloadCase_ == PayloadOneofCase.AccountCurrency)
		{
			num ^= AccountCurrency.GetHashCode();
		}
		if (payloadCase_ == PayloadOneofCase.MarketDetails)
		{
			num ^= MarketDetails.GetHashCode();
		}
		if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti)
		{
			num ^= OrderUpdateMulti.GetHashCode();
		}
		num ^= (int)payloadCase_;
		if (_unknownFields != null)
		{
			num ^= _unknownFields.GetHashCode();
		}
		return num;
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public override string ToString()
	{
		return global::Google.Protobuf.JsonFormatter.ToDiagnosticString(this);
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public void WriteTo(global::Google.Protobuf.CodedOutputStream output)
	{
		output.WriteRawMessage(this);
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	void global::Google.Protobuf.IBufferMessage.InternalWriteTo(ref global::Google.Protobuf.WriteContext output)
	{
		if (payloadCase_ == PayloadOneofCase.AccountPosition)
		{
			// The tag is (field number << 3) | 2, with wire type 2 meaning length-delimited: field
			// 3 gives 26, and fields 4 to 8 give 34, 42, 50, 58 and 66 below.
			output.WriteRawTag(26);
			output.WriteMessage(AccountPosition);
		}
		if (payloadCase_ == PayloadOneofCase.AccountUpdate)
		{
			output.WriteRawTag(34);
			output.WriteMessage(AccountUpdate);
		}
		if (payloadCase_ == PayloadOneofCase.AccountDetails)
		{
			output.WriteRawTag(42);
			output.WriteMessage(AccountDetails);
		}
		if (payloadCase_ == PayloadOneofCase.AccountCurrency)
		{
			output.WriteRawTag(50);
			output.WriteMessage(AccountCurrency);
		}
		if (payloadCase_ == PayloadOneofCase.MarketDetails)
		{
			output.WriteRawTag(58);
			output.WriteMessage(MarketDetails);
		}
		if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti)
		{
			output.WriteRawTag(66);
			output.WriteMessage(OrderUpdateMulti);
		}
		if (_unknownFields != null)
		{
			// Unknown fields go last, after the payload, so fields read from the input but not
			// understood still reach the output.
			_unknownFields.WriteTo(ref output);
		}
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public int CalculateSize()
	{
		int num = 0;
		if (payloadCase_ == PayloadOneofCase.AccountPosition)
		{
			// The 1 counts the one-byte tag, since field numbers up to 15 fit a single varint
			// byte; ComputeMessageSize adds the length prefix to the nested message's size.
			num += 1 + global::Google.Protobuf.CodedOutputStream.ComputeMessageSize(AccountPosition);
		}
		if (payloadCase_ == PayloadOneofCase.AccountUpdate)
		{
			num += 1 + global::Google.Protobuf.CodedOutputStream.ComputeMessageSize(AccountUpdate);
		}
		if (payloadCase_ == PayloadOneofCase.AccountDetails)
		{
			num += 1 + global::Google.Protobuf.CodedOutputStream.ComputeMessageSize(AccountDetails);
		}
		if (payloadCase_ == PayloadOneofCase.AccountCurrency)
		{
			num += 1 + global::Google.Protobuf.CodedOutputStream.ComputeMessageSize(AccountCurrency);
		}
		if (payloadCase_ == PayloadOneofCase.MarketDetails)
		{
			num += 1 + global::Google.Protobuf.CodedOutputStream.ComputeMessageSize(MarketDetails);
		}
		if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti)
		{
			num += 1 + global::Google.Protobuf.CodedOutputStream.ComputeMessageSize(OrderUpdateMulti);
		}
		if (_unknownFields != null)
		{
			num += _unknownFields.CalculateSize();
		}
		return num;
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public void MergeFrom(AccountSnapshotMessage other)
	{
		// A null source leaves this instance unchanged.
		if (other == null)
		{
			return;
		}
		// When this instance already holds the same kind, the source's payload is merged into it;
		// otherwise the getter returns null, so a new payload of the source's kind replaces
		// whatever was active. For example, this holding AccountPosition and the source holding
		// AccountUpdate ends with AccountUpdate only. With None in the source the payload is left
		// alone.
		switch (other.PayloadCase)
		{
		case PayloadOneofCase.AccountPosition:
			if (AccountPosition == null)
			{
				AccountPosition = new AccountPosition();
			}
			AccountPosition.MergeFrom(other.AccountPosition);
			break;
		case PayloadOneofCase.AccountUpdate:
			if (AccountUpdate == null)
			{
				AccountUpdate = new AccountUpdate();
			}
			AccountUpdate.MergeFrom(other.AccountUpdate);
			break;
		case PayloadOneofCase.AccountDetails:
			if (AccountDetails == null)
			{
				AccountDetails = new AccountDetails();
			}
			AccountDetails.MergeFrom(other.AccountDetails);
			break;
		case PayloadOneofCase.AccountCurrency:
			if (AccountCurrency == null)
			{
				AccountCurrency = new AccountCurrency();
			}
			AccountCurrency.MergeFrom(other.AccountCurrency);
			break;
		case PayloadOneofCase.MarketDetails:
			if (MarketDetails == null)
			{
				MarketDetails = new global::T4Proto.V1.Market.MarketDetails();
			}
			MarketDetails.MergeFrom(other.MarketDetails);
			break;
		case PayloadOneofCase.OrderUpdateMulti:
			if (OrderUpdateMulti == null)
			{
				OrderUpdateMulti = new global::T4Proto.V1.Orderrouting.OrderUpdateMulti();
			}
			OrderUpdateMulti.MergeFrom(other.OrderUpdateMulti);
			break;
		}
		// Unknown fields are combined instead of replaced, so those from both instances are kept.
		_unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	public void MergeFrom(global::Google.Protobuf.CodedInputStream input)
	{
		input.ReadRawMessage(this);
	}

	[global::System.Diagnostics.DebuggerNonUserCode]
	[global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
	void global::Google.Protobuf.IBufferMessage.InternalMergeFrom(ref global::Google.Protobuf.ParseContext input)
	{
		uint num;
		// ReadTag returns 0 at the end of the input, which ends the loop.
		while ((num = input.ReadTag()) != 0)
		{
			// Wire type 4 marks the end of a group, so parsing stops there and leaves the
			// enclosing reader to continue.
			if ((num & 7) == 4)
			{
				break;
			}
			switch (num)
			{
			default:
				// Any tag not handled below, including another wire type on a known field number,
				// is stored in the unknown fields instead of being dropped.
				_unknownFields = global::Google.Protobuf.UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
				break;
			case 26u:
			{
				// A fresh payload is built and seeded with the current one when it is of the same
				// kind, so repeated occurrences of field 3 on the wire combine; assigning it then
				// makes it the active payload, replacing any other kind parsed earlier.
				global::T4Proto.V1.Account.AccountPosition accountPosition = new global::T4Proto.V1.Account.AccountPosition();
				if (payloadCase_ == PayloadOneofCase.AccountPosition)
				{
					accountPosition.MergeFrom(AccountPosition);
				}
				input.ReadMessage(accountPosition);
				AccountPosition = accountPosition;
				break;
			}
			case 34u:
			{
				// Same pattern for field 4: repeats of it merge, and any earlier payload of
				// another kind is replaced.
				global::T4Proto.V1.Account.AccountUpdate accountUpdate = new global::T4Proto.V1.Account.AccountUpdate();
				if (payloadCase_ == PayloadOneofCase.AccountUpdate)
				{
					accountUpdate.MergeFrom(AccountUpdate);
				}
				input.ReadMessage(accountUpdate);
				AccountUpdate = accountUpdate;
				break;
			}
			case 42u:
			{
				// Same pattern for field 5 and the account details payload.
				global::T4Proto.V1.Account.AccountDetails accountDetails = new global::T4Proto.V1.Account.AccountDetails();
				if (payloadCase_ == PayloadOneofCase.AccountDetails)
				{
					accountDetails.MergeFrom(AccountDetails);
				}
				input.ReadMessage(accountDetails);
				AccountDetails = accountDetails;
				break;
			}
			case 50u:
			{
				// Same pattern for field 6 and the account currency payload.
				global::T4Proto.V1.Account.AccountCurrency accountCurrency = new global::T4Proto.V1.Account.AccountCurrency();
				if (payloadCase_ == PayloadOneofCase.AccountCurrency)
				{
					accountCurrency.MergeFrom(AccountCurrency);
				}
				input.ReadMessage(accountCurrency);
				AccountCurrency = accountCurrency;
				break;
			}
			case 58u:
			{
				// Same pattern for field 7, whose payload type comes from the Market namespace.
				global::T4Proto.V1.Market.MarketDetails marketDetails = new global::T4Proto.V1.Market.MarketDetails();
				if (payloadCase_ == PayloadOneofCase.MarketDetails)
				{
					marketDetails.MergeFrom(MarketDetails);
				}
				input.ReadMessage(marketDetails);
				MarketDetails = marketDetails;
				break;
			}
			case 66u:
			{
				// Same pattern for field 8, whose payload type comes from the Orderrouting
				// namespace; this is the last payload kind handled before the loop reads the next
				// tag.
				global::T4Proto.V1.Orderrouting.OrderUpdateMulti orderUpdateMulti = new global::T4Proto.V1.Orderrouting.OrderUpdateMulti();
				if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti)
				{
					orderUpdateMulti.MergeFrom(OrderUpdateMulti);
				}
				input.ReadMessage(orderUpdateMulti);
				OrderUpdateMulti = orderUpdateMulti;
				break;
			}
			}
		}
	}
}
