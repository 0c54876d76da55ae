/*
 * Defines protobuf-net message contracts for three kinds of historical bar (Renko, range and tick)
 * and for a volume profile request, its parameters and its report. Most optional scalar members
 * keep their value in a private nullable field. The public property reads that field through
 * GetValueOrDefault, a ShouldSerialize method tells the serializer whether to write it, and a
 * Reset method sets it back to absent. The tag numbers in the ProtoMember attributes, not the
 * order of declaration, fix the wire layout, so a tag must not change once data has been written
 * with it. Fields with tags a class does not declare are kept in that class's extension object
 * when read, so they survive a read-and-write round trip.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using Protobuf = global::ProtoBuf;

namespace Historical2
{
  /// <summary>
  /// One Renko bar as sent on the wire. It holds a time, an index and a trade date, four ordinary
  /// scaled prices, a separate pair of renko high and low prices, a direction flag, volume members
  /// and a continuation segment. protobuf-net writes only the members whose presence check is true
  /// or whose reference is not null.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class RenkoBar : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// Storage for fields whose tags this class does not declare. It stays null until protobuf-net
    /// asks for it with createIfMissing set to true, which happens when reading meets such a field.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// This is an explicit interface implementation, so it is not callable on a RenkoBar variable
    /// without a cast to IExtensible. The field is passed by ref so Extensible.GetExtensionObject
    /// can create and store the object in place. With createIfMissing false it may return null when
    /// no unknown field has been seen.
    /// </summary>
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    
    /// <summary>
    /// Tag 1 uses ZigZag, which maps signed values so that small magnitudes stay short: 0 is
    /// written as 0, -1 as 1, 1 as 2 and -2 as 3. A negative number therefore costs a few bytes
    /// instead of the ten that a plain negative varint takes. The SuppressMessage attributes on
    /// this and the other members only silence analyzer rules CA1062 and CA2243 and have no effect
    /// on serialization.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = false
      , Name=@"bar_utc_time"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long BarUtcTime
    {
             // Returns 0 when the field was never set or was reset. A 0 here therefore cannot tell
             // an absent time from one sent as 0; ShouldSerializeBarUtcTime is the way to tell
             // them apart.
             get { return __pbn__BarUtcTime.GetValueOrDefault()
          ; } 
             // Any assignment, 0 included, makes the member present, so it is written on the next
             // serialize.
             set { __pbn__BarUtcTime = value; }
     }

    /// <summary>
    /// A null value means absent. The property, the presence check and the reset all read or write
    /// only this field, so it alone decides whether tag 1 is emitted.
    /// </summary>
    private long? __pbn__BarUtcTime;
    /// <summary>
    /// protobuf-net finds this method by the name ShouldSerialize followed by the property name,
    /// and skips the member when it returns false. If the property is renamed and this method is
    /// not, the two names no longer match and the member would be written by the serializer's
    /// default rule instead.
    /// </summary>
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeBarUtcTime()
    { return __pbn__BarUtcTime != null; }
    /// <summary>
    /// Sets the member back to absent. Afterwards the getter returns 0 and
    /// ShouldSerializeBarUtcTime returns false, so tag 1 is left out of the output.
    /// </summary>
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetBarUtcTime()
    { __pbn__BarUtcTime = null; }
    
    /// <summary>
    /// Index is 32-bit and also uses ZigZag. For example, an index of 5 is written as 10, which
    /// fits in one byte, and an index of -3 is written as 5.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false
      , Name=@"index"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public int Index
    {
             // As with the time, an unset index reads as 0, the same value as a real first index
             // of 0.
             get { return __pbn__Index.GetValueOrDefault()
          ; } 
             set { __pbn__Index = value; }
     }

    /// <summary>
    /// int? matches the 32-bit property. A long cannot be assigned to Index without an explicit
    /// cast, and that cast drops the upper bits.
    /// </summary>
    private int? __pbn__Index;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeIndex()
    { return __pbn__Index != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetIndex()
    { __pbn__Index = null; }
    
    /// <summary>
    /// Tag 3 follows the same nullable pattern. A message read without tag 3 leaves TradeDate at 0
    /// and ShouldSerializeTradeDate false.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false
      , Name=@"trade_date"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long TradeDate
    {
             get { return __pbn__TradeDate.GetValueOrDefault()
          ; } 
             set { __pbn__TradeDate = value; }
     }

    /// <summary>
    /// Assigning 0 to TradeDate turns this field into a non-null 0, so the zero is then written
    /// rather than omitted.
    /// </summary>
    private long? __pbn__TradeDate;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeTradeDate()
    { return __pbn__TradeDate != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetTradeDate()
    { __pbn__TradeDate = null; }
    
    /// <summary>
    /// The prices are kept as whole long numbers, not floating point. Tags 4 to 7 hold open, high,
    /// low and close, and each uses ZigZag so that a negative value stays compact.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, IsRequired = false
      , Name=@"scaled_open_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledOpenPrice
    {
             get { return __pbn__ScaledOpenPrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledOpenPrice = value; }
     }

    /// <summary>
    /// Each price has its own nullable field, so a bar can carry some prices and omit others. An
    /// omitted price reads as 0 rather than failing.
    /// </summary>
    private long? __pbn__ScaledOpenPrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledOpenPrice()
    { return __pbn__ScaledOpenPrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledOpenPrice()
    { __pbn__ScaledOpenPrice = null; }
    
    /// <summary>
    /// The high at tag 5 is stored exactly as given. Nothing in this class compares it with the
    /// other prices.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, IsRequired = false
      , Name=@"scaled_high_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledHighPrice
    {
             get { return __pbn__ScaledHighPrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledHighPrice = value; }
     }

    private long? __pbn__ScaledHighPrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledHighPrice()
    { return __pbn__ScaledHighPrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledHighPrice()
    { __pbn__ScaledHighPrice = null; }
    
    /// <summary>
    /// Nothing here checks that the low is at most the high, or that open and close lie between
    /// them. Each price is accepted independently.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, IsRequired = false
      , Name=@"scaled_low_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledLowPrice
    {
             get { return __pbn__ScaledLowPrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledLowPrice = value; }
     }

    private long? __pbn__ScaledLowPrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledLowPrice()
    { return __pbn__ScaledLowPrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledLowPrice()
    { __pbn__ScaledLowPrice = null; }
    
    /// <summary>
    /// The close at tag 7 ends the block of ordinary prices that RangeBar shares tag for tag.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, IsRequired = false
      , Name=@"scaled_close_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledClosePrice
    {
             get { return __pbn__ScaledClosePrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledClosePrice = value; }
     }

    private long? __pbn__ScaledClosePrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledClosePrice()
    { return __pbn__ScaledClosePrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledClosePrice()
    { __pbn__ScaledClosePrice = null; }
    
    /// <summary>
    /// The renko pair at tags 8 and 9 is separate from the ordinary high and low at tags 5 and 6.
    /// The two pairs are read and written independently, and either may be present while the other
    /// is absent.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8, IsRequired = false
      , Name=@"scaled_renko_high_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledRenkoHighPrice
    {
             get { return __pbn__ScaledRenkoHighPrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledRenkoHighPrice = value; }
     }

    /// <summary>
    /// This field has the same presence rules as the ordinary prices: null means tag 8 is not
    /// written.
    /// </summary>
    private long? __pbn__ScaledRenkoHighPrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledRenkoHighPrice()
    { return __pbn__ScaledRenkoHighPrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledRenkoHighPrice()
    { __pbn__ScaledRenkoHighPrice = null; }
    
    /// <summary>
    /// The renko low at tag 9 pairs with the renko high at tag 8. Neither is derived from the
    /// ordinary low or high.
    /// </summary>
    [global::ProtoBuf.ProtoMember(9, IsRequired = false
      , Name=@"scaled_renko_low_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledRenkoLowPrice
    {
             get { return __pbn__ScaledRenkoLowPrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledRenkoLowPrice = value; }
     }

    private long? __pbn__ScaledRenkoLowPrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledRenkoLowPrice()
    { return __pbn__ScaledRenkoLowPrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledRenkoLowPrice()
    { __pbn__ScaledRenkoLowPrice = null; }
    
    /// <summary>
    /// For a bool, the Default format writes a varint of 0 or 1. Because the backing field is
    /// nullable, an explicit false is still written, while an unset value is omitted and reads back
    /// as false.
    /// </summary>
    [global::ProtoBuf.ProtoMember(10, IsRequired = false
      , Name=@"up"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public bool Up
    {
             // An absent direction reads as false, the same as an explicit false, so
             // ShouldSerializeUp is the only way to tell whether the flag was sent.
             get { return __pbn__Up.GetValueOrDefault()
          ; } 
             set { __pbn__Up = value; }
     }

    private bool? __pbn__Up;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeUp()
    { return __pbn__Up != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetUp()
    { __pbn__Up = null; }
    
    /// <summary>
    /// With TwosComplement on an unsigned type, the plain varint value is written; for example, 300
    /// takes two bytes. The Obsolete attribute makes the compiler warn wherever the property is
    /// used, but the member still takes part in serialization under tag 11.
    /// </summary>
    [global::ProtoBuf.ProtoMember(11, IsRequired = false
      , Name=@"scaled_volume"
      , DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

          [global::System.Obsolete]
    public ulong ScaledVolume
    {
             get { return __pbn__ScaledVolume.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledVolume = value; }
     }

    /// <summary>
    /// ulong? allows the full unsigned 64-bit range. No negative value can be stored, which is why
    /// ZigZag is not used for this member.
    /// </summary>
    private ulong? __pbn__ScaledVolume;
    /// <summary>
    /// The presence check and the reset carry Obsolete as well, so code that touches this member
    /// through either method also gets a warning.
    /// </summary>
    [global::System.Obsolete]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledVolume()
    { return __pbn__ScaledVolume != null; }
    [global::System.Obsolete]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledVolume()
    { __pbn__ScaledVolume = null; }
    
    /// <summary>
    /// This member is declared here but carries tag 15, above tags 12 to 14 below; protobuf-net
    /// orders fields by tag, not by their position in the source. The global:: qualified Decimal is
    /// not System.Decimal. As a reference-typed member without a presence method, it is written
    /// whenever it is not null and left out when it is null.
    /// </summary>
    [global::ProtoBuf.ProtoMember(15, IsRequired = false
      , Name=@"volume"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public global::Quarevia.Decimal Volume
    { get; set; }
    
    /// <summary>
    /// Tag 12 holds the tick count as an unsigned varint. An unset count reads as 0, the same as a
    /// bar reported with no ticks.
    /// </summary>
    [global::ProtoBuf.ProtoMember(12, IsRequired = false
      , Name=@"tick_volume"
      , DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public ulong TickVolume
    {
             get { return __pbn__TickVolume.GetValueOrDefault()
          ; } 
             set { __pbn__TickVolume = value; }
     }

    /// <summary>
    /// Only this field's nullness decides whether tag 12 is emitted. A count of 0 that was assigned
    /// explicitly is still written.
    /// </summary>
    private ulong? __pbn__TickVolume;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeTickVolume()
    { return __pbn__TickVolume != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetTickVolume()
    { __pbn__TickVolume = null; }
    
    /// <summary>
    /// Tag 13 is a presence-tracked bool. When the flag is omitted it reads as false, and that
    /// cannot be told apart from an explicit false without calling
    /// ShouldSerializeFirstBarAfterStartPoint.
    /// </summary>
    [global::ProtoBuf.ProtoMember(13, IsRequired = false
      , Name=@"first_bar_after_start_point"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public bool FirstBarAfterStartPoint
    {
             get { return __pbn__FirstBarAfterStartPoint.GetValueOrDefault()
          ; } 
             set { __pbn__FirstBarAfterStartPoint = value; }
     }

    private bool? __pbn__FirstBarAfterStartPoint;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeFirstBarAfterStartPoint()
    { return __pbn__FirstBarAfterStartPoint != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetFirstBarAfterStartPoint()
    { __pbn__FirstBarAfterStartPoint = null; }
    
    /// <summary>
    /// The nested message at tag 14 is written length-delimited when it is not null. No default
    /// object is created, so after reading a bar that lacked tag 14 this property is null and
    /// callers must check for that.
    /// </summary>
    [global::ProtoBuf.ProtoMember(14, IsRequired = false
      , Name=@"continuation_segment"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public ContinuationSegment ContinuationSegment
    { get; set; }
    
  }


  /// <summary>
  /// RangeBar matches RenkoBar for tags 1 to 7 but has no renko prices and no direction flag, so
  /// its later tags are numbered differently: the obsolete ScaledVolume is 8, TickVolume 9,
  /// ContinuationSegment 10 and Volume 11. Bytes written as one of these two bar types would be
  /// misread as the other from tag 8 onward.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class RangeBar : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// This field has the same lazy, per-instance store of unknown fields as in RenkoBar. Each
    /// RangeBar keeps its own.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    /// <summary>
    /// When a RangeBar is written, the unknown fields held here are written with it, so a newer
    /// sender's extra tags are passed along rather than lost.
    /// </summary>
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    
    /// <summary>
    /// Tags 1 to 3 (time, index and trade date) have the same numbers, types and ZigZag encoding as
    /// in RenkoBar.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = false
      , Name=@"bar_utc_time"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long BarUtcTime
    {
             get { return __pbn__BarUtcTime.GetValueOrDefault()
          ; } 
             // Assigning any value, 0 included, makes the time present, so it is written.
             set { __pbn__BarUtcTime = value; }
     }

    private long? __pbn__BarUtcTime;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeBarUtcTime()
    { return __pbn__BarUtcTime != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetBarUtcTime()
    { __pbn__BarUtcTime = null; }
    
    /// <summary>
    /// An unset index reads back as 0, and ShouldSerializeIndex returns false.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false
      , Name=@"index"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public int Index
    {
             get { return __pbn__Index.GetValueOrDefault()
          ; } 
             set { __pbn__Index = value; }
     }

    private int? __pbn__Index;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeIndex()
    { return __pbn__Index != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetIndex()
    { __pbn__Index = null; }
    
    /// <summary>
    /// A trade date read from the wire replaces any earlier value, because reading assigns through
    /// this property.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false
      , Name=@"trade_date"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long TradeDate
    {
             get { return __pbn__TradeDate.GetValueOrDefault()
          ; } 
             set { __pbn__TradeDate = value; }
     }

    private long? __pbn__TradeDate;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeTradeDate()
    { return __pbn__TradeDate != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetTradeDate()
    { __pbn__TradeDate = null; }
    
    /// <summary>
    /// Tags 4 to 7 hold open, high, low and close, as in RenkoBar. Each price is an independent
    /// optional long.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, IsRequired = false
      , Name=@"scaled_open_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledOpenPrice
    {
             get { return __pbn__ScaledOpenPrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledOpenPrice = value; }
     }

    private long? __pbn__ScaledOpenPrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledOpenPrice()
    { return __pbn__ScaledOpenPrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledOpenPrice()
    { __pbn__ScaledOpenPrice = null; }
    
    /// <summary>
    /// No ordering between high and low is enforced here.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, IsRequired = false
      , Name=@"scaled_high_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledHighPrice
    {
             get { return __pbn__ScaledHighPrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledHighPrice = value; }
     }

    private long? __pbn__ScaledHighPrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledHighPrice()
    { return __pbn__ScaledHighPrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledHighPrice()
    { __pbn__ScaledHighPrice = null; }
    
    /// <summary>
    /// An omitted low reads as 0. Use ShouldSerializeScaledLowPrice to tell an omitted low from a
    /// real 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, IsRequired = false
      , Name=@"scaled_low_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledLowPrice
    {
             get { return __pbn__ScaledLowPrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledLowPrice = value; }
     }

    private long? __pbn__ScaledLowPrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledLowPrice()
    { return __pbn__ScaledLowPrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledLowPrice()
    { __pbn__ScaledLowPrice = null; }
    
    /// <summary>
    /// The close at tag 7 is the last tag that this class and RenkoBar share in meaning.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, IsRequired = false
      , Name=@"scaled_close_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledClosePrice
    {
             get { return __pbn__ScaledClosePrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledClosePrice = value; }
     }

    private long? __pbn__ScaledClosePrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledClosePrice()
    { return __pbn__ScaledClosePrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledClosePrice()
    { __pbn__ScaledClosePrice = null; }
    
    /// <summary>
    /// In RangeBar tag 8 is this obsolete unsigned volume, whereas in RenkoBar tag 8 is the signed
    /// renko high, so the two must not be swapped.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8, IsRequired = false
      , Name=@"scaled_volume"
      , DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

          [global::System.Obsolete]
    public ulong ScaledVolume
    {
             get { return __pbn__ScaledVolume.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledVolume = value; }
     }

    private ulong? __pbn__ScaledVolume;
    [global::System.Obsolete]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledVolume()
    { return __pbn__ScaledVolume != null; }
    /// <summary>
    /// Reset is obsolete too. Calling it sets the old volume back to absent so that tag 8 is
    /// dropped from the output.
    /// </summary>
    [global::System.Obsolete]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledVolume()
    { __pbn__ScaledVolume = null; }
    
    /// <summary>
    /// Volume is declared before TickVolume but carries the higher tag, 11. It is written only when
    /// it is not null.
    /// </summary>
    [global::ProtoBuf.ProtoMember(11, IsRequired = false
      , Name=@"volume"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public global::Quarevia.Decimal Volume
    { get; set; }
    
    /// <summary>
    /// Tag 9 holds the tick count. As in RenkoBar it is a presence-tracked ulong written as a plain
    /// varint.
    /// </summary>
    [global::ProtoBuf.ProtoMember(9, IsRequired = false
      , Name=@"tick_volume"
      , DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public ulong TickVolume
    {
             get { return __pbn__TickVolume.GetValueOrDefault()
          ; } 
             set { __pbn__TickVolume = value; }
     }

    private ulong? __pbn__TickVolume;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeTickVolume()
    { return __pbn__TickVolume != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetTickVolume()
    { __pbn__TickVolume = null; }
    
    /// <summary>
    /// The nested segment at tag 10 is null unless it was assigned or read, and it is not written
    /// while it is null.
    /// </summary>
    [global::ProtoBuf.ProtoMember(10, IsRequired = false
      , Name=@"continuation_segment"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public ContinuationSegment ContinuationSegment
    { get; set; }
    
  }


  /// <summary>
  /// TickBar is the smallest of the three bar types. It has time, index and trade date at tags 1 to
  /// 3, only a close price at tag 4, the obsolete ScaledVolume at 5, ContinuationSegment at 6 and
  /// Volume at 7.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class TickBar : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// This field has the same extension storage as the other bar types, holding any tags this
    /// class does not declare.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    
    /// <summary>
    /// Tags 1 to 3 keep the same numbers, types and encoding as in RenkoBar and RangeBar.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = false
      , Name=@"bar_utc_time"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long BarUtcTime
    {
             get { return __pbn__BarUtcTime.GetValueOrDefault()
          ; } 
             set { __pbn__BarUtcTime = value; }
     }

    private long? __pbn__BarUtcTime;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeBarUtcTime()
    { return __pbn__BarUtcTime != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetBarUtcTime()
    { __pbn__BarUtcTime = null; }
    
    /// <summary>
    /// Index is a ZigZag int. For example, 2 is written as 4 and -1 as 1.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false
      , Name=@"index"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public int Index
    {
             get { return __pbn__Index.GetValueOrDefault()
          ; } 
             set { __pbn__Index = value; }
     }

    private int? __pbn__Index;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeIndex()
    { return __pbn__Index != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetIndex()
    { __pbn__Index = null; }
    
    /// <summary>
    /// An absent trade date reads as 0, as in the other bar types.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false
      , Name=@"trade_date"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long TradeDate
    {
             get { return __pbn__TradeDate.GetValueOrDefault()
          ; } 
             set { __pbn__TradeDate = value; }
     }

    private long? __pbn__TradeDate;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeTradeDate()
    { return __pbn__TradeDate != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetTradeDate()
    { __pbn__TradeDate = null; }
    
    /// <summary>
    /// Here tag 4 is the close, whereas in RenkoBar and RangeBar tag 4 is the open. Code that reads
    /// tag numbers directly must handle each bar type separately.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, IsRequired = false
      , Name=@"scaled_close_price"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long ScaledClosePrice
    {
             get { return __pbn__ScaledClosePrice.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledClosePrice = value; }
     }

    private long? __pbn__ScaledClosePrice;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledClosePrice()
    { return __pbn__ScaledClosePrice != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledClosePrice()
    { __pbn__ScaledClosePrice = null; }
    
    /// <summary>
    /// The obsolete unsigned volume is at tag 5 in this class. Using it from code still raises a
    /// compiler warning.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, IsRequired = false
      , Name=@"scaled_volume"
      , DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

          [global::System.Obsolete]
    public ulong ScaledVolume
    {
             get { return __pbn__ScaledVolume.GetValueOrDefault()
          ; } 
             set { __pbn__ScaledVolume = value; }
     }

    private ulong? __pbn__ScaledVolume;
    [global::System.Obsolete]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeScaledVolume()
    { return __pbn__ScaledVolume != null; }
    /// <summary>
    /// Resetting the obsolete member sets it back to absent, and it then reads as 0.
    /// </summary>
    [global::System.Obsolete]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetScaledVolume()
    { __pbn__ScaledVolume = null; }
    
    /// <summary>
    /// Volume is at tag 7, after ContinuationSegment at tag 6 even though it is declared before it.
    /// Only a non-null value is written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, IsRequired = false
      , Name=@"volume"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public global::Quarevia.Decimal Volume
    { get; set; }
    
    /// <summary>
    /// The continuation segment is a nested message, left null when tag 6 is missing from the
    /// input.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, IsRequired = false
      , Name=@"continuation_segment"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public ContinuationSegment ContinuationSegment
    { get; set; }
    
  }


  /// <summary>
  /// A request that identifies itself by RequestId and carries the contract and time range in a
  /// nested parameters message. It also carries a numeric type code that can be compared with the
  /// values of the nested RequestType enum.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class VolumeProfileRequest : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// This field holds any fields with tags this request class does not declare, so they pass
    /// through when the request is written again.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    
    /// <summary>
    /// IsRequired makes protobuf-net write this member even when it is 0. As a plain uint
    /// auto-property it has no absent state, so a missing tag 1 simply reads back as 0. Under
    /// TwosComplement, an id of 150 takes two varint bytes.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true
      , Name=@"request_id"
      , DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public uint RequestId
    { get; set; }
    
    /// <summary>
    /// The parameters message at tag 2 is optional. It is written only when it is not null, and it
    /// stays null after reading input that lacks tag 2.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false
      , Name=@"volume_profile_parameters"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public VolumeProfileParameters VolumeProfileParameters
    { get; set; }
    
    /// <summary>
    /// No Name is given, so protobuf-net uses the member name request_type as the field name. The
    /// member is a raw uint rather than the RequestType enum, so any number can be stored in it;
    /// compare with casts such as (uint)RequestType.RequestTypeDrop, which is 3.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false
      , DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public uint request_type
    {
             // Returns 0 when the type was never set. 0 matches no member of RequestType.
             get { return __pbn__request_type.GetValueOrDefault()
          ; } 
             set { __pbn__request_type = value; }
     }

    private uint? __pbn__request_type;
    /// <summary>
    /// The method name must match the property name exactly, including the lower case and the
    /// underscore, or protobuf-net will not link it to request_type.
    /// </summary>
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializerequest_type()
    { return __pbn__request_type != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void Resetrequest_type()
    { __pbn__request_type = null; }
    
    /// <summary>
    /// The names in ProtoEnum are the names this contract gives each value. Only 1 and 3 are
    /// defined, so a request_type of 0 (what the getter returns when unset) or 2 matches neither
    /// member.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum RequestType
    {
      [global::ProtoBuf.ProtoEnum(Name = "REQUEST_TYPE_GET")]
      RequestTypeGet = 1,
      [global::ProtoBuf.ProtoEnum(Name = "REQUEST_TYPE_DROP")]
      RequestTypeDrop = 3,
    }
  
  }


  /// <summary>
  /// The contract and the optional time window of a volume profile request. ContractId is always
  /// written. The start and end times are written only when they were set.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class VolumeProfileParameters : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// This field holds unknown fields for this nested message, separately from the extension store
    /// of the request that contains it.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    
    /// <summary>
    /// Like RequestId, ContractId is required, so it is written even when it is 0, and a missing
    /// tag 1 reads back as 0.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true
      , Name=@"contract_id"
      , DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public uint ContractId
    { get; set; }
    
    /// <summary>
    /// The start time is a ZigZag long, and it is written only when it was assigned. Nothing here
    /// checks it against EndUtcTime.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = false
      , Name=@"start_utc_time"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long StartUtcTime
    {
             get { return __pbn__StartUtcTime.GetValueOrDefault()
          ; } 
             set { __pbn__StartUtcTime = value; }
     }

    /// <summary>
    /// While this field is null, ShouldSerializeStartUtcTime returns false and the start time is
    /// left out of the output.
    /// </summary>
    private long? __pbn__StartUtcTime;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeStartUtcTime()
    { return __pbn__StartUtcTime != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetStartUtcTime()
    { __pbn__StartUtcTime = null; }
    
    /// <summary>
    /// The end time at tag 3 follows the same presence rules. Setting a start without an end writes
    /// only tag 2.
    /// </summary>
    [global::ProtoBuf.ProtoMember(3, IsRequired = false
      , Name=@"end_utc_time"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long EndUtcTime
    {
             get { return __pbn__EndUtcTime.GetValueOrDefault()
          ; } 
             set { __pbn__EndUtcTime = value; }
     }

    private long? __pbn__EndUtcTime;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeEndUtcTime()
    { return __pbn__EndUtcTime != null; }
    /// <summary>
    /// Resetting the end time removes tag 3 from the output and leaves the start time as it is.
    /// </summary>
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetEndUtcTime()
    { __pbn__EndUtcTime = null; }
    
  }


  /// <summary>
  /// The answer to a volume profile request, matched to it by RequestId. It carries a numeric
  /// result code, the profile items, statistics, an up-to time, text and details, and truncation
  /// and completeness flags.
  /// </summary>
  [global::ProtoBuf.ProtoContract()]
  public class VolumeProfileReport : global::ProtoBuf.IExtensible
  {
    /// <summary>
    /// This field holds any unknown fields found in a report, so they are written again if the
    /// report is re-serialized.
    /// </summary>
    private global::ProtoBuf.IExtension __pbn__extensionData;
    global::ProtoBuf.IExtension global::ProtoBuf.IExtensible.GetExtensionObject(bool createIfMissing)
    { return global::ProtoBuf.Extensible.GetExtensionObject(ref __pbn__extensionData, createIfMissing); }
    
    /// <summary>
    /// The required id is written even when it is 0. The report's id is meant to match the
    /// RequestId of a VolumeProfileRequest, but this class does not check it.
    /// </summary>
    [global::ProtoBuf.ProtoMember(1, IsRequired = true
      , Name=@"request_id"
      , DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public uint RequestId
    { get; set; }
    
    /// <summary>
    /// The result code is a required raw uint, to be compared with the ResultCode enum. A report
    /// read without tag 2 gets 0, which equals (uint)ResultCode.ResultCodeSuccess, so absence and
    /// success look the same here.
    /// </summary>
    [global::ProtoBuf.ProtoMember(2, IsRequired = true
      , DataFormat = global::ProtoBuf.DataFormat.TwosComplement)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public uint result_code
    { get; set; }
    
    /// <summary>
    /// The statistics message is at tag 8, the highest tag in this class. It is null unless it was
    /// sent or assigned, and a null value is not written.
    /// </summary>
    [global::ProtoBuf.ProtoMember(8, IsRequired = false
      , Name=@"last_quotes_cumulative_statistics"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public VolumeProfileLastQuotesCumulativeStatistics LastQuotesCumulativeStatistics
    { get; set; }
    
  /// <summary>
  /// A repeated field at tag 3. The list is get-only and created with the object, so it is never
  /// null. protobuf-net appends each element it reads, so reading into an existing report adds to
  /// items already present rather than replacing them, and an empty list writes nothing for tag 3.
  /// </summary>
  [global::ProtoBuf.ProtoMember(3, Name=@"volume_profile_items")]
  [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
    @"Microsoft.Usage"
    , @"CA2227:CollectionPropertiesShouldBeReadOnly"
    , Justification = @"Code was auto-generated."
  )]
  public List<VolumeProfileItem> VolumeProfileItems { get; } = new();
    /// <summary>
    /// The up-to time is an optional ZigZag long. When it is not sent, it reads as 0 and
    /// ShouldSerializeUpToUtcTime returns false.
    /// </summary>
    [global::ProtoBuf.ProtoMember(4, IsRequired = false
      , Name=@"up_to_utc_time"
      , DataFormat = global::ProtoBuf.DataFormat.ZigZag)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public long UpToUtcTime
    {
             get { return __pbn__UpToUtcTime.GetValueOrDefault()
          ; } 
             set { __pbn__UpToUtcTime = value; }
     }

    private long? __pbn__UpToUtcTime;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeUpToUtcTime()
    { return __pbn__UpToUtcTime != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetUpToUtcTime()
    { __pbn__UpToUtcTime = null; }
    
    /// <summary>
    /// The obsolete text at tag 5 has DefaultValue and Obsolete attributes. It is still read and
    /// written whenever its backing field is not null.
    /// </summary>
    [global::ProtoBuf.ProtoMember(5, IsRequired = false
      , Name=@"text_message"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

          [global::System.ComponentModel.DefaultValue("")]
    [global::System.Obsolete]
    public string TextMessage
    {
             // Returns an empty string instead of null when the text is unset. Presence is still
             // judged from the backing field, so an unset text reads as empty while
             // ShouldSerializeTextMessage returns false.
             get { return __pbn__TextMessage ?? ""; } 
             // Assigning null sets the text back to absent, just as ResetTextMessage does.
             // Assigning any non-null string, even an empty one, marks the text present.
             set { __pbn__TextMessage = value; }
     }

    private string __pbn__TextMessage;
    [global::System.Obsolete]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeTextMessage()
    { return __pbn__TextMessage != null; }
    [global::System.Obsolete]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetTextMessage()
    { __pbn__TextMessage = null; }
    
    /// <summary>
    /// Details at tag 9 is a nested Text message. Like the other reference members, it is written
    /// only when it is not null.
    /// </summary>
    [global::ProtoBuf.ProtoMember(9, IsRequired = false
      , Name=@"details"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public global::Shared1.Text Details
    { get; set; }
    
    /// <summary>
    /// Truncated is an optional bool at tag 6. An absent flag reads as false.
    /// </summary>
    [global::ProtoBuf.ProtoMember(6, IsRequired = false
      , Name=@"truncated"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

    public bool Truncated
    {
             get { return __pbn__Truncated.GetValueOrDefault()
          ; } 
             set { __pbn__Truncated = value; }
     }

    private bool? __pbn__Truncated;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeTruncated()
    { return __pbn__Truncated != null; }
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetTruncated()
    { __pbn__Truncated = null; }
    
    /// <summary>
    /// IsReportComplete at tag 7 is the one bool in this file whose unset value is true, as both
    /// the DefaultValue attribute and the getter show.
    /// </summary>
    [global::ProtoBuf.ProtoMember(7, IsRequired = false
      , Name=@"is_report_complete"
      , DataFormat = global::ProtoBuf.DataFormat.Default)]
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Design"
      , "CA1062:Validate arguments of public methods", Justification = @"Code was auto-generated."
    )]

          [global::System.ComponentModel.DefaultValue(true)]
    public bool IsReportComplete
    {
             // GetValueOrDefault(true) means a report with no tag 7 reads as complete. Only an
             // explicit false marks a report incomplete. For example, a fresh VolumeProfileReport
             // returns true here while ShouldSerializeIsReportComplete returns false.
             get { return __pbn__IsReportComplete.GetValueOrDefault(true)
          ; } 
             set { __pbn__IsReportComplete = value; }
     }

      /// <summary>
      /// Only a non-null value is written. Assigning true explicitly therefore still sends tag 7,
      /// even though a reader would get true without it.
      /// </summary>
      private bool? __pbn__IsReportComplete;
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public bool ShouldSerializeIsReportComplete()
    { return __pbn__IsReportComplete != null; }
    /// <summary>
    /// After a reset the getter returns true again, not false, because of the default given in the
    /// getter.
    /// </summary>
    [global::System.Diagnostics.CodeAnalysis.SuppressMessage(
      @"Microsoft.Usage"
      , @"CA2243:AttributeStringLiteralsShouldParseCorrectly"
      , Justification = @"Code was auto-generated."
    )]
    public void ResetIsReportComplete()
    { __pbn__IsReportComplete = null; }
    
    /// <summary>
    /// The named values of result_code fall in two groups, 0 to 4 and 101 to 111, with gaps inside
    /// both. result_code itself is a plain uint, so a value such as 5 or 102 can arrive and match
    /// no member.
    /// </summary>
    [global::ProtoBuf.ProtoContract()]
    public enum ResultCode
    {
      [global::ProtoBuf.ProtoEnum(Name = "RESULT_CODE_SUCCESS")]
      ResultCodeSuccess = 0,
      [global::ProtoBuf.ProtoEnum(Name = "RESULT_CODE_DROPPED")]
      ResultCodeDropped = 2,
      [global::ProtoBuf.ProtoEnum(Name = "RESULT_CODE_DISCONNECTED")]
      ResultCodeDisconnected = 4,
      [global::ProtoBuf.ProtoEnum(Name = "RESULT_CODE_FAILURE")]
      ResultCodeFailure = 101,
      [global::ProtoBuf.ProtoEnum(Name = "RESULT_CODE_ACCESS_DENIED")]
      ResultCodeAccessDenied = 103,
      [global::ProtoBuf.ProtoEnum(Name = "RESULT_CODE_NOT_FOUND")]
      ResultCodeNotFound = 104,
      [global::ProtoBuf.ProtoEnum(Name = "RESULT_CODE_OUTSIDE_ALLOWED_RANGE")]
      ResultCodeOutsideAllowedRange = 105,
      [global::ProtoBuf.ProtoEnum(Name = "RESULT_CODE_ACTIVE_REQUESTS_LIMIT_VIOLATION")]
      ResultCodeActiveRequestsLimitViolation = 106,
      [global::ProtoBuf.ProtoEnum(Name = "RESULT_CODE_NOT_SUPPORTED")]
      ResultCodeNotSupported = 110,
      [global::ProtoBuf.ProtoEnum(Name = "RESULT_CODE_INVALID_PARAMS")]
      ResultCodeInvalidParams = 111,
    }
  
  }

}
