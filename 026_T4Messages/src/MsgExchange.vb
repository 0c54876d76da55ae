' Defines the RTD request and reply messages that list exchanges and the contracts of one
' exchange. Each of the four message classes overrides InitMessageData, BuildMessageBytes,
' ParseMessageBytes and BuildMessageXML, so the field sequence one build method writes is exactly
' the sequence its parse method reads back. The two list replies keep a Dictionary and a List in
' step. The list fixes the order used for enumeration and serialization, and the dictionary backs
' the indexer and the duplicate check in Add. Nested Contract and Exchange classes write and read
' their own two strings through the writer or reader their parent passes in.
Imports System.IO
Imports System.Text
Imports T4.Common
Imports T4.Common.MsgCommon

''' <summary>
''' Reply listing the contracts of one exchange. Build it with the exchangeid constructor and call
''' Add once per contract before serializing. Parsing refills both collections from the payload.
''' </summary>
Public Class MsgRTDContractList
  Inherits Message
  Implements IEnumerable(Of MsgRTDContractList.Contract)

#Region " Variables, Properties, Enumerators etc "

  ''' <summary>
  ''' The version passed to the base class. This payload has no version-dependent fields, so its
  ''' layout does not change with MessageVersion.
  ''' </summary>
  Private Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' Lookup by contract ID, holding the same Contract objects as moContractList, one per distinct
  ''' ID.
  ''' </summary>
  Private moContractDict As Dictionary(Of String, Contract)
  ''' <summary>
  ''' Insertion-ordered list walked by enumeration, BuildMessageBytes and BuildMessageXML.
  ''' </summary>
  Private moContractList As List(Of Contract)

  Private msExchangeID As String
  Public ReadOnly Property ExchangeID() As String
    Get
      Return msExchangeID
    End Get
  End Property

  ''' <summary>
  ''' Returns Nothing for an unknown ID instead of throwing, so callers must test the result. A
  ''' Nothing contractID still throws, because Dictionary rejects null keys.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal contractID As String) As Contract
    Get
      Dim result As Contract
      Dim resultContract As Contract = Nothing
      If moContractDict.TryGetValue(contractID, resultContract) Then
        result = resultContract
      Else
        result = Nothing
      End If
      Return result
    End Get
  End Property

#End Region

  Public Sub New()
    MyBase.New(MessageType.RTDContractList, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.RTDContractList, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Sets the exchange whose contracts the reply describes; contracts are added afterwards with
  ''' Add.
  ''' </summary>
  Public Sub New(ByVal exchangeid As String)
    MyBase.New(MessageType.RTDContractList, MessageCategory.RTD, mciMessageVersion)
    Me.msExchangeID = exchangeid
  End Sub

  ''' <summary>
  ''' After this reset the message serializes as an empty length-prefixed string followed by a zero
  ''' Int32 count.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    moContractDict = New Dictionary(Of String, Contract)
    moContractList = New List(Of Contract)

    msExchangeID = ""
  End Sub


  Public Function IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of Contract) Implements System.Collections.Generic.IEnumerable(Of Contract).GetEnumerator
    Return moContractList.GetEnumerator()
  End Function

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return IEnumerable_GetEnumerator()
  End Function

  ''' <summary>
  ''' The layout is ExchangeID, an Int32 count, then each contract's ID and description. For
  ''' example, ExchangeID "AB" with no contracts gives 1 length byte + 2 characters + 4 count bytes
  ''' = 7 bytes.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim stream As New MemoryStream
    Dim writer As New BinaryWriter(stream, Encoding.UTF8)

    ' ExchangeID must not be Nothing here, because BinaryWriter.Write(String) throws on a null
    ' string. Strings are written with a 7-bit encoded length prefix followed by UTF-8 bytes.
    writer.Write(ExchangeID)
    ' The count is a 4-byte little-endian Int32, matched by ReadInt32 in ParseMessageBytes.
    writer.Write(moContractList.Count)
    For Each contract As Contract In moContractList
      contract.BuildMessageBytes(writer)
    Next

    Return stream.ToArray()
  End Function

  ''' <summary>
  ''' Reads fields in exactly the order BuildMessageBytes wrote them, so any change to one must be
  ''' mirrored in the other.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim stream As New MemoryStream(pbData)
    Dim reader As New BinaryReader(stream, Encoding.UTF8)

    ' Fresh collections replace any earlier contracts, so parsing never merges with earlier
    ' contents.
    moContractDict = New Dictionary(Of String, Contract)
    moContractList = New List(Of Contract)

    msExchangeID = reader.ReadString()
    Dim iCount As Integer = reader.ReadInt32
    moContractList = New List(Of Contract)
    Dim list As New List(Of Contract)
    ' A zero count leaves both collections empty. A truncated payload makes BinaryReader throw
    ' EndOfStreamException part-way, after the contracts read so far have been added.
    For i As Integer = 0 To iCount - 1
      Dim oContract As New Contract()
      oContract.ParseMessageBytes(reader)
      moContractList.Add(oContract)
      ' If the payload repeats an ID, the list keeps both entries, while the dictionary maps the
      ' ID to the later one.
      moContractDict(oContract.ContractID) = oContract
    Next
  End Sub

  ''' <summary>
  ''' Builds a root element named after the message type, with an ExchangeID attribute and one
  ''' Contract child per list entry, in list order.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim document As New System.Xml.XmlDocument
    Dim node As System.Xml.XmlNode = document.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
    document.AppendChild(node)

    XMLUtil.SaveAttribute(node, "ExchangeID", ExchangeID)

    For Each contract As Contract In moContractList
      contract.BuildMessageXML(node)
    Next

    Return node.OuterXml()
  End Function

  ''' <summary>
  ''' Ignores an ID that is already present, so the first description wins and the two collections
  ''' stay in step. A new contract goes to the end of the enumeration and serialization order.
  ''' </summary>
  Public Sub Add(contractID As String, description As String)

    If moContractDict.ContainsKey(contractID) Then
      Return
    End If

    Dim oContract As New Contract(contractID, description)
    moContractDict(contractID) = oContract
    moContractList.Add(oContract)

  End Sub
  ''' <summary>
  '''   Hold contract information
  ''' </summary>
  Public Class Contract

    ''' <summary>
    ''' Empty-string defaults let a contract made with the parameterless constructor still be
    ''' written by BinaryWriter.
    ''' </summary>
    Private msContractID As String = ""
    Private msDescription As String = ""

    ''' <summary>
    ''' Used by ParseMessageBytes, which then fills the fields from the reader.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(contractID As String, description As String)
      msContractID = contractID
      msDescription = description
    End Sub

    Public ReadOnly Property ContractID As String
      Get
        Return msContractID
      End Get
    End Property

    Public ReadOnly Property Description As String
      Get
        Return msDescription
      End Get
    End Property

    ''' <summary>
    ''' Writes the ID and then the description as length-prefixed UTF-8 strings; ParseMessageBytes
    ''' below reads them in the same order.
    ''' </summary>
    Friend Sub BuildMessageBytes(ByVal poWriter As BinaryWriter)
      poWriter.Write(msContractID)
      poWriter.Write(msDescription)
    End Sub

    Friend Sub ParseMessageBytes(ByVal poReader As BinaryReader)
      msContractID = poReader.ReadString
      msDescription = poReader.ReadString
    End Sub

    ''' <summary>
    ''' Creates the Contract element through the parent's OwnerDocument, so it belongs to the same
    ''' document it is appended to.
    ''' </summary>
    Public Sub BuildMessageXML(ByVal poNode As System.Xml.XmlNode)
      Dim node As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Contract", "")
      poNode.AppendChild(node)

      XMLUtil.SaveAttribute(node, "ContractID", msContractID)
      XMLUtil.SaveAttribute(node, "Description", msDescription)
    End Sub

  End Class

End Class

''' <summary>
''' Request naming the exchange whose contract list is wanted; its payload is the single ExchangeID
''' string.
''' </summary>
Public Class MsgRTDContractListRequest
  Inherits Message

  Private Const mciMessageVersion As Short = 1

#Region " Variables, Properties, Enumerators etc "

  Private msExchangeID As String
  Public ReadOnly Property ExchangeID() As String
    Get
      Return msExchangeID
    End Get
  End Property

#End Region

  Public Sub New()
    MyBase.New(MessageType.RTDContractListRequest, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.RTDContractListRequest, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Public Sub New(ByVal exchangeID As String)
    MyBase.New(MessageType.RTDContractListRequest, MessageCategory.RTD, mciMessageVersion)

    msExchangeID = exchangeID
  End Sub

  ''' <summary>
  ''' An empty ExchangeID still serializes, as a single zero length byte.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    msExchangeID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim stream As New MemoryStream
    Dim writer As New BinaryWriter(stream, Encoding.UTF8)

    writer.Write(ExchangeID)

    Return stream.ToArray()
  End Function

  ''' <summary>
  ''' Reads back the one string BuildMessageBytes wrote.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim stream As New MemoryStream(pbData)
    Dim reader As New BinaryReader(stream, Encoding.UTF8)

    msExchangeID = reader.ReadString()
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim document As New System.Xml.XmlDocument
    Dim node As System.Xml.XmlNode = document.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
    document.AppendChild(node)

    XMLUtil.SaveAttribute(node, "ExchangeID", ExchangeID)

    Return node.OuterXml()
  End Function

End Class

''' <summary>
''' Reply listing exchanges. Unlike the contract list it has no header field, so the payload is just
''' a count and the Exchange entries.
''' </summary>
Public Class MsgRTDExchangeList
  Inherits Message
  Implements IEnumerable(Of MsgRTDExchangeList.Exchange)

#Region " Variables, Properties, Enumerators etc "

  Private Const mciMessageVersion As Short = 1

  Private moExchangeDict As Dictionary(Of String, Exchange)
  Private moExchangeList As List(Of Exchange)

  Default Public ReadOnly Property Item(ByVal exchangeID As String) As Exchange
    Get
      Dim result As Exchange
      Dim resultExchange As Exchange = Nothing
      If moExchangeDict.TryGetValue(exchangeID, resultExchange) Then
        result = resultExchange
      Else
        result = Nothing
      End If
      Return result
    End Get
  End Property

#End Region

  Public Sub New()
    MyBase.New(MessageType.RTDExchangeList, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.RTDExchangeList, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Public Sub New(ByVal accountid As String, ByVal name As String, ByVal number As String, ByVal firm As String, ByVal warningthresholdmargin As Integer, ByVal warningthresholdpl As Integer, ByVal warningthresholdll As Integer, ByVal warningthresholdworst As Integer, ByVal mode As AccountMode, ByVal maxposition As Integer)
    MyBase.New(MessageType.RTDExchangeList, MessageCategory.RTD, mciMessageVersion)

  End Sub

  ''' <summary>
  ''' Empty collections let Add and serialization work before anything is parsed.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    moExchangeDict = New Dictionary(Of String, Exchange)()
    moExchangeList = New List(Of Exchange)()
  End Sub


  Public Function IEnumerable_GetEnumerator() As System.Collections.Generic.IEnumerator(Of Exchange) Implements System.Collections.Generic.IEnumerable(Of Exchange).GetEnumerator
    Return moExchangeList.GetEnumerator()
  End Function

  Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
    Return IEnumerable_GetEnumerator()
  End Function

  ''' <summary>
  ''' The payload is an Int32 count followed by each exchange's ID and description. For example, one
  ''' exchange "X" with description "" gives 4 + 2 + 1 = 7 bytes.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim stream As New MemoryStream
    Dim writer As New BinaryWriter(stream, Encoding.UTF8)

    writer.Write(moExchangeList.Count)
    For Each exchange As Exchange In moExchangeList
      exchange.BuildMessageBytes(writer)
    Next

    Return stream.ToArray()
  End Function

  ''' <summary>
  ''' Public wrapper that returns only the payload produced by BuildMessageBytes.
  ''' </summary>
  Public Function BuildBytes() As Byte()
    Return BuildMessageBytes()
  End Function

  ''' <summary>
  ''' Counterpart of BuildBytes; it replaces the current exchanges with those decoded from the
  ''' payload.
  ''' </summary>
  Public Sub ParseBytes(ByVal pbData() As Byte)
    ParseMessageBytes(pbData)
  End Sub

  ''' <summary>
  ''' Mirrors BuildMessageBytes field for field. A zero count leaves both collections empty.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim stream As New MemoryStream(pbData)
    Dim reader As New BinaryReader(stream, Encoding.UTF8)

    Dim iCount As Integer = reader.ReadInt32
    moExchangeList = New List(Of Exchange)()
    moExchangeDict = New Dictionary(Of String, Exchange)()
    Dim oExchanges As New List(Of Exchange)
    For i As Integer = 0 To iCount - 1
      Dim oExchange As New Exchange
      oExchange.ParseMessageBytes(reader)
      moExchangeList.Add(oExchange)
      ' A repeated ID in the payload appears twice in the list, while the dictionary keeps the
      ' later entry.
      moExchangeDict(oExchange.ExchangeID) = oExchange
    Next
  End Sub

  ''' <summary>
  ''' One Exchange child per list entry, in list order, under a root element named after the message
  ''' type.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim document As New System.Xml.XmlDocument
    Dim node As System.Xml.XmlNode = document.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
    document.AppendChild(node)

    For Each exchange As Exchange In moExchangeList
      exchange.BuildMessageXML(node)
    Next

    Return node.OuterXml()
  End Function

  ''' <summary>
  ''' Duplicate IDs are ignored and the first description is kept, so the dictionary and the list
  ''' always stay in step.
  ''' </summary>
  Public Sub Add(exchangeID As String, description As String)

    If moExchangeDict.ContainsKey(exchangeID) Then
      Return
    End If

    Dim oExchange As New Exchange(exchangeID, description)
    moExchangeDict(exchangeID) = oExchange
    moExchangeList.Add(oExchange)

  End Sub
  ''' <summary>
  '''   Hold Exchange Information
  ''' </summary>
  Public Class Exchange

    Private msExchangeID As String = ""
    Private msDescription As String = ""

    Public Sub New()
    End Sub

    Public Sub New(exchangeID As String, description As String)
      msExchangeID = exchangeID
      msDescription = description
    End Sub

    Public ReadOnly Property ExchangeID As String
      Get
        Return msExchangeID
      End Get
    End Property

    Public ReadOnly Property Description As String
      Get
        Return msDescription
      End Get
    End Property

    ''' <summary>
    ''' Same two-string layout as Contract: ID, then description, each length-prefixed.
    ''' </summary>
    Friend Sub BuildMessageBytes(ByVal poWriter As BinaryWriter)
      poWriter.Write(msExchangeID)
      poWriter.Write(msDescription)
    End Sub

    ''' <summary>
    ''' Must read in the same order BuildMessageBytes writes.
    ''' </summary>
    Friend Sub ParseMessageBytes(ByVal poReader As BinaryReader)
      msExchangeID = poReader.ReadString
      msDescription = poReader.ReadString
    End Sub

    ''' <summary>
    ''' Appends an Exchange element, created from the parent's document, with ExchangeID and
    ''' Description attributes.
    ''' </summary>
    Public Sub BuildMessageXML(ByVal poNode As System.Xml.XmlNode)
      Dim node As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Exchange", "")
      poNode.AppendChild(node)

      XMLUtil.SaveAttribute(node, "ExchangeID", msExchangeID)
      XMLUtil.SaveAttribute(node, "Description", msDescription)
    End Sub

  End Class

End Class

''' <summary>
''' Request for the exchange list. It carries no fields, so its payload is empty and its XML is a
''' bare element named after the message type.
''' </summary>
Public Class MsgRTDExchangeListRequest
  Inherits Message

  Private Const mciMessageVersion As Short = 1

#Region " Variables, Properties, Enumerators etc "
#End Region

  Public Sub New()
    MyBase.New(MessageType.RTDExchangeListRequest, MessageCategory.RTD, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
    MyBase.New(MessageType.RTDExchangeListRequest, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
  End Sub

  ''' <summary>
  ''' Returns a zero-length array, because nothing is written.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim stream As New MemoryStream
    Dim writer As New BinaryWriter(stream, Encoding.UTF8)


    Return stream.ToArray()
  End Function

  ''' <summary>
  ''' Nothing is read, matching the empty payload.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim stream As New MemoryStream(pbData)
    Dim reader As New BinaryReader(stream, Encoding.UTF8)

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim document As New System.Xml.XmlDocument
    Dim node As System.Xml.XmlNode = document.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
    document.AppendChild(node)

    Return node.OuterXml()
  End Function

End Class
