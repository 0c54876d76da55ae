' Carries a user's contract data: a user ID and name, and a list of series, each with expiry
' records holding data text, a deleted marker and an update time. The binary layout grows only at
' the end: version 1 ends after the series, version 2 adds Username, version 3 adds one UpdateTime
' per expiry. BuildMessageBytes always writes all three parts, and ParseMessageBytes reads each
' tail part only for versions that have it. BuildMessageXML renders the same tree as Series and
' Expiry elements.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgUserContractData
  Inherits Message

  Private Const mciMessageVersion As Short = 3

  Public UserID As String
  Public Username As String
  Public Series As List(Of SeriesItem)


  Public Sub New()
    MyBase.New(T4.Messages.MessageType.UserContractData, T4.Messages.MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(T4.Messages.MessageType.UserContractData, T4.Messages.MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    Username = ""
    Series = New List(Of SeriesItem)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim stm As New MemoryStream
    Dim wtr As New BinaryWriter(stm, System.Text.Encoding.UTF8)

    WriteShortString(wtr, Me.UserID)

    ' Int32 count that ParseMessageBytes reads once as its For bound; a count of 0 gives no
    ' series.
    wtr.Write(Me.Series.Count)
    For Each Item As SeriesItem In Me.Series

      WriteShortString(wtr, Item.UniqueID)
      WriteShortString(wtr, Item.ExchangeID)
      WriteShortString(wtr, Item.ContractID)

      wtr.Write(Item.Expiries.Count)
      For Each ExpItem As ExpiryItem In Item.Expiries
        wtr.Write(ExpItem.ExpiryDate)
        wtr.Write(ExpItem.Data)
        ' Current and Deleted are written as the sentinel bytes -127 and -128, other values as
        ' their own integer at byte size; ParseMessageBytes reverses the mapping.
        Select Case ExpItem.Deleted
          Case Deleted.Current
            WriteInt(wtr, CInt(CSByte(-127)), IntSize.Byte)
          Case Deleted.Deleted
            WriteInt(wtr, CInt(CSByte(-128)), IntSize.Byte)
          Case Else
            WriteInt(wtr, CInt(ExpItem.Deleted), IntSize.Byte)
        End Select
      Next
    Next


    ' Username sits after the series rather than beside UserID, because it is the version 2 part
    ' that ParseMessageBytes reads only after all series.
    WriteShortString(wtr, Me.Username)

    ' One Int64 of UpdateTime ticks per expiry, in the series-then-expiry order the parser walks;
    ' a series with 2 expiries and one with 0 add two values, 16 bytes.
    For Each Item As SeriesItem In Me.Series
      For Each ExpItem As ExpiryItem In Item.Expiries
        wtr.Write(ExpItem.UpdateTime.Ticks)
      Next
    Next

    Return stm.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim stm As New MemoryStream(pbData)
    Dim rdr As New BinaryReader(stm, System.Text.Encoding.UTF8)

    Me.Series = New List(Of SeriesItem)
    Me.UserID = ReadShortString(rdr)

    For i As Integer = 0 To rdr.ReadInt32 - 1

      Dim Item As New SeriesItem
      Item.UniqueID = ReadShortString(rdr)
      Item.ExchangeID = ReadShortString(rdr)
      Item.ContractID = ReadShortString(rdr)

      For j As Integer = 0 To rdr.ReadInt32 - 1
        Dim ExpItem As New ExpiryItem
        ExpItem.ExpiryDate = rdr.ReadInt32
        ExpItem.Data = rdr.ReadString
        Dim iDeleted As Integer = ReadInt(rdr, IntSize.Byte)
        Select Case iDeleted
          Case -128
            ExpItem.Deleted = Deleted.Deleted
          Case -127
            ExpItem.Deleted = Deleted.Current
          Case Else
            ExpItem.Deleted = CType(iDeleted, Deleted)
        End Select
        Item.Expiries.Add(ExpItem)
      Next

      Me.Series.Add(Item)
    Next

    ' Version 1 data has no Username, so it is set empty instead of read.
    If Me.MessageVersion > 1 Then
      Me.Username = ReadShortString(rdr)
    Else
      Me.Username = ""
    End If

    ' Below version 3, UpdateTime keeps its default value; the loops reuse the lists just parsed,
    ' so each tick value reaches the matching record.
    If Me.MessageVersion > 2 Then
      For Each Item As SeriesItem In Me.Series
        For Each ExpItem As ExpiryItem In Item.Expiries
          ExpItem.UpdateTime = New DateTime(rdr.ReadInt64)
        Next
      Next
    End If
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim xmlDoc As New XmlDocument
    Dim Node As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    xmlDoc.AppendChild(Node)

    XMLUtil.SaveAttribute(Node, "UserID", Me.UserID)
    XMLUtil.SaveAttribute(Node, "Username", Me.Username)

    For Each Item As SeriesItem In Me.Series
      Dim ChildNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "Series", "")
      Node.AppendChild(ChildNode)

      XMLUtil.SaveAttribute(ChildNode, "UniqueID", Item.UniqueID)
      XMLUtil.SaveAttribute(ChildNode, "ExchangeID", Item.ExchangeID)
      XMLUtil.SaveAttribute(ChildNode, "ContractID", Item.ContractID)

      For Each ExpItem As ExpiryItem In Item.Expiries
        Dim GrandChildNode As XmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "Expiry", "")
        ChildNode.AppendChild(GrandChildNode)
        XMLUtil.SaveAttribute(GrandChildNode, "ExpiryDate", ExpItem.ExpiryDate)
        XMLUtil.SaveAttribute(GrandChildNode, "Data", ExpItem.Data)
        XMLUtil.SaveAttribute(GrandChildNode, "UpdateTime", ExpItem.UpdateTime)
        ' XML shows the enum's integer value, not the sentinel wire bytes.
        XMLUtil.SaveAttribute(GrandChildNode, "Deleted", CInt(ExpItem.Deleted))

      Next
    Next
    Return Node.OuterXml
  End Function

  Public Class SeriesItem
    Public UniqueID As String
    Public ExchangeID As String
    Public ContractID As String
    Public Expiries As New List(Of ExpiryItem)
  End Class

  Public Class ExpiryItem
    Public ExpiryDate As Integer
    Public Data As String
    Public Deleted As Deleted
    Public UpdateTime As DateTime
  End Class

End Class
