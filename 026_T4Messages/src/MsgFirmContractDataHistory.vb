' Carries a firm's contract-data history as a binary message and as XML: a firm ID, then a list of
' series, each holding expiry records with update details, data text and a deleted marker.
' BuildMessageBytes and ParseMessageBytes walk the same series-then-expiry order. Both keep every
' record's TradeDate in a trailing block after all series, so the data before that block matches
' the version 1 layout.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgFirmContractDataHistory
  Inherits Message

  ''' <summary>
  ''' Version this class writes; ParseMessageBytes reads the trailing TradeDate block only when the
  ''' message version is above 1.
  ''' </summary>
  Private Const mciMessageVersion As Short = 2

  Public FirmID As String
  Public Series As List(Of SeriesItem)

  Public Sub New()
    MyBase.New(T4.Messages.MessageType.FirmContractDataHistory, T4.Messages.MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(T4.Messages.MessageType.FirmContractDataHistory, T4.Messages.MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Protected Overrides Sub InitMessageData()
    FirmID = ""
    ' Series starts empty, so BuildMessageBytes writes a count of zero instead of touching a null
    ' list.
    Series = New List(Of SeriesItem)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim stm As New MemoryStream
    Dim wtr As New BinaryWriter(stm, System.Text.Encoding.UTF8)

    WriteShortString(wtr, Me.FirmID)

    ' Int32 count that ParseMessageBytes reads once as its For bound; a count of 0 gives the loop
    ' 0 To -1 and no series.
    wtr.Write(Me.Series.Count)
    For Each Item As SeriesItem In Me.Series

      WriteShortString(wtr, Item.UniqueID)
      WriteShortString(wtr, Item.ExchangeID)
      WriteShortString(wtr, Item.ContractID)

      wtr.Write(Item.Expiries.Count)
      For Each ExpItem As ExpiryItem In Item.Expiries
        wtr.Write(ExpItem.ExpiryDate)
        wtr.Write(ExpItem.UpdateTime.Ticks)
        WriteShortString(wtr, ExpItem.UpdateUser)
        WriteShortString(wtr, ExpItem.UpdateType)
        ' BinaryWriter.Write(String) writes a length-prefixed UTF-8 string, matched by
        ' rdr.ReadString rather than ReadShortString; it throws if Data is Nothing.
        wtr.Write(ExpItem.Data)

        ' Current and Deleted go out as the sentinel bytes -127 and -128, any other value as its
        ' own integer at byte size; ParseMessageBytes maps the two sentinels back.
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

    ' One Int64 of TradeDate ticks per expiry, first series first: two series with 3 and 1
    ' expiries add four values, 32 bytes.
    For Each Item As SeriesItem In Me.Series
      For Each ExpItem As ExpiryItem In Item.Expiries
        wtr.Write(ExpItem.TradeDate.Ticks)
      Next
    Next

    Return stm.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData As Byte())
    Dim stm As New MemoryStream(pbData)
    Dim rdr As New BinaryReader(stm, System.Text.Encoding.UTF8)

    Me.Series = New List(Of SeriesItem)

    Me.FirmID = ReadShortString(rdr)

    For i As Integer = 0 To rdr.ReadInt32 - 1

      Dim Item As New SeriesItem
      Item.UniqueID = ReadShortString(rdr)
      Item.ExchangeID = ReadShortString(rdr)
      Item.ContractID = ReadShortString(rdr)

      For j As Integer = 0 To rdr.ReadInt32 - 1
        Dim ExpItem As New ExpiryItem
        ExpItem.ExpiryDate = rdr.ReadInt32
        ' Only Ticks travel, so DateTime.Kind is not kept across the round trip.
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

    ' Version 1 data ends after the series, and TradeDate keeps its default. The loops walk the
    ' lists just filled, so each Int64 reaches the record at the same position the writer used.
    If Me.MessageVersion > 1 Then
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

    XMLUtil.SaveAttribute(Node, "FirmID", Me.FirmID)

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
        ' XML gets the enum's integer value, not the -127/-128 wire bytes.
        XMLUtil.SaveAttribute(GrandChildNode, "Deleted", CInt(ExpItem.Deleted))

      Next
    Next

    Return Node.OuterXml
  End Function

  Public Class SeriesItem
    Public UniqueID As String
    Public ExchangeID As String
    Public ContractID As String

    ''' <summary>
    ''' Created with the item, so parsing can Add expiries straight after New SeriesItem.
    ''' </summary>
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
