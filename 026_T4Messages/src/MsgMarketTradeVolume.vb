''' <summary>
''' MarketTradeVolume message.
''' </summary>
<Obsolete("Not needed when all clients are running 4.7.14", False)>
Public Class MsgMarketTradeVolume
  Inherits MsgMarketBase

#Region " Version History "
  '   Version     Date        Desc
  '   1           6/2/16      Initial
  '   2           10/19/16    Simplify to MarketTradeBatch
  '   3           12/03/18    Remove Tick Size, using price values (old behaviour, in ticks).
  '   4           05/26/23    Use price values rather than price ticks.
#End Region

  Const mciMessageVersion As Short = 4

  ''' <summary>
  ''' When true this is a superset as the server is confident that we've recieved all of the depth updates.
  ''' </summary>
  Public Complete As Boolean
  Private moList As SortedList(Of Price?, TradeVolume)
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
  ''' <Date>27 Mar 2018</Date>
  Public Sub New()
    MyBase.New(MessageType.MarketTradeVolume, MessageCategory.Depth, mciMessageVersion)
    moQueue = New LockFreeQueue(Of TradeVolume)
  End Sub

  ''' <summary>
  ''' Cast a message from base class to this type without using Ctype.
  ''' </summary>
  ''' <param name="piMessageVersion">Message Version (bypassed)</param>
  ''' <param name="pbData">Raw message bytes</param>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketTradeVolume, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    moQueue = New LockFreeQueue(Of TradeVolume)
  End Sub

#End Region

  ''' <summary>
  ''' Initialize all fields to their default values.
  ''' </summary>
  ''' <Date>27 Mar 2018</Date>
  Protected Overrides Sub InitMessageData()
    TradeDate = New Date(0)
    moList = New SortedList(Of Price?, TradeVolume)
  End Sub

  ''' <summary>
  ''' Construct the message's byte array from the message's fields.
  ''' </summary>
  ''' <returns>A Byte() containing the message's field values in binary format</returns>
  ''' <Date>27 Mar 2018</Date>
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

    Dim loList = moList

    loMS = New IO.MemoryStream
    loBW = New IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

    loBW.Write(Message.IfNull(MarketID, ""))
    loBW.Write(Complete)
    loBW.Write(loList.Count)
    For Each loItem In loList.Values
      loBW.Write(loItem.Ticks)
      loBW.Write(loItem.Volume)
      loBW.Write(loItem.Time.Ticks)
    Next
    loBW.Write(Convert.ToInt64(-2)) ' Was Digits... never could have been -2 coming from SP of a .Net client until Expo4

    '1ST TAG ATTACH AFTER ORIGINAL -2 SENTINEL TO MAINTAIN POSITION
    'WITHIN BINARY STREAM!!!
    loBW.Write(TradeDate.Ticks)
    WriteBoolean(loBW, Delayed)

    'PRICE COLLECTION KEPT AT END mainly so new clients will always read
    'the complete collection regardless.  price can be ommitted from collections built for
    'contains to reduce msg size.
    For Each loItem In loList.Values
      WritePrice(loBW, loItem.Price)
    Next

    Return loMS.ToArray
  End Function

  ''' <summary>
  ''' Parse the message's field values from a binary array.
  ''' </summary>
  ''' <param name="pbData">The message's field values in binary format</param>
  ''' <Date>27 Mar 2018</Date>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMS As IO.MemoryStream = Nothing
    Dim loBR As IO.BinaryReader = Nothing
    Dim liTicks As Integer
    Dim liVolume As Integer

    Dim loTemp As Date
    Dim liCount As Integer

    moList = New SortedList(Of Price?, TradeVolume)

    loMS = New IO.MemoryStream(pbData)
    loBR = New IO.BinaryReader(loMS, System.Text.Encoding.UTF8)

    MarketID = loBR.ReadString
    Complete = loBR.ReadBoolean

    liCount = loBR.ReadInt32()
    Dim loNewTradeVol As TradeVolume
    Dim loNewTradeVolList As New List(Of TradeVolume)
    For liIdx As Integer = 0 To liCount - 1
      liTicks = loBR.ReadInt32
      liVolume = loBR.ReadInt32
      loTemp = New Date(loBR.ReadInt64)
      loNewTradeVol = New TradeVolume(liTicks, Nothing, liVolume, loTemp)
      loNewTradeVolList.Add(loNewTradeVol)
    Next

    loBR.ReadInt64()

    'EXTENDED TAGS...
    If (MessageVersion > 1) Then
      TradeDate = New Date(loBR.ReadInt64)
    Else
      TradeDate = New Date(0)
    End If

    If (MessageVersion > 2) Then
      Delayed = ReadBoolean(loBR)
    Else
      Delayed = False
    End If

    'OLDER MESSAGE VERSIONS GENERATED PRICE AFTER THE FACT,
    'BUT WON'T HAVE VALUE FOR PRICE W/O THE ARGUMENT...
    'SO CONSTRUCTING WITH BAD PRICE AND UPDATING HERE IS WORKING SOLUTION
    If MessageVersion > 3 Then
      For liIdx As Integer = 0 To liCount - 1
        Dim loTradeVolume = loNewTradeVolList(liIdx)
        loTradeVolume.Price = ReadPrice(loBR)
        moList.Add(loTradeVolume.Price, loTradeVolume)
      Next
    Else
      For liIdx As Integer = 0 To liCount - 1
        Dim loTradeVolume = loNewTradeVolList(liIdx)
        loTradeVolume.Price = New Price(loTradeVolume.Ticks)
        moList.Add(loTradeVolume.Price, loTradeVolume)
      Next
    End If

  End Sub

  ''' <summary>
  ''' Construct the message's XML Node from the message's fields.
  ''' </summary>
  ''' <returns>A String containing the message's XML Node</returns>
  ''' <Date>27 Mar 2018</Date>
  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As System.Xml.XmlDocument
    Dim loNode As System.Xml.XmlNode
    Dim loItem As System.Xml.XmlNode
    Dim loList As SortedList(Of Price?, TradeVolume)

    loDoc = New System.Xml.XmlDocument
    loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    loDoc.AppendChild(loNode)
    loList = moList

    SaveAttribute(loNode, "MarketID", MarketID)
    SaveAttribute(loNode, "MarketIdent", MarketIdent)
    SaveAttribute(loNode, "Complete", Complete)
    SaveAttribute(loNode, "TradeDate", TradeDate)
    SaveAttribute(loNode, "Delayed", Delayed)
    SaveAttribute(loNode, "Count", loList.Count)

    For Each loTradeVol In loList.Values
      loItem = loDoc.CreateNode(System.Xml.XmlNodeType.Element, "Item", "")
      loNode.AppendChild(loItem)
      SaveAttribute(loItem, "Ticks", loTradeVol.Ticks)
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
  Public Sub QueueUpdateTrade(ByVal piTicks As Integer, ByVal poPrice As Price?, ByVal piVolume As Integer, ByVal pdTime As Date, ByVal pbIncrement As Boolean)
    moQueue.Enqueue(New TradeVolume(piTicks, poPrice, piVolume, pdTime, pbIncrement))
  End Sub


  ''' <summary>
  ''' Flush the queue into a new list.
  ''' </summary>
  ''' <Date>26 Aug 2009</Date>
  Public Function FlushQueue() As Boolean

    Dim loItems = moQueue.DequeueAll

    If Not loItems Is Nothing Then

      Dim loOld = moList
      Dim loNew As New SortedList(Of Price?, TradeVolume)
      For Each loItem In loOld.Values
        loNew.Add(loItem.Price, loItem)
      Next

      For Each loItem In loItems
        'None/Complete
        If Not loItem.Price.HasValue AndAlso loItem.Volume = 0 AndAlso
          loItem.Time.Ticks = 0 Then
          loNew.Clear()
        ElseIf loItem.Increment Then
          Dim loCurItem As TradeVolume = Nothing
          loNew.TryGetValue(loItem.Price, loCurItem)
          If Not loCurItem Is Nothing Then
            loNew(loItem.Price) = New TradeVolume(loItem.Ticks, loItem.Price, loCurItem.Volume + loItem.Volume, loItem.Time)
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
    moQueue.Enqueue(New TradeVolume(0, Nothing, 0, New Date(0)))
  End Sub

  ''' <summary>
  ''' The list as known only to the creating object
  ''' </summary>
  ''' <remarks>
  ''' You can't set this directly.
  ''' </remarks>
  Public Function GetList() As SortedList(Of Price?, TradeVolume)
    Return moList
  End Function

  ''' <summary>
  ''' Object to hold quote entries
  ''' </summary>
  Public Class TradeVolume
    Public Ticks As Integer
    Public Price As Price?
    Public Volume As Integer
    Public Time As Date
    Friend Increment As Boolean
    Friend Sub New(ByVal piTicks As Integer, ByVal poPrice As Price?, ByVal piVolume As Integer, ByVal pdTime As Date)
      Ticks = piTicks
      Price = poPrice
      Volume = piVolume
      Time = pdTime
      Increment = False
    End Sub
    Friend Sub New(ByVal piTicks As Integer, ByVal poPrice As Price?, ByVal piVolume As Integer, ByVal pdTime As Date, ByVal pbIncrement As Boolean)
      Ticks = piTicks
      Price = poPrice
      Volume = piVolume
      Time = pdTime
      Increment = pbIncrement
    End Sub
  End Class

End Class
