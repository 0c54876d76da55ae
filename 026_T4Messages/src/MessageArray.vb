' Holds an ordered list of other messages and serializes them as one message, so a group can
' travel or be logged together. Each element is written with its type, version and byte length, so
' parsing can rebuild it through Message.GetMessageFromMessageType. The list is created only in
' BaseInitMessageData or BaseParseMessageBytes, so Add and AddRange depend on one of them having
' run first. The Base helpers take an external writer, reader or node, which lets a derived class
' embed the list within its own layout.
Imports System.IO
Imports System.Xml

''' <summary>
''' Contains an array of other messages.
''' </summary>
Public Class MessageArray
  Inherits Message

#Region "Version History"
  'Version  Date         Reason
  '1        10/3/2004    Initial
#End Region

  Public Const mciMessageVersion As Short = 1
  ''' <summary>
  ''' Holds Message instances only; Item casts each entry back to Message on read.
  ''' </summary>
  Private moCol As ArrayList

  Public Sub New()
    MyBase.New(MessageType.MessageArray, MessageCategory.None, mciMessageVersion)
  End Sub

  Public Sub New(ByVal poCol As ICollection)
    MyBase.New(MessageType.MessageArray, MessageCategory.None, mciMessageVersion)
    AddRange(poCol)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MessageArray, MessageCategory.None, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory)
    MyBase.New(penType, penCategory, mciMessageVersion)
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short)
    MyBase.New(penType, penCategory, piMessageVersion)
  End Sub

  Protected Sub New(ByVal penType As MessageType, ByVal penCategory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(penType, penCategory, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Public Sub Add(ByVal poMessage As Message)
    'ACCEPTING NULL VALUES INTO THIS COLLECTION CAUSES LATER ERRORS
    If Not poMessage Is Nothing Then
      moCol.Add(poMessage)
      ' The array's tag timestamp follows the earliest StartTime seen among the added messages, so
      ' it reflects the oldest member.
      If poMessage.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then moTagTimestamp = poMessage.moTagTimestamp
    End If
  End Sub

  Public Sub AddRange(ByVal poCol As ICollection)

    For Each loMessage As Message In poCol
      moCol.Add(loMessage)
      If loMessage.moTagTimestamp.StartTime < moTagTimestamp.StartTime Then moTagTimestamp = loMessage.moTagTimestamp
      ' Each element's category bits are ORed in, so the array's category covers every category it
      ' contains; Add does not do this.
      If (MessageCategory And loMessage.MessageCategory) <> loMessage.MessageCategory Then MessageCategory = MessageCategory Or loMessage.MessageCategory
    Next

  End Sub

  Public ReadOnly Property Count() As Integer
    Get
      Return moCol.Count
    End Get
  End Property

  Default Public ReadOnly Property Item(ByVal index As Integer) As Message
    Get
      Return CType(moCol.Item(index), Message)
    End Get
  End Property

  Public Function GetEnumerator() As IEnumerator
    Return moCol.GetEnumerator
  End Function

  Public Sub Remove(ByVal index As Integer)
    moCol.RemoveAt(index)
  End Sub

  Public Sub Clear()
    moCol.Clear()
  End Sub

  ''' <summary>
  ''' Resets all fields to their default values.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
  End Sub

  Protected Sub BaseInitMessageData()
    moCol = New ArrayList
  End Sub

  ''' <summary>
  ''' Builds message bytes
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loMS As MemoryStream
    Dim loBW As BinaryWriter

    loMS = New MemoryStream
    loBW = New BinaryWriter(loMS, System.Text.Encoding.UTF8)

    BaseBuildMessageBytes(loBW)

    Return loMS.ToArray

  End Function

  Protected Sub BaseBuildMessageBytes(ByVal poWriter As BinaryWriter)
    Dim loMsg As Message = Nothing
    Dim i As Integer
    Try
      ' Layout is an Int16 count, then for each element an Int16 type, the version, an Int32
      ' length and the payload. Two messages of 10 and 4 bytes give 2 + 2×8 + 14 = 32 bytes. The
      ' count must fit in a Short.
      poWriter.Write(CType(moCol.Count, Short))
      For i = 0 To moCol.Count - 1
        loMsg = CType(moCol.Item(i), Message)
        poWriter.Write(CType(loMsg.MessageType, Short))
        poWriter.Write(loMsg.MessageVersion)
        poWriter.Write(loMsg.Bytes.Length)
        poWriter.Write(loMsg.Bytes)
      Next
    Catch ex As Exception
      Trace.WriteLine(String.Format("MessageArray::BaseBuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", moCol.Count, i, loMsg Is Nothing, ex.ToString, "Error"))
      ' Rethrowing after the trace keeps the original exception and stack trace for the caller.
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Parses bytes and populate message fields
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

    Dim loMS As MemoryStream
    Dim loBR As BinaryReader

    loMS = New MemoryStream(pbData)
    loBR = New BinaryReader(loMS, System.Text.Encoding.UTF8)

    BaseParseMessageBytes(loBR)

  End Sub

  Protected Sub BaseParseMessageBytes(ByVal poReader As BinaryReader)

    Dim loType As Short
    Dim liVersion As Short
    Dim liLength As Integer
    Dim lbData() As Byte
    Dim loMsg As Message

    ' Starting a fresh list keeps a repeated parse from appending to earlier contents.
    moCol = New ArrayList
    ' The count is read once as the loop bound; a count of zero leaves the list empty.
    For i As Integer = 0 To poReader.ReadInt16 - 1
      loType = poReader.ReadInt16
      liVersion = poReader.ReadInt16
      liLength = poReader.ReadInt32
      lbData = poReader.ReadBytes(liLength)
      loMsg = Message.GetMessageFromMessageType(loType, liVersion, lbData)
      ' Going through Add drops any Nothing result and updates the tag timestamp as each element
      ' arrives.
      Me.Add(loMsg)
    Next

  End Sub

  Protected Sub ListToXML(ByVal poNode As XmlNode)
    Dim loMsg As Message
    Dim loSB As Text.StringBuilder

    SaveAttribute(poNode, "Count", moCol.Count.ToString)

    loSB = New Text.StringBuilder
    For i As Integer = 0 To moCol.Count - 1
      loMsg = Me.Item(i)
      loSB.Append(loMsg.ToXML)
    Next
    ' Each element's XML becomes a child of the node, after the Count attribute set above.
    poNode.InnerXml = loSB.ToString

  End Sub

  Protected Overrides Function BuildMessageXML() As String

    Dim loDoc As System.Xml.XmlDocument
    Dim loNode As System.Xml.XmlNode

    loDoc = New System.Xml.XmlDocument
    loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

    loDoc.AppendChild(loNode)
    ListToXML(loNode)

    Return loNode.OuterXml

  End Function

End Class
