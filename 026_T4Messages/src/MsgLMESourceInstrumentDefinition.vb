' Describes one instrument as a fixed 274-byte record. It holds a 2-character source and a UInt16
' action; 64-, 64-, 32-, 64- and 32-character text fields with an enabled byte after the second; a
' price type byte; a nullable Int64 reference; a 2-character ID; and 2 filler bytes.
' ParseMessageBytes reads the fields in the same order as BuildMessageBytes and discards the
' filler. BuildMessageXML shows every field except the filler.
#Region "Includes"
Imports System.IO

#End Region
<System.CLSCompliant(False)> _
<LMESource.LMESourceMessageTypeAttribute(300, T4.Messages.MessageType.LMESourceInstrumentDefinition)> _
Public Class MsgLMESourceInstrumentDefinition
    Inherits MsgLMESource
#Region "Includes"


#End Region

#Region "Constants"

#End Region

#Region "Member Variables"
    Public MDSource As String

    Public Action As UInt16

    Public InternalID As String

    Public ParentInternalID As String

    Public IsEnabled As Byte

    Public ShortName As String

    Public Name As String

    Public InstrumentType As String

    Public PriceType As Byte

    ''' <summary>
    ''' Nothing travels as Int64.MinValue through the nullable helpers.
    ''' </summary>
    Public StrikePriceTableRef As Int64?

    Public TasPriceTypeID As String

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.LMESourceInstrumentDefinition, MessageCategory.Misc)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.LMESourceInstrumentDefinition, MessageCategory.Misc, piMessageVersion, pbData)

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Setting the strings to "" makes unset text fields go out as zero bytes and parse back as "".
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.MDSource = ""
        Me.InternalID = ""
        Me.ParentInternalID = ""
        Me.ShortName = ""
        Me.Name = ""
        Me.InstrumentType = ""
        Me.TasPriceTypeID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()


        Dim loMSWriter As MemoryStream = New MemoryStream
        Dim loWriter As BinaryWriter = New BinaryWriter(loMSWriter)
        'Write Data

        MsgLMESource.WriteLMEString(Me.MDSource, 2, loWriter)
        MsgLMESource.WriteLMEUInt16(Me.Action, loWriter)
        ' Values longer than 64 characters are cut off here, so a longer InternalID does not
        ' survive the round trip.
        MsgLMESource.WriteLMEString(Me.InternalID, 64, loWriter)
        MsgLMESource.WriteLMEString(Me.ParentInternalID, 64, loWriter)
        MsgLMESource.WriteLMEByte(Me.IsEnabled, loWriter)
        MsgLMESource.WriteLMEString(Me.ShortName, 32, loWriter)
        MsgLMESource.WriteLMEString(Me.Name, 64, loWriter)
        MsgLMESource.WriteLMEString(Me.InstrumentType, 32, loWriter)
        MsgLMESource.WriteLMEByte(Me.PriceType, loWriter)
        ' Always 8 bytes; Nothing becomes Int64.MinValue.
        MsgLMESource.WriteLMEInt64N(Me.StrikePriceTableRef, loWriter)
        MsgLMESource.WriteLMEString(Me.TasPriceTypeID, 2, loWriter)
        ' Two zero filler bytes close the record.
        MsgLMESource.WriteLMEString("", 2, loWriter)

        Return loMSWriter.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)


        Dim loRdr As BinaryReader
        Dim loMs As MemoryStream

        loMs = New MemoryStream(pbData)
        loRdr = New BinaryReader(loMs)

        Me.MDSource = MsgLMESource.ReadLMEString(loRdr, 2)
        Me.Action = MsgLMESource.ReadLMEUInt16(loRdr)
        Me.InternalID = MsgLMESource.ReadLMEString(loRdr, 64)
        Me.ParentInternalID = MsgLMESource.ReadLMEString(loRdr, 64)
        Me.IsEnabled = MsgLMESource.ReadLMEByte(loRdr)
        Me.ShortName = MsgLMESource.ReadLMEString(loRdr, 32)
        Me.Name = MsgLMESource.ReadLMEString(loRdr, 64)
        Me.InstrumentType = MsgLMESource.ReadLMEString(loRdr, 32)
        Me.PriceType = MsgLMESource.ReadLMEByte(loRdr)
        Me.StrikePriceTableRef = MsgLMESource.ReadLMEInt64N(loRdr)
        Me.TasPriceTypeID = MsgLMESource.ReadLMEString(loRdr, 2)

        ' Consumes the 2 filler bytes; the result is discarded.
        MsgLMESource.ReadLMEString(loRdr, 2)

        loRdr.Close()

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As Xml.XmlDocument

        'Create the root node
        loDoc = New Xml.XmlDocument
        Dim loMain As Xml.XmlNode
        loMain = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loMain)

        'Save the attributes from the message
        If Me.SeqNum > 0 Then XMLUtil.SaveAttribute(loMain, "SeqNum", Me.SeqNum.ToString)
        XMLUtil.SaveAttribute(loMain, "MDSource", Me.MDSource)
        XMLUtil.SaveAttribute(loMain, "Action", Me.Action)
        XMLUtil.SaveAttribute(loMain, "InternalID", Me.InternalID)
        XMLUtil.SaveAttribute(loMain, "ParentInternalID", Me.ParentInternalID)
        XMLUtil.SaveAttribute(loMain, "IsEnabled", Me.IsEnabled)
        XMLUtil.SaveAttribute(loMain, "ShortName", Me.ShortName)
        XMLUtil.SaveAttribute(loMain, "Name", Me.Name)
        XMLUtil.SaveAttribute(loMain, "InstrumentType", Me.InstrumentType)
        XMLUtil.SaveAttribute(loMain, "PriceType", Me.PriceType)
        XMLUtil.SaveAttribute(loMain, "StrikePriceTableRef", Me.StrikePriceTableRef)
        XMLUtil.SaveAttribute(loMain, "TasPriceTypeID", Me.TasPriceTypeID)


        'Return the XML
        Return loMain.OuterXml
    End Function

#End Region

#Region "Properties"

#End Region

End Class
