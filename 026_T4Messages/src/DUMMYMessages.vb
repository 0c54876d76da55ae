''' <summary>
''' Two order messages derived from Message each hold a header (Tag, MarketID and a timestamp) and a
''' list of nested Order records. Each can turn itself into a binary payload, rebuild itself from
''' one, and render itself as an XML string. The status message adds an action code, and each of its
''' orders carries an ID, a success flag and a reason. Each order in the submit message carries
''' side, volume, price, time type and price type. Callers fill the list through Add and read it
''' through Item, Count or enumeration. ParseMessageBytes must read the binary layout in exactly the
''' field order BuildMessageBytes writes it.
''' </summary>
Public Class MsgDUMMYOrderStatus
   Inherits Message

   ''' <summary>
   ''' Current layout version passed to the base class; the receiving constructor hands it over
   ''' alongside the sender's version.
   ''' </summary>
   Private Const mciMessageVersion As Short = 1

   Public Tag As String
   Public MarketID As String

   ''' <summary>
   ''' Sent on the wire as its Int32 enum value, so Pull, the third member, goes out as 2.
   ''' </summary>
   Public Action As ActionType

   ''' <summary>
   ''' Holds orders in insertion order; InitMessageData and ParseMessageBytes both replace it with a
   ''' new list, so parsing never appends to earlier items.
   ''' </summary>
   Private moCol As List(Of Order)

   ''' <summary>
   ''' Only Ticks are serialized, so after parsing the Kind is Unspecified whatever the sender used.
   ''' </summary>
   Public Time As DateTime

   Public Sub New()
      MyBase.New(MessageType.DUMMYOrderStatus, MessageCategory.Order, mciMessageVersion)
   End Sub

   ''' <summary>
   ''' Receiving constructor: passes the sender's version, this class's version and the raw payload
   ''' to the base class.
   ''' </summary>
   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
      MyBase.New(MessageType.DUMMYOrderStatus, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
      Tag = ""
      MarketID = ""

      moCol = New List(Of Order)

      ' Defaults the timestamp to creation time, so a sender need not set it.
      Time = HighResolutionDateTime.Now
   End Sub

   ''' <summary>
   ''' Layout: Tag, MarketID, Action as Int32, order count as Int32, then for each order OrderID
   ''' Int64, Success Boolean, Volume Int32, Price and Reason, and finally Time ticks as Int64. An
   ''' empty list writes a count of 0 and no order records.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oStream As New IO.MemoryStream()
      Dim oWriter As New IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

      WriteShortString(oWriter, Me.Tag)
      WriteShortString(oWriter, Me.MarketID)
      oWriter.Write(Convert.ToInt32(Me.Action))

      ' Write the List Count...
      oWriter.Write(moCol.Count)

      Dim oItem As Order

      For X As Integer = 0 To moCol.Count - 1

         oItem = Me.Item(X)

         oWriter.Write(oItem.OrderID)
         oWriter.Write(oItem.Success)
         oWriter.Write(oItem.Volume)
         WritePrice(oWriter, oItem.Price)

         ' Version 1...
         WriteShortString(oWriter, oItem.Reason)
      Next

      oWriter.Write(Time.Ticks)

      Return oStream.ToArray
   End Function

   ''' <summary>
   ''' Reads fields in exactly the order BuildMessageBytes wrote them, because reordering on either
   ''' side misaligns every later field. A truncated payload makes BinaryReader throw
   ''' EndOfStreamException.
   ''' </summary>
   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Dim oStream As New IO.MemoryStream(pbData)
      Dim oReader As New IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

      Me.Tag = ReadShortString(oReader)
      Me.MarketID = ReadShortString(oReader)
      Me.Action = CType(oReader.ReadInt32(), ActionType)

      moCol = New List(Of Order)

      Dim lsCount As Integer = oReader.ReadInt32()

      Dim llOrderID As Int64
      Dim lbSuccess As Boolean
      Dim liVolume As Integer
      Dim lPrice As Price
      Dim lsReason As String

      ' A count of zero or less runs no iterations and leaves the list empty.
      For X As Integer = 0 To lsCount - 1
         llOrderID = oReader.ReadInt64
         lbSuccess = oReader.ReadBoolean
         liVolume = oReader.ReadInt32()
         ' A missing price decodes as the default Price value rather than Nothing.
         lPrice = ReadPrice(oReader).GetValueOrDefault()
         lsReason = ReadShortString(oReader)

         moCol.Add(New Order(llOrderID, lbSuccess, liVolume, lPrice, lsReason))
      Next

      ' The ticks sit after the last order, so they are reached only once every order record has
      ' been consumed.
      Time = New DateTime(oReader.ReadInt64)
   End Sub

   ''' <summary>
   ''' The root element is named after MessageType and carries Tag, MarketID, Time and Count as
   ''' attributes, with one Order child element per item.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
      Dim oDocument As New Xml.XmlDocument()
      Dim oRoot As Xml.XmlNode = oDocument.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
      oDocument.AppendChild(oRoot)

      XMLUtil.SaveAttribute(oRoot, "Tag", Me.Tag)
      XMLUtil.SaveAttribute(oRoot, "MarketID", Me.MarketID)
      XMLUtil.SaveAttribute(oRoot, "Time", Me.Time)

      XMLUtil.SaveAttribute(oRoot, "Count", moCol.Count)
      For X As Integer = 0 To moCol.Count - 1

         Dim loChild As Xml.XmlNode = oDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
         oRoot.AppendChild(loChild)

         Dim loItem As Order = Me.Item(X)
         XMLUtil.SaveAttribute(loChild, "OrderID", loItem.OrderID)
         XMLUtil.SaveAttribute(loChild, "Success", loItem.Success)
         XMLUtil.SaveAttribute(loChild, "Volume", loItem.Volume)
         XMLUtil.SaveAttribute(loChild, "Price", loItem.Price)
         XMLUtil.SaveAttribute(loChild, "Reason", loItem.Reason)
      Next

      Return oRoot.OuterXml
   End Function

   Public Sub Add(ByVal plOrderID As Long, ByVal pbSuccess As Boolean, ByVal piVolume As Integer, ByVal pPrice As Price, ByVal psReason As String)
      moCol.Add(New Order(plOrderID, pbSuccess, piVolume, pPrice, psReason))
   End Sub

   ''' <summary>
   ''' Index must run from 0 to Count - 1; otherwise List(Of T) throws ArgumentOutOfRangeException.
   ''' </summary>
   Default Public ReadOnly Property Item(ByVal index As Integer) As Order
      Get
         Return moCol.Item(index)
      End Get
   End Property

   Public ReadOnly Property Count() As Integer
      Get
         Return moCol.Count
      End Get
   End Property

   ''' <summary>
   ''' The non-generic enumerator lets callers use For Each over the orders, which come back typed
   ''' as Object.
   ''' </summary>
   Public Function GetEnumerator() As IEnumerator
      Dim oList As IEnumerator = moCol.GetEnumerator
      Return oList
   End Function

   ''' <summary>
   ''' Immutable record: every field is ReadOnly and set only in the constructor.
   ''' </summary>
   Public Class Order

      Public ReadOnly OrderID As Long
      Public ReadOnly Success As Boolean
      Public ReadOnly Volume As Integer
      Public ReadOnly Price As Price
      Public ReadOnly Reason As String

      Public Sub New(ByVal plOrderID As Long, ByVal pbSuccess As Boolean, ByVal piVolume As Integer, ByVal pPrice As Price, ByVal psReason As String)
         OrderID = plOrderID
         Success = pbSuccess
         Volume = piVolume
         Price = pPrice
         Reason = psReason
      End Sub
   End Class


   Public Enum ActionType
      Submit
      Revise
      Pull
   End Enum
End Class

Public Class MsgDUMMYOrderSubmit
   Inherits Message

   Private Const mciMessageVersion As Short = 1

   Public Tag As String
   Public MarketID As String

   Private moCol As List(Of Order)

   Public Time As DateTime

   Public Sub New()
      MyBase.New(MessageType.DUMMYOrderSubmit, MessageCategory.Order, mciMessageVersion)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
      MyBase.New(MessageType.DUMMYOrderSubmit, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
      Tag = ""
      MarketID = ""

      moCol = New List(Of Order)

      Time = HighResolutionDateTime.Now
   End Sub

   ''' <summary>
   ''' Same framing as the status message but without Action; each order writes BuySell, Volume,
   ''' Price, TimeType and PriceType, with the enums written as Int32.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim oStream As New IO.MemoryStream()
      Dim oWriter As New IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

      WriteShortString(oWriter, Me.Tag)
      WriteShortString(oWriter, Me.MarketID)

      ' Write the List Count...
      oWriter.Write(moCol.Count)

      Dim oItem As Order

      For X As Integer = 0 To moCol.Count - 1

         oItem = Me.Item(X)

         oWriter.Write(CInt(oItem.BuySell))
         oWriter.Write(oItem.Volume)
         WritePrice(oWriter, oItem.Price)
         ' TimeType goes on the wire before PriceType, the reverse of the Order constructor's
         ' argument order.
         oWriter.Write(CInt(oItem.TimeType))
         oWriter.Write(CInt(oItem.PriceType))
      Next

      oWriter.Write(Time.Ticks)

      Return oStream.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Dim oStream As New IO.MemoryStream(pbData)
      Dim oReader As New IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

      Me.Tag = ReadShortString(oReader)
      Me.MarketID = ReadShortString(oReader)

      moCol = New List(Of Order)

      Dim lsCount As Integer = oReader.ReadInt32()

      Dim liVolume As Integer
      Dim lPrice As Price

      Dim lenBuySell As BuySell
      Dim liTimeType As Integer
      Dim liPriceType As Integer

      For X As Integer = 0 To lsCount - 1
         lenBuySell = CType(oReader.ReadInt32, BuySell)
         liVolume = oReader.ReadInt32()
         lPrice = ReadPrice(oReader).GetValueOrDefault()
         liTimeType = oReader.ReadInt32()
         liPriceType = oReader.ReadInt32()

         ' The constructor takes PriceType before TimeType, so the two values read above are
         ' passed here in swapped order.
         moCol.Add(New Order(lenBuySell, liVolume, lPrice, CType(liPriceType, PriceType), CType(liTimeType, TimeType)))
      Next

      Time = New DateTime(oReader.ReadInt64)
   End Sub

   Protected Overrides Function BuildMessageXML() As String
      Dim oDocument As New Xml.XmlDocument()
      Dim oRoot As Xml.XmlNode = oDocument.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
      oDocument.AppendChild(oRoot)

      XMLUtil.SaveAttribute(oRoot, "Tag", Me.Tag)
      XMLUtil.SaveAttribute(oRoot, "MarketID", Me.MarketID)
      XMLUtil.SaveAttribute(oRoot, "Time", Me.Time)

      XMLUtil.SaveAttribute(oRoot, "Count", moCol.Count)
      For X As Integer = 0 To moCol.Count - 1

         Dim loChild As Xml.XmlNode = oDocument.CreateNode(Xml.XmlNodeType.Element, "Order", "")
         oRoot.AppendChild(loChild)

         Dim loItem As Order = Me.Item(X)
         XMLUtil.SaveAttribute(loChild, "BuySell", loItem.BuySell.ToString())
         XMLUtil.SaveAttribute(loChild, "Volume", loItem.Volume)
         XMLUtil.SaveAttribute(loChild, "Price", loItem.Price)
         XMLUtil.SaveAttribute(loChild, "TimeType", loItem.TimeType.ToString())
         XMLUtil.SaveAttribute(loChild, "PriceType", loItem.PriceType.ToString())
      Next

      Return oRoot.OuterXml
   End Function

   Public Sub Add(ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal pPrice As Price, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType)
      moCol.Add(New Order(penBuySell, piVolume, pPrice, penPriceType, penTimeType))
   End Sub

   Default Public ReadOnly Property Item(ByVal index As Integer) As Order
      Get
         Return moCol.Item(index)
      End Get
   End Property

   Public ReadOnly Property Count() As Integer
      Get
         Return moCol.Count
      End Get
   End Property

   Public Function GetEnumerator() As IEnumerator
      Dim oList As IEnumerator = moCol.GetEnumerator
      Return oList
   End Function

   Public Class Order

      Public ReadOnly BuySell As BuySell
      Public ReadOnly Volume As Integer
      Public ReadOnly Price As Price
      Public ReadOnly PriceType As PriceType
      Public ReadOnly TimeType As TimeType

      Public Sub New(ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal pPrice As Price, ByVal penPriceType As PriceType, ByVal penTimeType As TimeType)
         Me.BuySell = penBuySell
         Volume = piVolume
         Price = pPrice
         Me.PriceType = penPriceType
         Me.TimeType = penTimeType
      End Sub
   End Class

End Class
