' Defines eleven miscellaneous CFE PITCH message classes, each a subclass of MsgCFEPITCH whose
' PITCHMessageType attribute pairs a one-byte wire code with a MessageType value. Each class holds
' its message as public fields and converts it in three ways. BuildMessageBytes writes the fields
' in a fixed order through the base class's WritePITCH helpers. ParseMessageBytes reads them back
' in the same order through the ReadPITCH helpers, and BuildMessageXML renders them as attributes
' of a single element named after the MessageType. Nothing in the bytes marks field boundaries, so
' the write and read sequences must agree in order, helper type and string width.
Imports T4.Messages
Imports System.IO
Imports System.Xml

Namespace Global.T4.Messages
  ''' <summary>
  ''' The request half of a spin exchange: the attribute pairs wire code &amp;H81 with
  ''' CFEPITCHSpinRequest, and the response class below uses the next code, &amp;H82. The
  ''' parameterless constructor is for building a message in code; the second hands a version and a
  ''' raw body to the base constructor.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(&H81, T4.Messages.MessageType.CFEPITCHSpinRequest)>
  Public Class MsgCFEPITCHSpinRequest
    Inherits MsgCFEPITCH

    ''' <summary>
    ''' This is the only body field, written and read as a single PITCH UInt32, so the encoded body
    ''' is this value alone.
    ''' </summary>
    Public Sequence As UInteger

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHSpinRequest, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHSpinRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    ''' <summary>
    ''' Does nothing, so Sequence stays 0 unless it is assigned or filled by ParseMessageBytes; the
    ''' other classes in this file behave the same way for their fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(Sequence, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      ' The Using block disposes the reader and, with it, the MemoryStream wrapped around pbData
      ' once the field has been read.
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        Sequence = ReadPITCHUInt32(lbrReader)
      End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      ' The element name is Me.MessageType.ToString, and each field becomes one attribute on that
      ' element, with no child nodes.
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "Sequence", Sequence)

      ' OuterXml is taken from the node, not the document, so the result is the bare element with
      ' no XML declaration.
      Return lbnBaseNode.OuterXml
    End Function

  End Class

  ''' <summary>
  ''' The reply to the spin request (code &amp;H82). It has the same Sequence field as the request,
  ''' followed by an order count and a one-character status.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(&H82, T4.Messages.MessageType.CFEPITCHSpinResponse)>
  Public Class MsgCFEPITCHSpinResponse
    Inherits MsgCFEPITCH

    Public Sequence As UInteger
    Public OrderCount As UInteger
    ''' <summary>
    ''' Status is a fixed one-character field on the wire: the width 1 passed to WritePITCHString
    ''' and to ReadPITCHString must stay equal, or OrderCount and everything after it would shift.
    ''' </summary>
    Public Status As String

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHSpinResponse, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHSpinResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
    End Sub
    ''' <summary>
    ''' The body order is Sequence, OrderCount, Status. ParseMessageBytes reads in exactly this
    ''' order, and a change to either method must be mirrored in the other.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(Sequence, lbwWriter)
      WritePITCHUInt32(OrderCount, lbwWriter)
      WritePITCHString(Status, 1, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        Sequence = ReadPITCHUInt32(lbrReader)
        OrderCount = ReadPITCHUInt32(lbrReader)
        Status = ReadPITCHString(lbrReader, 1)
      End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "Sequence", Sequence)
      XMLUtil.SaveAttribute(lbnBaseNode, "OrderCount", OrderCount)
      XMLUtil.SaveAttribute(lbnBaseNode, "Status", Status)

      Return lbnBaseNode.OuterXml
    End Function

  End Class

  ''' <summary>
  ''' A time message (code &amp;H20) with two 32-bit fields, Time then EpochTime, in that order on
  ''' the wire and in the XML.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(&H20, T4.Messages.MessageType.CFEPITCHTime)>
  Public Class MsgCFEPITCHTime
    Inherits MsgCFEPITCH
    ''' <summary>
    ''' Both values are kept as raw UInteger, and no conversion to a DateTime happens here, so the
    ''' XML shows the numbers exactly as they arrived.
    ''' </summary>
    Public Time As UInteger
    Public EpochTime As UInteger

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHTime, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHTime, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(Time, lbwWriter)
      WritePITCHUInt32(EpochTime, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    ''' <summary>
    ''' Reads Time before EpochTime, matching BuildMessageBytes; swapping the two reads would
    ''' silently exchange the values, since both are the same width.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        Time = ReadPITCHUInt32(lbrReader)
        EpochTime = ReadPITCHUInt32(lbrReader)
      End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "Time", Time)
      XMLUtil.SaveAttribute(lbnBaseNode, "EpochTime", EpochTime)

      Return lbnBaseNode.OuterXml
    End Function

  End Class

  ''' <summary>
  ''' A time reference message (code &amp;HB1) with four UInteger fields encoded back to back:
  ''' MidnightReference, Time, TimeOffset, TradeDate.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(&HB1, T4.Messages.MessageType.CFEPITCHTimeReference)>
  Public Class MsgCFEPITCHTimeReference
    Inherits MsgCFEPITCH

    Public MidnightReference As UInteger
    Public Time As UInteger
    Public TimeOffset As UInteger
    ''' <summary>
    ''' TradeDate is kept as a plain UInteger, with no date parsing in this class.
    ''' </summary>
    Public TradeDate As UInteger

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHTimeReference, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHTimeReference, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
    End Sub
    ''' <summary>
    ''' The write order here defines the wire layout. Reordering the field declarations is harmless,
    ''' but reordering these calls or the matching reads changes what every receiver decodes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(MidnightReference, lbwWriter)
      WritePITCHUInt32(Time, lbwWriter)
      WritePITCHUInt32(TimeOffset, lbwWriter)
      WritePITCHUInt32(TradeDate, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        MidnightReference = ReadPITCHUInt32(lbrReader)
        Time = ReadPITCHUInt32(lbrReader)
        TimeOffset = ReadPITCHUInt32(lbrReader)
        TradeDate = ReadPITCHUInt32(lbrReader)
      End Using
    End Sub
    ''' <summary>
    ''' Attributes are emitted in wire order, so the XML can be compared field by field with the
    ''' byte layout.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "MidnightReference", MidnightReference)
      XMLUtil.SaveAttribute(lbnBaseNode, "Time", Time)
      XMLUtil.SaveAttribute(lbnBaseNode, "TimeOffset", TimeOffset)
      XMLUtil.SaveAttribute(lbnBaseNode, "TradeDate", TradeDate)

      Return lbnBaseNode.OuterXml
    End Function

  End Class

  ''' <summary>
  ''' A trade break message (code &amp;H2C) with a 32-bit TimeOffset followed by a 64-bit
  ''' ExecutionID, the same ExecutionID field carried by both trade classes below.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(&H2C, T4.Messages.MessageType.CFEPITCHTradeBreak)>
  Public Class MsgCFEPITCHTradeBreak
    Inherits MsgCFEPITCH

    Public TimeOffset As UInteger
    Public ExecutionID As ULong

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHTradeBreak, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHTradeBreak, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(TimeOffset, lbwWriter)
      WritePITCHUInt64(ExecutionID, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    ''' <summary>
    ''' TimeOffset is read through the 32-bit helper first and ExecutionID through the 64-bit helper
    ''' second; the sizes must match BuildMessageBytes for ExecutionID to come out right.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        TimeOffset = ReadPITCHUInt32(lbrReader)
        ExecutionID = ReadPITCHUInt64(lbrReader)
      End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "TimeOffset", TimeOffset)
      XMLUtil.SaveAttribute(lbnBaseNode, "ExecutionID", ExecutionID)

      Return lbnBaseNode.OuterXml
    End Function

  End Class

  ''' <summary>
  ''' The wide trade form (code &amp;H2A), with Quantity as UInteger and Price as Int64.
  ''' MsgCFEPITCHTradeShort (&amp;H2B) has the same fields in the same order, but with UShort and
  ''' Int16 for those two.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(&H2A, T4.Messages.MessageType.CFEPITCHTradeLong)>
  Public Class MsgCFEPITCHTradeLong
    Inherits MsgCFEPITCH

    Public TimeOffset As UInteger
    Public OrderID As ULong
    ''' <summary>
    ''' A single-character side code, kept as a string of width 1.
    ''' </summary>
    Public SideIndicator As String
    Public Quantity As UInteger
    ''' <summary>
    ''' Symbol is a fixed six-character field in both directions; a mismatch between the write and
    ''' read widths would misalign ExecutionID and TradeCondition.
    ''' </summary>
    Public Symbol As String
    ''' <summary>
    ''' Price is the only signed numeric field. It is stored and encoded as the raw integer, with no
    ''' scaling applied in this class.
    ''' </summary>
    Public Price As Int64
    Public ExecutionID As ULong
    Public TradeCondition As String

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHTradeLong, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHTradeLong, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
    End Sub
    ''' <summary>
    ''' The wire order is TimeOffset, OrderID, SideIndicator (1), Quantity, Symbol (6), Price,
    ''' ExecutionID, TradeCondition (1), and ParseMessageBytes repeats it exactly.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(TimeOffset, lbwWriter)
      WritePITCHUInt64(OrderID, lbwWriter)
      WritePITCHString(SideIndicator, 1, lbwWriter)
      WritePITCHUInt32(Quantity, lbwWriter)
      WritePITCHString(Symbol, 6, lbwWriter)
      WritePITCHInt64(Price, lbwWriter)
      WritePITCHUInt64(ExecutionID, lbwWriter)
      WritePITCHString(TradeCondition, 1, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        TimeOffset = ReadPITCHUInt32(lbrReader)
        OrderID = ReadPITCHUInt64(lbrReader)
        SideIndicator = ReadPITCHString(lbrReader, 1)
        Quantity = ReadPITCHUInt32(lbrReader)
        Symbol = ReadPITCHString(lbrReader, 6)
        Price = ReadPITCHInt64(lbrReader)
        ExecutionID = ReadPITCHUInt64(lbrReader)
        TradeCondition = ReadPITCHString(lbrReader, 1)
      End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "TimeOffset", TimeOffset)
      XMLUtil.SaveAttribute(lbnBaseNode, "OrderID", OrderID)
      XMLUtil.SaveAttribute(lbnBaseNode, "SideIndicator", SideIndicator)
      XMLUtil.SaveAttribute(lbnBaseNode, "Quantity", Quantity)
      XMLUtil.SaveAttribute(lbnBaseNode, "Symbol", Symbol)
      XMLUtil.SaveAttribute(lbnBaseNode, "Price", Price)
      XMLUtil.SaveAttribute(lbnBaseNode, "ExecutionID", ExecutionID)
      XMLUtil.SaveAttribute(lbnBaseNode, "TradeCondition", TradeCondition)

      Return lbnBaseNode.OuterXml
    End Function

  End Class

  ''' <summary>
  ''' The narrow trade form (code &amp;H2B), with the same field order as MsgCFEPITCHTradeLong.
  ''' Quantity and Price use 16-bit types here, so only quantities up to 65535 and prices from
  ''' -32768 to 32767 fit.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(&H2B, T4.Messages.MessageType.CFEPITCHTradeShort)>
  Public Class MsgCFEPITCHTradeShort
    Inherits MsgCFEPITCH

    Public TimeOffset As UInteger
    Public OrderID As ULong
    Public SideIndicator As String
    Public Quantity As UShort
    Public Symbol As String
    Public Price As Int16
    Public ExecutionID As ULong
    Public TradeCondition As String

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHTradeShort, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHTradeShort, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(TimeOffset, lbwWriter)
      WritePITCHUInt64(OrderID, lbwWriter)
      WritePITCHString(SideIndicator, 1, lbwWriter)
      ' The UInt16 helper is used here rather than the UInt32 helper of the long form, and the
      ' matching read in ParseMessageBytes must use the same 16-bit helper.
      WritePITCHUInt16(Quantity, lbwWriter)
      WritePITCHString(Symbol, 6, lbwWriter)
      ' The Int16 price helper is paired with ReadPITCHInt16 below; mixing it with the Int64 pair
      ' from the long form would misplace ExecutionID.
      WritePITCHInt16(Price, lbwWriter)
      WritePITCHUInt64(ExecutionID, lbwWriter)
      WritePITCHString(TradeCondition, 1, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        TimeOffset = ReadPITCHUInt32(lbrReader)
        OrderID = ReadPITCHUInt64(lbrReader)
        SideIndicator = ReadPITCHString(lbrReader, 1)
        Quantity = ReadPITCHUInt16(lbrReader)
        Symbol = ReadPITCHString(lbrReader, 6)
        Price = ReadPITCHInt16(lbrReader)
        ExecutionID = ReadPITCHUInt64(lbrReader)
        TradeCondition = ReadPITCHString(lbrReader, 1)
      End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "TimeOffset", TimeOffset)
      XMLUtil.SaveAttribute(lbnBaseNode, "OrderID", OrderID)
      XMLUtil.SaveAttribute(lbnBaseNode, "SideIndicator", SideIndicator)
      XMLUtil.SaveAttribute(lbnBaseNode, "Quantity", Quantity)
      XMLUtil.SaveAttribute(lbnBaseNode, "Symbol", Symbol)
      XMLUtil.SaveAttribute(lbnBaseNode, "Price", Price)
      XMLUtil.SaveAttribute(lbnBaseNode, "ExecutionID", ExecutionID)
      XMLUtil.SaveAttribute(lbnBaseNode, "TradeCondition", TradeCondition)

      Return lbnBaseNode.OuterXml
    End Function

  End Class

  ''' <summary>
  ''' A trading status message (code &amp;H31) that carries a one-character TradingStatus for a
  ''' six-character Symbol, plus two reserved string fields.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(&H31, T4.Messages.MessageType.CFEPITCHTradingStatus)>
  Public Class MsgCFEPITCHTradingStatus
    Inherits MsgCFEPITCH

    Public TimeOffset As UInteger
    Public Symbol As String
    ''' <summary>
    ''' Reserved1 (width 2) and Reserved2 (width 3) hold whatever the wire contained. They are
    ''' parsed, written back and shown in the XML like any other field, so a parsed message
    ''' re-encodes with the same layout.
    ''' </summary>
    Public Reserved1 As String
    Public TradingStatus As String
    Public Reserved2 As String

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHTradingStatus, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHTradingStatus, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
    End Sub
    ''' <summary>
    ''' After the 32-bit TimeOffset come Symbol 6, Reserved1 2, TradingStatus 1 and Reserved2 3,
    ''' which makes 12 characters of string fields.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(TimeOffset, lbwWriter)
      WritePITCHString(Symbol, 6, lbwWriter)
      WritePITCHString(Reserved1, 2, lbwWriter)
      WritePITCHString(TradingStatus, 1, lbwWriter)
      WritePITCHString(Reserved2, 3, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        TimeOffset = ReadPITCHUInt32(lbrReader)
        Symbol = ReadPITCHString(lbrReader, 6)
        Reserved1 = ReadPITCHString(lbrReader, 2)
        TradingStatus = ReadPITCHString(lbrReader, 1)
        Reserved2 = ReadPITCHString(lbrReader, 3)
      End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "TimeOffset", TimeOffset)
      XMLUtil.SaveAttribute(lbnBaseNode, "Symbol", Symbol)
      XMLUtil.SaveAttribute(lbnBaseNode, "Reserved1", Reserved1)
      XMLUtil.SaveAttribute(lbnBaseNode, "TradingStatus", TradingStatus)
      XMLUtil.SaveAttribute(lbnBaseNode, "Reserved2", Reserved2)

      Return lbnBaseNode.OuterXml
    End Function

  End Class
  ''' <summary>
  ''' A marker message (code &amp;HBC) holding only a TimeOffset. MsgCFEPITCHTransactionEnd
  ''' (&amp;HBD) has the identical layout, so only the type code and MessageType tell the two apart.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(&HBC, T4.Messages.MessageType.CFEPITCHTransactionBegin)>
  Public Class MsgCFEPITCHTransactionBegin
    Inherits MsgCFEPITCH

    Public TimeOffset As UInteger

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHTransactionBegin, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHTransactionBegin, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(TimeOffset, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        TimeOffset = ReadPITCHUInt32(lbrReader)
      End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "TimeOffset", TimeOffset)

      Return lbnBaseNode.OuterXml
    End Function

  End Class

  ''' <summary>
  ''' The closing marker, with the same single-field layout as the begin marker and a distinct code,
  ''' &amp;HBD.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(&HBD, T4.Messages.MessageType.CFEPITCHTransactionEnd)>
  Public Class MsgCFEPITCHTransactionEnd
    Inherits MsgCFEPITCH

    Public TimeOffset As UInteger

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHTransactionEnd, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHTransactionEnd, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(TimeOffset, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        TimeOffset = ReadPITCHUInt32(lbrReader)
      End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "TimeOffset", TimeOffset)

      Return lbnBaseNode.OuterXml
    End Function

  End Class

  ''' <summary>
  ''' The type code is written in decimal here, unlike the others: 151 equals &amp;H97. As with the
  ''' transaction markers, the body is just a 32-bit TimeOffset.
  ''' </summary>
  <CLSCompliant(False)>
  <CFEPITCH.PITCHMessageType(151, T4.Messages.MessageType.CFEPITCHUnitClear)>
  Public Class MsgCFEPITCHUnitClear
    Inherits MsgCFEPITCH

    Public TimeOffset As UInteger

    Public Sub New()
      MyBase.New(MessageType.CFEPITCHUnitClear, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
      MyBase.New(MessageType.CFEPITCHUnitClear, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
      Dim lmsMessage As New MemoryStream
      Dim lbwWriter As New BinaryWriter(lmsMessage)
      WritePITCHUInt32(TimeOffset, lbwWriter)
      Return lmsMessage.ToArray
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Using lbrReader As New BinaryReader(New MemoryStream(pbData))
        TimeOffset = ReadPITCHUInt32(lbrReader)
      End Using
    End Sub
    Protected Overrides Function BuildMessageXML() As String
      Dim ldoXMLDoc As New XmlDocument
      Dim lbnBaseNode = ldoXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
      ldoXMLDoc.AppendChild(lbnBaseNode)

      XMLUtil.SaveAttribute(lbnBaseNode, "TimeOffset", TimeOffset)

      Return lbnBaseNode.OuterXml
    End Function

  End Class

End Namespace
