''' <summary>
''' Carries an account's balance figures and a balance change as raw BinaryWriter values, each with
''' an XML rendering. MsgAccountBalance writes its fields in a fixed order. It reads them back
''' behind a version check and end-of-data checks, so a shorter payload still parses and leaves the
''' absent trailing fields at their prior values. MsgAccountBalanceChange holds only an account and
''' a Decimal change. Both send a Nothing account as an empty string and upper-case it on parse.
''' </summary>
Public Class MsgAccountBalance
  Inherits Message

  Private Const mciMessageVersion As Short = 5
  Public AccountID As String
  Public NetLiqOrBalance As Double
  Public Cash As Double
  Public ImportedNetLiq As Decimal
  Public ImportedIntradayFees As Decimal
  Public ImportedIntradayCommissions As Decimal
  Public ImportedIntradayCashAdjustments As Decimal
  Public ImportedNetLiqDate As Date
  Public PrevImportedNetLiq As Decimal
  Public PrevImportedNetLiqDate As Date
  Public BalanceDetails As String
  Public IsBalance As Boolean

  Public Sub New()
    MyBase.New(MessageType.AccountBalance, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountBalance, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    AccountID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New System.IO.MemoryStream
    Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

    ' Strings are length-prefixed UTF-8, Doubles take 8 bytes, Decimals take 16, and each Date
    ' goes out as its 64-bit Ticks. BalanceDetails and everything after it must stay last, because
    ' the parser reads those fields only while bytes remain.
    oWriter.Write(IfNull(AccountID, ""))
    oWriter.Write(CType(NetLiqOrBalance, Double))
    oWriter.Write(CType(Cash, Double))
    oWriter.Write(ImportedNetLiq)
    ' Only Ticks is sent, so the Date's Kind is not carried and the parsed value comes back with
    ' Kind Unspecified.
    oWriter.Write(ImportedNetLiqDate.Ticks)
    oWriter.Write(PrevImportedNetLiq)
    oWriter.Write(PrevImportedNetLiqDate.Ticks)
    oWriter.Write(IfNull(BalanceDetails, ""))
    WriteBoolean(oWriter, IsBalance)
    oWriter.Write(ImportedIntradayFees)
    oWriter.Write(ImportedIntradayCommissions)
    oWriter.Write(ImportedIntradayCashAdjustments)

    Return oStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oStream As New System.IO.MemoryStream(pbData)
    Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    AccountID = UCase(oReader.ReadString())
    NetLiqOrBalance = oReader.ReadDouble()
    Cash = oReader.ReadDouble()
    ' Version 1 data holds only AccountID and the two Doubles. The four imported values then keep
    ' whatever they held before parsing.
    If MessageVersion > 1 Then
      ImportedNetLiq = oReader.ReadDecimal()
      ImportedNetLiqDate = New Date(oReader.ReadInt64())
      PrevImportedNetLiq = oReader.ReadDecimal()
      PrevImportedNetLiqDate = New Date(oReader.ReadInt64())
    End If
    ' Fields added after version 2 are read only when the data holds them.
    If oStream.Position < oStream.Length Then BalanceDetails = oReader.ReadString()
    ' Each check only tests that some byte remains, so these fields must keep this order, and any
    ' field added later must go after ImportedIntradayCashAdjustments in both methods.
    If oStream.Position < oStream.Length Then IsBalance = ReadBoolean(oReader)
    If oStream.Position < oStream.Length Then ImportedIntradayFees = oReader.ReadDecimal()
    If oStream.Position < oStream.Length Then ImportedIntradayCommissions = oReader.ReadDecimal()
    If oStream.Position < oStream.Length Then ImportedIntradayCashAdjustments = oReader.ReadDecimal()
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oXML As New System.Xml.XmlDocument
    Dim oNode As System.Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    oXML.AppendChild(oNode)
    '<AccountBalance AccountID="xxx" Balance="xxx"/>
    XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
    ' Two XML attribute names differ from their fields: NetLiqOrBalance appears as Balance and
    ' IsBalance as IsBeginningBalance. Readers of this XML must use those names.
    XMLUtil.SaveAttribute(oNode, "Balance", NetLiqOrBalance)
    XMLUtil.SaveAttribute(oNode, "Cash", Cash)
    XMLUtil.SaveAttribute(oNode, "ImportedNetLiq", ImportedNetLiq)
    XMLUtil.SaveAttribute(oNode, "ImportedNetLiqDate", ImportedNetLiqDate)
    XMLUtil.SaveAttribute(oNode, "PrevImportedNetLiq", PrevImportedNetLiq)
    XMLUtil.SaveAttribute(oNode, "PrevImportedNetLiqDate", PrevImportedNetLiqDate)
    XMLUtil.SaveAttribute(oNode, "BalanceDetails", BalanceDetails)
    XMLUtil.SaveAttribute(oNode, "IsBeginningBalance", IsBalance)
    XMLUtil.SaveAttribute(oNode, "ImportedIntradayFees", ImportedIntradayFees)
    XMLUtil.SaveAttribute(oNode, "ImportedIntradayCommissons", ImportedIntradayCommissions)
    XMLUtil.SaveAttribute(oNode, "ImportedIntradayCashAdjustments", ImportedIntradayCashAdjustments)

    Return oNode.OuterXml
  End Function

End Class

''' <summary>
''' The payload is the account string followed by Change as a 16-byte Decimal, with no
''' version-dependent parts.
''' </summary>
Public Class MsgAccountBalanceChange
  Inherits Message

  Private Const mciMessageVersion As Short = 1
  Public AccountID As String
  Public Change As Decimal

  Public Sub New()
    MyBase.New(MessageType.AccountBalanceChange, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountBalanceChange, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    AccountID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New System.IO.MemoryStream
    Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

    oWriter.Write(IfNull(AccountID, ""))
    oWriter.Write(Change)

    Return oStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oStream As New System.IO.MemoryStream(pbData)
    Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    AccountID = UCase(oReader.ReadString())
    Change = oReader.ReadDecimal()
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oXML As New System.Xml.XmlDocument
    Dim oNode As System.Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    oXML.AppendChild(oNode)
    '<AccountBalanceChange AccountID="xxx" Change="xxx"/>
    XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
    XMLUtil.SaveAttribute(oNode, "Change", Change)

    Return oNode.OuterXml
  End Function

End Class
