' Carries a user's contract-data history: a user ID and name, and a list of series whose expiry
' records hold update time, user, type, data text and a deleted marker. Versions extend the binary
' layout only at the end: version 2 adds Username after the series, and version 3 adds a block of
' TradeDate ticks, one per expiry. BuildMessageBytes always writes the full version 3 form, and
' ParseMessageBytes reads the tail parts only when MessageVersion allows. BuildMessageXML gives
' Series and History elements.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgUserContractDataHistory
  Inherits Message

  Private Const mciMessageVersion As Short = 3

  Public UserID As String
  Public Username As String
  Public Series As List(Of SeriesItem)


  Public Sub New()
    MyBase.New(T4.Messages.MessageType.UserContractDataHistory, T4.Messages.MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(T4.Messages.MessageType.UserContractDataHistory, T4.Messages.MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    Username = ""
    ' Empty defaults let BuildMessageBytes run on a fresh instance, writing an empty UserID, a
    ' zero count and an empty Username.
    Series = New List(Of SeriesItem)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim stm As New MemoryStream
    Dim wtr As New BinaryWriter(stm, Encoding.UTF8)

    WriteShortString(wtr, Me.UserID)

    ' Int32 count, read once as the For bound in ParseMessageBytes; a count of 0 gives 0 To -1 and
    ' no series.
    wtr.Write(Me.Series.Count)
    For Each Item As SeriesItem In Me.Series

      WriteShortString(wtr, Item.UniqueID)
      WriteShortString(wtr, Item.ExchangeID)
      WriteShortString(wtr, Item.ContractID)

      wtr.Write(Item.Expiries.Count)
      For Each ExpItem As ExpiryItem In Item.Expiries
        wtr.Write(ExpItem.ExpiryDate)
        ' TradeDate is not written here but in the trailing block after Username, which keeps this
        ' record layout the same in all three versions.
        wtr.Write(ExpItem.UpdateTime.Ticks)
        WriteShortString(wtr, ExpItem.UpdateUser)
        WriteShortString(wtr, ExpItem.UpdateType)
        ' Length-prefixed string from BinaryWriter.Write(String), read by rdr.ReadString; it
        ' throws if Data is Nothing.
        wtr.Write(ExpItem.Data)

        ' -127 and -128 mark Current and Deleted; other values go out as their integer at byte
        ' size.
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

    ' Username comes after all series, matching the version 2 step in ParseMessageBytes.
    WriteShortString(wtr, Me.Username)

    ' Trailing TradeDate ticks, one Int64 per expiry in series-then-expiry order: series with 3
    ' and 1 expiries add four values, 32 bytes.
    For Each Item As SeriesItem In Me.Series
      For Each ExpItem As ExpiryItem In Item.Expiries
        wtr.Write(ExpItem.TradeDate.Ticks)
      Next
    Next
    Return stm.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim stm As New MemoryStream(pbData)
    Dim rdr As New BinaryReader(stm, Encoding.UTF8)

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
        ExpItem.UpdateTime = New Date(rdr.ReadInt64)
        ExpItem.UpdateUser = ReadShortString(rdr)
        ExpItem.UpdateType = ReadShortString(rdr)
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

    ' Version 1 data ends after the series, so Username is set empty.
    If Me.MessageVersion > 1 Then
      Me.Username = ReadShortString(rdr)
    Else
      Me.Username = ""
    End If

    ' Below version 3, TradeDate keeps its default. The loops walk the lists just filled, so each
    ' Int64 reaches the record the writer paired it with.
    If Me.MessageVersion > 2 Then
      For Each Item As SeriesItem In Me.Series
        For Each ExpItem As ExpiryItem In Item.Expiries
          ExpItem.TradeDate = New Date(rdr.ReadInt64)
        Next
      Next
    End If
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim Doc As New XmlDocument
    Dim Node As XmlNode = Doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    Doc.AppendChild(Node)

    XMLUtil.SaveAttribute(Node, "UserID", Me.UserID)
    XMLUtil.SaveAttribute(Node, "Username", Me.Username)

    For Each Item As SeriesItem In Me.Series
      Dim ChildNode As XmlNode = Node.OwnerDocument.CreateNode(XmlNodeType.Element, "Series", "")
      Node.AppendChild(ChildNode)

      XMLUtil.SaveAttribute(ChildNode, "UniqueID", Item.UniqueID)
      XMLUtil.SaveAttribute(ChildNode, "ExchangeID", Item.ExchangeID)
      XMLUtil.SaveAttribute(ChildNode, "ContractID", Item.ContractID)

      For Each ExpItem As ExpiryItem In Item.Expiries
        Dim GrandChildNode As XmlNode = Node.OwnerDocument.CreateNode(XmlNodeType.Element, "History", "")
        ChildNode.AppendChild(GrandChildNode)
        XMLUtil.SaveAttribute(GrandChildNode, "ExpiryDate", ExpItem.ExpiryDate)
        XMLUtil.SaveAttribute(GrandChildNode, "TradeDate", ExpItem.TradeDate)
        XMLUtil.SaveAttribute(GrandChildNode, "UpdateTime", ExpItem.UpdateTime)
        XMLUtil.SaveAttribute(GrandChildNode, "UpdateUser", ExpItem.UpdateUser)
        XMLUtil.SaveAttribute(GrandChildNode, "UpdateType", ExpItem.UpdateType)
        XMLUtil.SaveAttribute(GrandChildNode, "Data", ExpItem.Data)
        ' XML shows the enum's integer value rather than the -127/-128 bytes.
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
    Public TradeDate As Date
    Public UpdateTime As Date
    Public UpdateType As String
    Public UpdateUser As String
    Public Data As String
    Public Deleted As Deleted
  End Class

End Class
