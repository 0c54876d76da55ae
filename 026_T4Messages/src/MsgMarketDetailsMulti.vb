' Bundles a list of child messages under one filter id so that they travel as a single depth
' message. BuildMessageBytes and ParseMessageBytes mirror each other. The layout is the filter id,
' an Int16 count and the first children, then the exchange, contract and expired flag, then an
' Int32 overflow count and any remaining children. ParseMessageBytes reads the second section only
' when MessageVersion is above 1 and the third only when it is above 2, so older payloads still
' parse. Add and AddRange fill the list and pull the earliest child start time into this message's
' tag timestamp.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.xml
Imports System.Text
Imports System.Collections.Generic

Public Class MsgMarketDetailsMulti
  Inherits Message
  ''' <summary>
  ''' This is the highest layout that is written; payloads parsed under versions 1 and 2 skip the
  ''' trailing sections.
  ''' </summary>
  Private Const mciMessageVersion As Short = 3S
  ''' <summary>
  ''' The id of the filter that created this message.
  ''' </summary>
  Public FilterID As String
  ''' <summary>
  ''' The exchange on which the contract runs / the exchange identifier if we
  ''' are quoting items from different exchanges as one.
  ''' </summary>
  Public ExchangeID As String
  ''' <summary>
  ''' The Contract ID for the master product
  ''' </summary>
  Public ContractID As String
  Public Expired As Boolean
  ''' <summary>
  ''' Holds the child messages as Message objects; InitMessageData and ParseMessageBytes each
  ''' replace it with a new empty list.
  ''' </summary>
  Private moCol As ArrayList

  Public Sub New()
    MyBase.New(MessageType.MarketDetailsMulti, MessageCategory.Depth, mciMessageVersion)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDetailsMulti, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    moCol = New ArrayList
    FilterID = ""
    ExchangeID = ""
    ContractID = ""
  End Sub
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As New IO.MemoryStream
    Dim loBW As New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

    ' A Nothing filter id is written as an empty length-prefixed string, so the reader always
    ' finds a string in this slot.
    loBW.Write(IfNull(FilterID, ""))
    Dim i As Integer
    Dim loMsg As Message = Nothing
    ' The child count in the first block is capped at the Int16 range. For example, 40000 children
    ' write 32767 here, and the remaining 7233 go to the overflow block below.
    Dim liCount As Short = CShort(Math.Min(moCol.Count, 32767))
    ' An exception here is traced and rethrown, so no partly written block is returned.
    Try
      loBW.Write(liCount)
      For i = 0 To liCount - 1
        loMsg = CType(moCol(i), Message)
        ' Each child is framed as type, version, byte length and bytes, which is exactly what
        ' ParseMessageBytes reads back before handing them to GetMessageFromMessageType.
        loBW.Write(CShort(loMsg.MessageType))
        loBW.Write(loMsg.MessageVersion)
        loBW.Write(loMsg.Bytes.Length)
        loBW.Write(loMsg.Bytes)
      Next
    Catch ex As Exception
      Trace.WriteLine(String.Format("MsgMarketDetailsMulti::BuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", moCol.Count, i, loMsg Is Nothing, ex.ToString(), "Error"))
      Throw
    End Try

    WriteShortString(loBW, ExchangeID)
    WriteShortString(loBW, ContractID)
    WriteBoolean(loBW, Expired)

    ' The overflow count is written as an Int32 because the Max result is an Integer. It is zero
    ' unless the list held more than 32767 children, and it is read back only for version 3 and
    ' later.
    loBW.Write(Math.Max(0S, CInt(moCol.Count - liCount)))
    If moCol.Count > liCount Then
      Try
        For i = liCount To moCol.Count - 1
          loMsg = CType(moCol(i), Message)
          loBW.Write(CShort(loMsg.MessageType))
          loBW.Write(loMsg.MessageVersion)
          loBW.Write(loMsg.Bytes.Length)
          loBW.Write(loMsg.Bytes)
        Next
      Catch ex As Exception
        Trace.WriteLine(String.Format("MsgMarketDetailsMulti::BuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", moCol.Count, i, loMsg Is Nothing, ex.ToString(), "Error"))
        Throw
      End Try
    End If
    Return loMS.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moMessageStream As New IO.MemoryStream(pbData)
    Dim moParamFile As New IO.BinaryReader(moMessageStream, System.Text.Encoding.UTF8)

    ' The filter id is upper-cased on read but written as given, so a round trip can change its
    ' case.
    FilterID = UCase(moParamFile.ReadString)
    moCol = New ArrayList

    ' Count minus one is the last loop index; a count of zero gives -1, and the loop does not run.
    Dim liCount As Integer = moParamFile.ReadInt16 - 1
    For i As Integer = 0 To liCount
      Dim msgType As Short = moParamFile.ReadInt16
      Dim msgVersion As Short = moParamFile.ReadInt16
      Dim dataLength As Integer = moParamFile.ReadInt32
      Dim dataBytes() As Byte = moParamFile.ReadBytes(dataLength)
      Dim msg As Message = Message.GetMessageFromMessageType(msgType, msgVersion, dataBytes)
      ' Add drops a child that comes back as Nothing, but its bytes have already been read, so the
      ' next frame still lines up.
      Add(msg)
    Next

    ' Version 1 payloads end after the children, so the identifiers fall back to empty strings and
    ' Expired falls back to False.
    If Me.MessageVersion > 1 Then
      ExchangeID = ReadShortString(moParamFile)
      ContractID = ReadShortString(moParamFile)
      Expired = ReadBoolean(moParamFile)
    Else
      ExchangeID = ""
      ContractID = ""
      Expired = False
    End If
    ' Overflow children, which BuildMessageBytes writes past the 32767th, exist only from version
    ' 3 onward.
    If Me.MessageVersion > 2 Then
      liCount = moParamFile.ReadInt32 - 1
      For i As Integer = 0 To liCount
        Dim msgType As Short = moParamFile.ReadInt16
        Dim msgVersion As Short = moParamFile.ReadInt16
        Dim dataLength As Integer = moParamFile.ReadInt32
        Dim dataBytes() As Byte = moParamFile.ReadBytes(dataLength)
        Dim msg As Message = Message.GetMessageFromMessageType(msgType, msgVersion, dataBytes)
        Add(msg)
      Next
    End If
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xmldoc As New XmlDocument()
    Dim xmlelem As XmlNode = xmldoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
    xmldoc.AppendChild(xmlelem)

    XMLUtil.SaveAttribute(xmlelem, "FilterID", FilterID)
    XMLUtil.SaveAttribute(xmlelem, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(xmlelem, "ContractID", ContractID)
    XMLUtil.SaveAttribute(xmlelem, "Expired", Expired)
    XMLUtil.SaveAttribute(xmlelem, "Count", moCol.Count.ToString)

    Dim loSB As New System.Text.StringBuilder
    For i As Integer = 0 To moCol.Count - 1
      Dim loMsg As Message = Me.Item(i)
      loSB.Append(loMsg.ToXML)
    Next
    ' The children's XML is concatenated and set as inner XML, so each child appears as a nested
    ' element under this one.
    xmlelem.InnerXml = loSB.ToString

    Return (xmlelem.OuterXml)
  End Function

  Public Sub Add(ByVal poMessage As Message)
    If poMessage IsNot Nothing Then
      moCol.Add(poMessage)
      ' The earliest start time wins: if a child started before this message, the child's whole
      ' tag timestamp replaces this message's.
      If poMessage.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then
        moTagTimestamp = poMessage.moTagTimestamp
      End If
    End If
  End Sub
  ''' <summary>
  ''' Unlike Add, this does no Nothing check, and it also merges each child's category flags into
  ''' this message's category.
  ''' </summary>
  Public Sub AddRange(ByVal poCol As ICollection)
    For Each loMsg As Message In poCol
      moCol.Add(loMsg)
      If loMsg.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then
        moTagTimestamp = loMsg.moTagTimestamp
      End If
      ' Ensure the message category is set
      If (MessageCategory And loMsg.MessageCategory) <> loMsg.MessageCategory Then
        ' Category is handled as bit flags, so OR-ing in the child's bits keeps every bit that is
        ' already set.
        MessageCategory = MessageCategory Or loMsg.MessageCategory
      End If
    Next
  End Sub
  Public ReadOnly Property Count() As Integer
    Get
      Return moCol.Count
    End Get
  End Property
  ''' <summary>
  ''' Casts the stored entry back to Message; an index outside 0 to Count-1 makes the ArrayList
  ''' throw.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal index As Integer) As Message
    Get
      Return CType(moCol(index), Message)
    End Get
  End Property
  Public Function GetEnumerator() As IEnumerator
    Dim objEnumerator As IEnumerator = moCol.GetEnumerator()
    Return objEnumerator
  End Function
  ''' <summary>
  ''' Removing a child does not undo the tag timestamp or category that were merged in when it was
  ''' added.
  ''' </summary>
  Public Sub Remove(ByVal index As Integer)
    moCol.RemoveAt(index)
  End Sub
  Public Sub Clear()
    moCol.Clear()
  End Sub
End Class
