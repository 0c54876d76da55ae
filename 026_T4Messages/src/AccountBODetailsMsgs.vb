''' <summary>
''' Defines four account messages that each turn their public fields into a byte payload, read that
''' payload back, and render the same data as one XML element. In every class BuildMessageBytes and
''' ParseMessageBytes must touch fields in the same order with matching writer and reader helpers,
''' because the payload carries no field names or tags. The three list-based messages keep entries
''' in a private collection that Add fills and Item, Count and GetEnumerator read. ParseMessageBytes
''' replaces that collection with a new one. Parsing upper-cases account identifiers in those three
''' messages, so a parsed copy can differ in case from the object that was sent.
''' </summary>
Public Class MsgAccountBOBalanceDetails
  Inherits Message

  ''' <summary>
  ''' Version written by this class. The parsing constructor hands it to the base together with the
  ''' version the incoming data arrived with.
  ''' </summary>
  Private Const mciMessageVersion As Short = 3

  'Header
  Public Account As String

  ''' <summary>
  ''' Still written and read in its wire slot right after Account, so dropping it from the byte
  ''' methods would shift every later field for the other side.
  ''' </summary>
  <Obsolete("No Longer Supported", False)> _
  Public NetLiq As Decimal

  Public NetCashOperations As Decimal
  ''' <summary>
  ''' Declared before Currency, but on the wire Currency is written and read first and CycleDate
  ''' follows it.
  ''' </summary>
  Public CycleDate As Date
  Public Currency As String
  Public AdminAction As Integer

  Public AccountName As String
  Public FirmCode As String
  Public OfficeCode As String
  Public SalesCode As String

  ' Data...
  Public TotalEndingCashBalance As Decimal
  Public PurchasingPower As Decimal
  Public StartOfDayNetLiquidationValue As Decimal
  Public MarginCredit As Decimal
  Public IntradayCommissionsApplied As Decimal
  Public IntradayFeesApplied As Decimal
  Public SecuritiesOnDeposit As Decimal
  Public InitialMargin As Decimal
  Public InitialMarginNominal As Decimal
  Public InitialMarginIncludingOrders As Decimal
  Public MaintenanceMargin As Decimal
  Public MaintenanceMarginNominal As Decimal
  Public MaintenanceMarginIncludingOrders As Decimal

  Public Sub New()
    MyBase.New(MessageType.AccountBOBalanceDetails, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountBOBalanceDetails, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Starts every string field as an empty string rather than Nothing. The Decimal, Date and
  ''' Integer fields keep their type defaults of zero and the minimum date.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Account = ""
    Currency = ""
    AccountName = ""
    FirmCode = ""
    OfficeCode = ""
    SalesCode = ""
  End Sub

  ''' <summary>
  ''' Fields go out in a fixed sequence with no tags: a short string for each text field and the
  ''' 7-bit helpers for the decimals, the date and AdminAction. ParseMessageBytes must mirror this
  ''' order exactly, so a new field belongs at the same position in both methods.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New System.IO.MemoryStream
    Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

    WriteShortString(oWriter, Me.Account)
    Write7BitDecimal(oWriter, Me.NetLiq)
    Write7BitDecimal(oWriter, Me.NetCashOperations)
    WriteShortString(oWriter, Me.Currency)
    Write7BitDatetime(oWriter, Me.CycleDate)
    Write7BitInt(oWriter, Me.AdminAction)
    WriteShortString(oWriter, Me.AccountName)
    WriteShortString(oWriter, Me.FirmCode)
    WriteShortString(oWriter, Me.OfficeCode)
    WriteShortString(oWriter, Me.SalesCode)
    Write7BitDecimal(oWriter, Me.TotalEndingCashBalance)
    Write7BitDecimal(oWriter, Me.PurchasingPower)
    Write7BitDecimal(oWriter, Me.StartOfDayNetLiquidationValue)
    Write7BitDecimal(oWriter, Me.MarginCredit)
    Write7BitDecimal(oWriter, Me.IntradayCommissionsApplied)
    Write7BitDecimal(oWriter, Me.IntradayFeesApplied)
    Write7BitDecimal(oWriter, Me.SecuritiesOnDeposit)
    Write7BitDecimal(oWriter, Me.InitialMargin)
    Write7BitDecimal(oWriter, Me.InitialMarginNominal)
    Write7BitDecimal(oWriter, Me.InitialMarginIncludingOrders)
    Write7BitDecimal(oWriter, Me.MaintenanceMargin)
    Write7BitDecimal(oWriter, Me.MaintenanceMarginNominal)
    Write7BitDecimal(oWriter, Me.MaintenanceMarginIncludingOrders)

    Return oStream.ToArray()
  End Function

  ''' <summary>
  ''' Reads every field without consulting MessageVersion, so the same layout is expected whatever
  ''' version the data was sent with. Each read lines up with the matching write in
  ''' BuildMessageBytes.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oStream As New System.IO.MemoryStream(pbData)
    Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    Me.Account = ReadShortString(oReader)
    Me.NetLiq = Read7BitDecimal(oReader)
    Me.NetCashOperations = Read7BitDecimal(oReader)
    Me.Currency = ReadShortString(oReader)
    Me.CycleDate = Read7BitDatetime(oReader)
    Me.AdminAction = Read7BitInt(oReader)

    Me.AccountName = ReadShortString(oReader)
    Me.FirmCode = ReadShortString(oReader)
    Me.OfficeCode = ReadShortString(oReader)
    Me.SalesCode = ReadShortString(oReader)

    Me.TotalEndingCashBalance = Read7BitDecimal(oReader)
    Me.PurchasingPower = Read7BitDecimal(oReader)
    Me.StartOfDayNetLiquidationValue = Read7BitDecimal(oReader)
    Me.MarginCredit = Read7BitDecimal(oReader)
    Me.IntradayCommissionsApplied = Read7BitDecimal(oReader)
    Me.IntradayFeesApplied = Read7BitDecimal(oReader)
    Me.SecuritiesOnDeposit = Read7BitDecimal(oReader)
    Me.InitialMargin = Read7BitDecimal(oReader)
    Me.InitialMarginNominal = Read7BitDecimal(oReader)
    Me.InitialMarginIncludingOrders = Read7BitDecimal(oReader)
    Me.MaintenanceMargin = Read7BitDecimal(oReader)
    Me.MaintenanceMarginNominal = Read7BitDecimal(oReader)
    Me.MaintenanceMarginIncludingOrders = Read7BitDecimal(oReader)

  End Sub

  ''' <summary>
  ''' Builds a detached document whose root element is named after the message type and holds one
  ''' attribute per field, including the obsolete NetLiq. Only that element's markup is returned,
  ''' with no XML declaration.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim oXML As New System.Xml.XmlDocument
    Dim oNode As System.Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    oXML.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "Account", Me.Account)
    XMLUtil.SaveAttribute(oNode, "NetLiq", Me.NetLiq)
    XMLUtil.SaveAttribute(oNode, "NetCashOperations", Me.NetCashOperations)
    XMLUtil.SaveAttribute(oNode, "Currency", Me.Currency)
    XMLUtil.SaveAttribute(oNode, "CycleDate", Me.CycleDate)
    XMLUtil.SaveAttribute(oNode, "AdminAction", Me.AdminAction)

    XMLUtil.SaveAttribute(oNode, "AccountName", Me.AccountName)
    XMLUtil.SaveAttribute(oNode, "FirmCode", Me.FirmCode)
    XMLUtil.SaveAttribute(oNode, "OfficeCode", Me.OfficeCode)
    XMLUtil.SaveAttribute(oNode, "SalesCode", Me.SalesCode)

    XMLUtil.SaveAttribute(oNode, "TotalEndingCashBalance", Me.TotalEndingCashBalance)
    XMLUtil.SaveAttribute(oNode, "PurchasingPower", Me.PurchasingPower)
    XMLUtil.SaveAttribute(oNode, "StartOfDayNetLiquidationValue", Me.StartOfDayNetLiquidationValue)
    XMLUtil.SaveAttribute(oNode, "MarginCredit", Me.MarginCredit)
    XMLUtil.SaveAttribute(oNode, "IntradayCommissionsApplied", Me.IntradayCommissionsApplied)
    XMLUtil.SaveAttribute(oNode, "IntradayFeesApplied", Me.IntradayFeesApplied)
    XMLUtil.SaveAttribute(oNode, "SecuritiesOnDeposit", Me.SecuritiesOnDeposit)
    XMLUtil.SaveAttribute(oNode, "InitialMargin", Me.InitialMargin)
    XMLUtil.SaveAttribute(oNode, "InitialMarginNominal", Me.InitialMarginNominal)
    XMLUtil.SaveAttribute(oNode, "InitialMarginIncludingOrders", Me.InitialMarginIncludingOrders)
    XMLUtil.SaveAttribute(oNode, "MaintenanceMargin", Me.MaintenanceMargin)
    XMLUtil.SaveAttribute(oNode, "MaintenanceMarginNominal", Me.MaintenanceMarginNominal)
    XMLUtil.SaveAttribute(oNode, "MaintenanceMarginIncludingOrders", Me.MaintenanceMarginIncludingOrders)

    Return oNode.OuterXml

  End Function

End Class

<Obsolete("Not needed when all servers are running 4.7.15", False)> _
Public Class MsgAccountBOPosition
  Inherits Message

  ''' <summary>
  ''' Version 2 data has the HasDecimalPrices flag and per-position prices after the position list.
  ''' ParseMessageBytes skips that section when MessageVersion is 1.
  ''' </summary>
  Private Const mciMessageVersion As Short = 2
  Public AccountID As String
  Public HasDecimalPrices As Boolean

  ''' <summary>
  ''' Untyped ArrayList of Position objects, created by InitMessageData and replaced on every parse.
  ''' An enumerator taken before a parse keeps walking the old list.
  ''' </summary>
  Private moPositions As System.Collections.ArrayList

  Public Sub New()
    MyBase.New(MessageType.AccountBOPosition, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountBOPosition, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    AccountID = ""
    moPositions = New System.Collections.ArrayList

  End Sub

  Public Sub Add(ByVal poPosition As Position)
    moPositions.Add(poPosition)
  End Sub

  ''' <summary>
  ''' Convenience overload that wraps the values in a new Position. poPrice may be Nothing, which
  ''' leaves that position without a price.
  ''' </summary>
  Public Sub Add(ByVal psMarketID As String, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal poPrice As Price?)
    moPositions.Add(New Position(psMarketID, penBuySell, piVolume, piTicks, poPrice))
  End Sub

  ''' <summary>
  ''' Returns the stored Position object itself, so changing its fields changes the message content.
  ''' An index outside 0 to Count - 1 makes ArrayList throw ArgumentOutOfRangeException.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal index As Integer) As Position
    Get
      Return (CType(moPositions.Item(index), Position))
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      Return (moPositions.Count)
    End Get
  End Property

  ''' <summary>
  ''' Hands out the ArrayList's own enumerator so For Each works over the message. Adding or
  ''' removing positions while enumerating makes that enumerator throw InvalidOperationException.
  ''' </summary>
  Public Function GetEnumerator() As System.Collections.IEnumerator
    Dim oEnumerator As System.Collections.IEnumerator
    oEnumerator = moPositions.GetEnumerator()
    Return oEnumerator
  End Function

  ''' <summary>
  ''' Unlike Item, an out-of-range index is ignored here without an error, and the list is left as
  ''' it was.
  ''' </summary>
  Public Sub Remove(ByVal index As Integer)
    If index >= 0 AndAlso index < moPositions.Count Then
      moPositions.RemoveAt(index)
    End If
  End Sub

  Public Sub Clear()
    moPositions.Clear()
  End Sub

  ''' <summary>
  ''' Writes two passes over the same list. The first pass writes each position's market, its
  ''' direction as a byte-wide int, and Volume and Ticks as plain 4-byte integers. The second writes
  ''' the HasDecimalPrices flag and then one price per position.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New System.IO.MemoryStream
    Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

    WriteShortString(oWriter, Me.AccountID)
    ' Count is a plain 4-byte little-endian integer. For example, three positions produce the
    ' bytes 03 00 00 00 before the first MarketID.
    oWriter.Write(moPositions.Count)
    Dim oPosition As Position
    For Each oPosition In moPositions
      WriteShortString(oWriter, oPosition.MarketID)
      WriteInt(oWriter, CInt(oPosition.BuySell), IntSize.Byte)
      oWriter.Write(oPosition.Volume)
      oWriter.Write(oPosition.Ticks)
    Next

    WriteBoolean(oWriter, HasDecimalPrices)
    ' Prices pair with positions purely by order, so both loops must walk the list the same way,
    ' and the parser's second loop must use the same count.
    For Each oPosition In moPositions
      WritePrice(oWriter, oPosition.Price)
    Next
    Return oStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oStream As New System.IO.MemoryStream(pbData)
    Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    moPositions = New System.Collections.ArrayList

    ' Upper-cases the account, so an ID sent as "ab12" reads back as "AB12".
    AccountID = UCase(ReadShortString(oReader))
    ' A count of zero or a negative value makes the loop body never run and leaves the new list
    ' empty.
    Dim iCount As Integer = oReader.ReadInt32()
    Dim i As Integer
    For i = 0 To iCount - 1
      Dim oPosition As New Position
      oPosition.MarketID = ReadShortString(oReader)
      oPosition.BuySell = CType(ReadInt(oReader, IntSize.Byte), BuySell)
      oPosition.Volume = oReader.ReadInt32()
      oPosition.Ticks = oReader.ReadInt32()
      moPositions.Add(oPosition)
    Next
    ' Version 1 data ends after the position list. In that case each new Position keeps Price as
    ' Nothing and HasDecimalPrices keeps whatever value it already had.
    If MessageVersion > 1 Then
      HasDecimalPrices = ReadBoolean(oReader)
      For i = 0 To iCount - 1
        ' Item returns the Position already stored in the list, and Position is a class, so
        ' assigning Price through it updates that entry in place.
        Item(i).Price = ReadPrice(oReader)
      Next
    End If

  End Sub

  ''' <summary>
  ''' The root element carries AccountID, HasDecimalPrices and Count attributes, with one Position
  ''' child element per entry in list order.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim oXML As New System.Xml.XmlDocument
    Dim oNode As System.Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    oXML.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)

    XMLUtil.SaveAttribute(oNode, "HasDecimalPrices", HasDecimalPrices)
    'Positions.
    XMLUtil.SaveAttribute(oNode, "Count", moPositions.Count.ToString())
    Dim oPosition As Position
    For Each oPosition In moPositions
      Dim oPositionNode As System.Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, "Position", "")
      oNode.AppendChild(oPositionNode)
      XMLUtil.SaveAttribute(oPositionNode, "MarketID", oPosition.MarketID)
      XMLUtil.SaveAttribute(oPositionNode, "BuySell", oPosition.BuySell.ToString())
      XMLUtil.SaveAttribute(oPositionNode, "Volume", oPosition.Volume.ToString())
      XMLUtil.SaveAttribute(oPositionNode, "Ticks", oPosition.Ticks.ToString())
      XMLUtil.SaveAttribute(oPositionNode, "Price", oPosition.Price)
    Next

    Return oNode.OuterXml

  End Function

  ''' <summary>
  ''' A reference type, so entries returned by Item can be edited in place. The empty constructor
  ''' serves ParseMessageBytes, which fills the fields one at a time.
  ''' </summary>
  Public Class Position
    Public MarketID As String
    Public BuySell As BuySell
    Public Volume As Integer
    ''' <summary>
    ''' Still written and read as a 4-byte integer in the first pass, so it keeps its place in the
    ''' byte layout alongside Price.
    ''' </summary>
    <Obsolete("Use Price Instead")> _
    Public Ticks As Integer
    Public Price As Price?

    Public Sub New()
    End Sub

    Public Sub New(ByVal psMarketID As String, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal poPrice As Price?)
      Me.MarketID = psMarketID
      Me.BuySell = penBuySell
      Me.Volume = piVolume
      Me.Ticks = piTicks
      Me.Price = poPrice
    End Sub
  End Class
End Class

''' <summary>
''' Single-pass counterpart of MsgAccountBOPosition without Ticks. Count and Volume use the 7-bit
''' int helper, and every position carries a non-nullable Price, so there is no flag and no version
''' branch.
''' </summary>
Public Class MsgAccountBOPositionD
  Inherits Message

  Private Const mciMessageVersion As Short = 1
  Public AccountID As String

  ''' <summary>
  ''' Typed list, so Item returns entries without a cast. It is replaced by a fresh list on each
  ''' parse.
  ''' </summary>
  Private moPositions As List(Of Position)

  Public Sub New()
    MyBase.New(MessageType.AccountBOPositionD, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountBOPositionD, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    AccountID = ""
    moPositions = New List(Of Position)
  End Sub

  Public Sub Add(ByVal poPosition As Position)
    moPositions.Add(poPosition)
  End Sub

  Public Sub Add(ByVal psMarketID As String, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal poPrice As Price)
    moPositions.Add(New Position(psMarketID, penBuySell, piVolume, poPrice))
  End Sub

  Default Public ReadOnly Property Item(ByVal index As Integer) As Position
    Get
      Return (moPositions.Item(index))
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      Return (moPositions.Count)
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator
    Dim oEnumerator As System.Collections.IEnumerator
    oEnumerator = moPositions.GetEnumerator()
    Return oEnumerator
  End Function

  ''' <summary>
  ''' Per message: AccountID, then the count, then for each position its MarketID, its direction as
  ''' a byte-wide int, Volume and Price. ParseMessageBytes reads back exactly this sequence.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New System.IO.MemoryStream
    Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

    WriteShortString(oWriter, Me.AccountID)
    Write7BitInt(oWriter, moPositions.Count)
    For Each oPosition As Position In moPositions
      WriteShortString(oWriter, oPosition.MarketID)
      WriteInt(oWriter, CInt(oPosition.BuySell), IntSize.Byte)
      Write7BitInt(oWriter, oPosition.Volume)
      Write7BitPrice(oWriter, oPosition.Price)
    Next

    Return oStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oStream As New System.IO.MemoryStream(pbData)
    Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    moPositions = New List(Of Position)

    ' Upper-cases AccountID just as MsgAccountBOPosition does, so parsed IDs never keep lowercase
    ' letters.
    AccountID = UCase(ReadShortString(oReader))
    ' A count of zero leaves the list empty, since the loop runs from 0 to -1.
    Dim iCount As Integer = Read7BitInt(oReader)
    For i As Integer = 0 To iCount - 1
      Dim oPosition As New Position
      oPosition.MarketID = ReadShortString(oReader)
      oPosition.BuySell = CType(ReadInt(oReader, IntSize.Byte), BuySell)
      oPosition.Volume = Read7BitInt(oReader)
      oPosition.Price = Read7BitPrice(oReader)
      moPositions.Add(oPosition)
    Next
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oXML As New System.Xml.XmlDocument
    Dim oNode As System.Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    oXML.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)

    'Positions.
    XMLUtil.SaveAttribute(oNode, "Count", moPositions.Count)
    For Each oPosition As Position In moPositions
      Dim oPositionNode As System.Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, "Position", "")
      oNode.AppendChild(oPositionNode)
      XMLUtil.SaveAttribute(oPositionNode, "MarketID", oPosition.MarketID)
      XMLUtil.SaveAttribute(oPositionNode, "BuySell", oPosition.BuySell.ToString())
      XMLUtil.SaveAttribute(oPositionNode, "Volume", oPosition.Volume.ToString())
      XMLUtil.SaveAttribute(oPositionNode, "Price", oPosition.Price)
    Next

    Return oNode.OuterXml

  End Function

  ''' <summary>
  ''' Price is a non-nullable structure here, so a Position made by the empty constructor holds
  ''' Price's default value until ParseMessageBytes fills it.
  ''' </summary>
  Public Class Position
    Public MarketID As String
    Public BuySell As BuySell
    Public Volume As Integer
    Public Price As Price

    Public Sub New()
    End Sub

    Public Sub New(ByVal psMarketID As String, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal poPrice As Price)
      Me.MarketID = psMarketID
      Me.BuySell = penBuySell
      Me.Volume = piVolume
      Me.Price = poPrice
    End Sub
  End Class
End Class

<Obsolete("Not needed when all servers are running 4.7.15", False)> _
Public Class MsgAccountComplete
  Inherits Message

  Private Const mciMessageVersion As Short = 1
  ''' <summary>
  ''' Holds account ID strings, created by InitMessageData and replaced on every parse. Add, Item
  ''' and Count all depend on it existing.
  ''' </summary>
  Private moCol As System.Collections.ArrayList

  Public Sub New()
    MyBase.New(MessageType.AccountComplete, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.AccountComplete, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Stores the string as given, including Nothing. BuildMessageBytes later sends Nothing as an
  ''' empty string.
  ''' </summary>
  Public Sub Add(ByVal psAccountID As String)
    moCol.Add(psAccountID)
  End Sub

  Default Public ReadOnly Property Item(ByVal index As Integer) As String
    Get
      Return (CType(moCol.Item(index), String))
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      Return (moCol.Count)
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator
    Dim oEnum As System.Collections.IEnumerator = moCol.GetEnumerator()
    Return oEnum
  End Function

  Protected Overrides Sub InitMessageData()
    moCol = New System.Collections.ArrayList
  End Sub

  ''' <summary>
  ''' Writes a 4-byte count, then each account as a BinaryWriter length-prefixed UTF-8 string. For
  ''' example, entries "A1" and Nothing produce count 2, then "A1", then an empty string.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New System.IO.MemoryStream
    Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

    oWriter.Write(moCol.Count)
    For Each sAccount As String In moCol
      oWriter.Write(IfNull(sAccount, ""))
    Next

    Return oStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oStream As New System.IO.MemoryStream(pbData)
    Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    moCol = New System.Collections.ArrayList

    Dim iCount As Integer = oReader.ReadInt32()
    Dim i As Integer
    For i = 0 To iCount - 1
      ' Upper-cases each ID. An entry sent as Nothing arrives as "" and stays an empty string
      ' rather than becoming Nothing again.
      moCol.Add(UCase(oReader.ReadString()))
    Next
  End Sub

  ''' <summary>
  ''' The root element carries a Count attribute, with one Account child per entry holding its
  ''' AccountID, in list order.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim oXML As New System.Xml.XmlDocument
    Dim oNode As System.Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    oXML.AppendChild(oNode)
    'Accounts.
    XMLUtil.SaveAttribute(oNode, "Count", moCol.Count.ToString())
    For Each sAccount As String In moCol
      Dim oNode2 As System.Xml.XmlNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, "Account", "")
      oNode.AppendChild(oNode2)
      XMLUtil.SaveAttribute(oNode2, "AccountID", sAccount)
    Next

    Return oNode.OuterXml

  End Function

End Class
