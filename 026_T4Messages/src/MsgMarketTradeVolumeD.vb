''' <summary>
''' MarketTradeVolume message.
''' </summary>
Public Class MsgMarketTradeVolumeD
  Inherits MsgMarketBase

#Region " Version History "
  '   Version     Date        Desc
  '   1           10/19/16    Initial
#End Region

  Const mciMessageVersion As Short = 1

  ''' <summary>
  ''' When true this is a superset as the server is confident that we've recieved all of the depth updates.
  ''' </summary>
  Public Complete As Boolean
  Private moList As SortedList(Of Price, TradeVolume)
  Private moQueue As LockFreeQueue(Of TradeVolume)

  ''' <summary>
  ''' Trade date.
  ''' </summary>
  ''' <Date>4 Jun 2016</Date>
  Public TradeDate As Date
  ''' <summary>
  ''' Delayed market data?
  ''' </summary>
  ''' <Date>28 Apr 2017</Date>
  Public Delayed As Boolean

#Region " Static Create Functions "

  ''' <summary>
  ''' Create a New message without using New.
  ''' </summary>
  ''' <Date>6/2/16</Date>
  Public Sub New()
    MyBase.New(MessageType.MarketTradeVolumeD, MessageCategory.Depth, mciMessageVersion)
    moQueue = New LockFreeQueue(Of TradeVolume)
  End Sub

  ''' <summary>
  ''' Cast a message from base class to this type without using Ctype.
  ''' </summary>
  ''' <param name="piMessageVersion">Message Version (bypassed)</param>
  ''' <param name="pbData">Raw message bytes</param>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketTradeVolumeD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    moQueue = New LockFreeQueue(Of TradeVolume)
  End Sub

  <Obsolete("Not needed when all servers are running 4.7.15", False)>
  Public Sub New(ByVal poMessage As MsgMarketTradeVolume)
    MyBase.New(MessageType.MarketTradeVolumeD, MessageCategory.Depth, mciMessageVersion)
    moQueue = New LockFreeQueue(Of TradeVolume)
    TagDataCopyFrom(poMessage)
    MarketID = poMessage.MarketID
    MarketIdent = poMessage.MarketIdent
    TradeDate = poMessage.TradeDate
    Delayed = poMessage.Delayed
    Complete = poMessage.Complete
    moList = New SortedList(Of Price, TradeVolume)
    For Each loTradeVol In poMessage.GetList.Values
      Dim loTradeVolD = New TradeVolume(loTradeVol.Price.GetValueOrDefault(), loTradeVol.Volume, loTradeVol.Time)
      moList.Add(loTradeVolD.Price, loTradeVolD)
    Next
  End Sub


#End Region

  ''' <summary>
  ''' Initialize all fields to their default values.
  ''' </summary>
  ''' <Date>6/2/16</Date>
  Protected Overrides Sub InitMessageData()
    TradeDate = New Date(0)
    moList = New SortedList(Of Price, TradeVolume)
  End Sub

  ''' <summary>
  ''' Construct the message's byte array from the message's fields.
  ''' </summary>
  ''' <returns>A Byte() containing the message's field values in binary format</returns>
  ''' <Date>6/2/16</Date>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMS As IO.MemoryStream = Nothing
    Dim loBW As IO.BinaryWriter = Nothing
    'Obsolete due to Price currency conversion into MBO Depth instants of change.
    'Also, there is the Depth msg to illustrate the current MBO instant of change.
    'TradeVolume updates are retroactive to the MBO change, NOT the current state,
    'hence they can come AFTER the effective depth change. Since they represent
    'instants in history, currency conversions will produce erratic ladder displays.
    'Recommend using Depth msg to display MBO, using TradeVolume msg to appr change,
    'when applicable, such as with the ITA MBO implementations.

    'Protect while are copying and looping
    Dim loList = moList

    loMS = New IO.MemoryStream
    loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)
    Write7BitInt(loBW, MarketIdent)
    If MarketIdent = 0 Then WriteShortString(loBW, MarketID)
    Write7BitDateTime(loBW, TradeDate)
    WriteBoolean(loBW, Delayed)
    WriteBoolean(loBW, Complete)
    Write7BitInt(loBW, loList.Count)
    For Each loItem In loList.Values
      Write7BitPrice(loBW, loItem.Price)
      Write7BitInt(loBW, loItem.Volume)
      Write7BitDateTime(loBW, loItem.Time)
    Next loItem

    Return loMS.ToArray
  End Function

  ''' <summary>
  ''' Parse the message's field values from a binary array.
  ''' </summary>
  ''' <param name="pbData">The message's field values in binary format</param>
  ''' <Date>6/2/16</Date>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMS As IO.MemoryStream = Nothing
    Dim loBR As IO.BinaryReader = Nothing
    Dim lo7B As Price
    Dim li7B As Integer
    Dim lt7B As Date

    moList = New SortedList(Of Price, TradeVolume)

    loMS = New IO.MemoryStream(pbData)
    loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)
    MarketIdent = Read7BitInt(loBR)
    If MarketIdent = 0 Then MarketID = ReadShortString(loBR)
    TradeDate = Read7BitDateTime(loBR)
    Delayed = ReadBoolean(loBR)
    Complete = ReadBoolean(loBR)
    For liIdx As Integer = 0 To Read7BitInt(loBR) - 1
      lo7B = Read7BitPrice(loBR)
      li7B = Read7BitInt(loBR)
      lt7B = Read7BitDatetime(loBR)
      moList.Add(lo7B, New TradeVolume(lo7B, li7B, lt7B))
    Next

  End Sub

  ''' <summary>
  ''' Construct the message's XML Node from the message's fields.
  ''' </summary>
  ''' <returns>A String containing the message's XML Node</returns>
  ''' <Date>6/2/16</Date>
  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As System.Xml.XmlDocument
    Dim loNode As System.Xml.XmlNode
    Dim loItem As System.Xml.XmlNode

    loDoc = New System.Xml.XmlDocument
    loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    loDoc.AppendChild(loNode)

    SaveAttribute(loNode, "MarketID", MarketID)
    SaveAttribute(loNode, "MarketIdent", MarketIdent)
    SaveAttribute(loNode, "Complete", Complete)
    SaveAttribute(loNode, "TradeDate", TradeDate)
    SaveAttribute(loNode, "Delayed", Delayed)
    SaveAttribute(loNode, "Count", moList.Count)

    For Each loTradeVol In moList.Values
      loItem = loDoc.CreateNode(Xml.XmlNodeType.Element, "Item", "")
      loNode.AppendChild(loItem)
      SaveAttribute(loItem, "Price", loTradeVol.Price)
      SaveAttribute(loItem, "Volume", loTradeVol.Volume)
      SaveAttribute(loItem, "Time", loTradeVol.Time)
    Next

    Return loNode.OuterXml

  End Function

  ''' <summary>
  ''' Queue a trade update.
  ''' </summary>
  ''' <remarks>
  ''' Queued trades do not edit the list.
  ''' </remarks>
  Public Sub QueueUpdateTrade(ByVal poPrice As Price, ByVal piVolume As Integer, ByVal pdTime As Date, ByVal pbIncrement As Boolean)
    moQueue.Enqueue(New TradeVolume(poPrice, piVolume, pdTime, pbIncrement))
  End Sub


  ''' <summary>
  ''' Flush the queue into a new list.
  ''' </summary>
  ''' <Date>26 Aug 2009</Date>
  Public Function FlushQueue() As Boolean

    Dim loItems = moQueue.DequeueAll

    If Not loItems Is Nothing Then

      Dim loOld = moList
      Dim loNew As New SortedList(Of Price, TradeVolume)
      For Each loItem In loOld.Values
        loNew.Add(loItem.Price, loItem)
      Next

      For Each loItem In loItems
        If loItem.Volume = 0 AndAlso
          loItem.Time.Ticks = 0 Then
          loNew.Clear()
        ElseIf loItem.Increment Then
          Dim loCurItem As TradeVolume = Nothing
          loNew.TryGetValue(loItem.Price, loCurItem)
          If Not loCurItem Is Nothing Then
            loNew(loItem.Price) = New TradeVolume(loItem.Price, loCurItem.Volume + loItem.Volume, loItem.Time)
          Else
            loNew.Add(loItem.Price, loItem)
          End If
        Else
          Dim loCurItem As TradeVolume = Nothing
          loNew.TryGetValue(loItem.Price, loCurItem)
          If Not loCurItem Is Nothing Then
            loNew(loItem.Price) = loItem
          Else
            loNew.Add(loItem.Price, loItem)
          End If
        End If
      Next

      moList = loNew
      Unprepared()
      Return True
    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Queue a clear.
  ''' </summary>
  ''' <remarks>
  ''' Queued clear do not edit the list.
  ''' </remarks>
  Public Sub QueueClear()
    moQueue.Enqueue(New TradeVolume(Price.Zero, 0, New Date(0)))
  End Sub

  ''' <summary>
  ''' The list as known only to the creating object
  ''' </summary>
  ''' <remarks>
  ''' You can't set this directly.
  ''' </remarks>
  Public Function GetList() As SortedList(Of Price, TradeVolume)
    Return moList
  End Function

  ''' <summary>
  ''' Object to hold quote entries
  ''' </summary>
  Public Class TradeVolume
    ''' <summary>
    ''' Price
    ''' </summary>
    ''' <Date>1 Jun 2016</Date>
    Public Price As Price
    Public Volume As Integer
    Public Time As Date
    Friend Increment As Boolean
    Friend Sub New(ByVal poPrice As Price, ByVal piVolume As Integer, ByVal pdTime As Date)
      Me.Price = poPrice
      Volume = piVolume
      Time = pdTime
      Increment = False
    End Sub
    Friend Sub New(ByVal poPrice As Price, ByVal piVolume As Integer, ByVal pdTime As Date, ByVal pbIncrement As Boolean)
      Me.Price = poPrice
      Volume = piVolume
      Time = pdTime
      Increment = pbIncrement
    End Sub
  End Class

End Class
