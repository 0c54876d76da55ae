''' <summary>
''' Carries one order update on the wire as an OrderUpdate2 message at layout version 13, with every
''' order value held in the Update object rather than in fields of its own. BuildMessageBytes writes
''' Update with a UTF-8 BinaryWriter in a fixed order: first the shared base fields through
''' MsgOrderUpdateBase's shared helpers, then the order fields, then the trade lists, then later
''' additions. ParseMessageBytes creates a fresh MsgOrderUpdate and reads the same sequence back. It
''' skips each trailing block that the received MessageVersion does not reach and fills in defaults
''' instead. Both methods must keep the same field order, and BuildMessageXML defers to Update.
''' </summary>
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdate2
    Inherits Message

    ''' <summary>
    ''' Layout version stamped on messages built here. ParseMessageBytes gates its last block on
    ''' MessageVersion &gt; 12, so raising this means appending the new fields to the end of both
    ''' BuildMessageBytes and ParseMessageBytes under a new gate.
    ''' </summary>
    Private Const mciMessageVersion As Short = 13
    ''' <summary>
    ''' Holds the order data for the message. The constructor taking a MsgOrderUpdate sets it,
    ''' ParseMessageBytes replaces it with a new instance, and BuildMessageBytes and BuildMessageXML
    ''' read it.
    ''' </summary>
    Public Update As MsgOrderUpdate
    Public Sub New()
        MyBase.New(MessageType.OrderUpdate2, MessageCategory.Order, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Hands a version and the bytes to Message together with mciMessageVersion. ParseMessageBytes
    ''' later checks MessageVersion at each gate to decide which trailing fields the bytes hold.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OrderUpdate2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Assigns the reference, so changes made to poUpdate before BuildMessageBytes runs show up in
    ''' the bytes.
    ''' </summary>
    Public Sub New(poUpdate As MsgOrderUpdate)
        MyBase.New(MessageType.OrderUpdate2, MessageCategory.Order, mciMessageVersion)

        Update = poUpdate
    End Sub
    ''' <summary>
    ''' There is nothing to default here, because the message has no data of its own beyond Update.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oBuffer As New IO.MemoryStream
        ' UTF-8 on both this writer and the reader in ParseMessageBytes keeps
        ' BinaryWriter.Write(String) and BinaryReader.ReadString in step for ActivationDetails.
        Dim oWriter As New IO.BinaryWriter(oBuffer, System.Text.Encoding.UTF8)

        ' Base fields come first. This helper sends the exchange tags as Int64, so a tag such as
        ' "A7" goes out as 0 and is only recovered from the string copy written by
        ' BaseBuildMessageBytes3 further down.
        MsgOrderUpdateBase.BaseBuildMessageBytes2(oWriter, Me.Update)
        WriteShortString(oWriter, Update.ExchangeOrderID)
        oWriter.Write(Update.TradeDate.Ticks)
        WriteShortString(oWriter, Update.ExchangeID)
        WriteShortString(oWriter, Update.ExchangeLoginID)
        WriteShortString(oWriter, Update.UserID)
        WriteShortString(oWriter, Update.UserName)
        WriteShortString(oWriter, Update.UserAddress)

        ' Each enum from here on is narrowed to a single byte with IntSize.Byte, and
        ' ParseMessageBytes reads it back at that same size. Both sides must keep the same sizes
        ' as well as the same order.
        WriteInt(oWriter, CInt(Update.BuySell), IntSize.Byte)
        WriteInt(oWriter, CInt(Update.PriceType), IntSize.Byte)
        WriteInt(oWriter, CInt(Update.TimeType), IntSize.Byte)
        oWriter.Write(Update.CurrentVolume)
        oWriter.Write(Update.CurrentLimitTicks)
        oWriter.Write(Update.CurrentStopTicks)
        oWriter.Write(Update.NewVolume)
        oWriter.Write(Update.NewLimitTicks)
        oWriter.Write(Update.NewStopTicks)
        WriteInt(oWriter, CInt(Update.OpenClose), IntSize.Byte)
        WriteShortString(oWriter, Update.AccountNumber)
        WriteInt(oWriter, CInt(Update.CTI), IntSize.Byte)
        WriteInt(oWriter, CInt(Update.Origin), IntSize.Byte)
        WriteInt(oWriter, CInt(Update.AccountCode), IntSize.Byte)
        WriteShortString(oWriter, Update.MemberAllocation)
        WriteShortString(oWriter, Update.TraderAllocation)
        WriteShortString(oWriter, Update.CustomerReference)
        WriteShortString(oWriter, Update.Tag)
        oWriter.Write(Update.TotalFillVolume)
        oWriter.Write(Update.WorkingVolume)
        WriteShortString(oWriter, Update.ExecutingLoginID)
        oWriter.Write(Update.TrailTicks)
        oWriter.Write(Update.TrailRevisionInterval)
        oWriter.Write(Update.TrailRevisionChange)
        WriteInt(oWriter, CInt(Update.OrderLink), IntSize.Byte)
        WriteShortString(oWriter, Update.OrdersLinked)
        oWriter.Write(Update.SubmitTime.Ticks)
        WriteInt(oWriter, CInt(Update.BillingFee), IntSize.Byte)
        WriteShortString(oWriter, Update.OmnibusAccount)
        WriteShortString(oWriter, Update.ExecutingGroupID)
        WriteShortString(oWriter, Update.SessionID)
        WriteShortString(oWriter, Update.AppID)
        WriteShortString(oWriter, Update.AppName)
        WriteInt(oWriter, CInt(Update.ActivationType), IntSize.Byte)
        WriteShortString(oWriter, Update.ActivationValue)
        ' Trades and TradeLegs write their own blocks. The older layout goes here and the newer
        ' one near the end, and both are always sent.
        Update.Trades.BuildMessageBytes2(oWriter)
        Update.TradeLegs.BuildMessageBytes2(oWriter)
        WriteInt(oWriter, CInt(Update.PrimaryUser), IntSize.Byte)
        oWriter.Write(Update.CurrentMaxShow)
        oWriter.Write(Update.NewMaxShow)
        WriteShortString(oWriter, Update.RoutingUserID)
        WriteShortString(oWriter, Update.RoutingUserName)
        WriteShortString(oWriter, Update.ExchangeLocation)
        WriteInt(oWriter, CInt(Update.OrderSource), IntSize.Byte)
        WriteInt(oWriter, CInt(Update.MasterType), IntSize.Byte)
        WriteInt(oWriter, CInt(Update.OrderSourceMethod), IntSize.Byte)
        WriteShortString(oWriter, Update.TagClOrdID)
        WriteShortString(oWriter, Update.TagOrigClOrdID)
        WriteShortString(oWriter, Update.TagRelationID)
        oWriter.Write(Update.SequenceOrder)
        WriteShortString(oWriter, Update.SMPID)
        WriteShortString(oWriter, Update.ATSRegulatoryID)
        oWriter.Write(Update.MaxVolume)
        ' Exchange tags as strings, read back only when MessageVersion exceeds 8. This block
        ' carries tags that the Int64 copy in the header could not.
        MsgOrderUpdateBase.BaseBuildMessageBytes3(oWriter, Update)
        WriteShortString(oWriter, Update.AuthorizedTraderID)
        ' Prices follow the tick values written earlier. The ticks stay in the stream because
        ' readers at every version consume them, while prices are read only above version 10.
        WritePrice(oWriter, Update.CurrentLimitPrice)
        WritePrice(oWriter, Update.CurrentStopPrice)
        WritePrice(oWriter, Update.NewLimitPrice)
        WritePrice(oWriter, Update.NewStopPrice)
        WritePrice(oWriter, Update.TrailPrice)
        Update.Trades.BuildMessageBytes16(oWriter)
        Update.TradeLegs.BuildMessageBytes16(oWriter)
        WriteStringDictionary(oWriter, Update.InstructionExtra)
        ' Written with BinaryWriter's own length-prefixed string rather than WriteShortString,
        ' matching the oReader.ReadString in ParseMessageBytes.
        oWriter.Write(Update.ActivationDetails)
        ' The full version-13 layout is written whatever MessageVersion says; only parsing looks
        ' at the version.
        Return oBuffer.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim oBuffer As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oBuffer, System.Text.Encoding.UTF8)

        Dim oMsg As New MsgOrderUpdate
        ' Update is set before any reads so that Update and oMsg are one object. The base helper,
        ' the trade lists and the field reads below all fill it, through either name.
        Me.Update = oMsg
        ' Reads the base header, where exchange tags arrive as the decimal text of an Int64, e.g.
        ' "0" when a non-numeric tag was sent.
        MsgOrderUpdateBase.BaseParseMessageBytes2(oReader, CType(Update, MsgOrderUpdateBase))
        oMsg.ExchangeOrderID = ReadShortString(oReader)
        oMsg.TradeDate = New DateTime(oReader.ReadInt64)
        oMsg.ExchangeID = ReadShortString(oReader)
        oMsg.ExchangeLoginID = ReadShortString(oReader)
        ' UserID, ExecutingGroupID, SessionID and AppID are upper-cased on receipt, while the
        ' build side sends them in whatever case Update holds.
        oMsg.UserID = UCase(ReadShortString(oReader))
        oMsg.UserName = ReadShortString(oReader)
        oMsg.UserAddress = ReadShortString(oReader)

        oMsg.BuySell = ReadInt(oReader, IntSize.Byte)
        oMsg.PriceType = ReadInt(oReader, IntSize.Byte)
        oMsg.TimeType = ReadInt(oReader, IntSize.Byte)
        oMsg.CurrentVolume = oReader.ReadInt32()
        oMsg.CurrentLimitTicks = oReader.ReadInt32()
        oMsg.CurrentStopTicks = oReader.ReadInt32()
        oMsg.NewVolume = oReader.ReadInt32()
        oMsg.NewLimitTicks = oReader.ReadInt32()
        oMsg.NewStopTicks = oReader.ReadInt32()
        oMsg.OpenClose = ReadInt(oReader, IntSize.Byte)
        oMsg.AccountNumber = ReadShortString(oReader)
        oMsg.CTI = ReadInt(oReader, IntSize.Byte)
        oMsg.Origin = ReadInt(oReader, IntSize.Byte)
        oMsg.AccountCode = ReadInt(oReader, IntSize.Byte)
        oMsg.MemberAllocation = ReadShortString(oReader)
        oMsg.TraderAllocation = ReadShortString(oReader)
        oMsg.CustomerReference = ReadShortString(oReader)
        oMsg.Tag = ReadShortString(oReader)
        oMsg.TotalFillVolume = oReader.ReadInt32()
        oMsg.WorkingVolume = oReader.ReadInt32()
        oMsg.ExecutingLoginID = ReadShortString(oReader)
        oMsg.TrailTicks = oReader.ReadInt32()
        oMsg.TrailRevisionInterval = oReader.ReadInt32()
        oMsg.TrailRevisionChange = oReader.ReadInt32()
        oMsg.OrderLink = ReadInt(oReader, IntSize.Byte)
        oMsg.OrdersLinked = ReadShortString(oReader)
        oMsg.SubmitTime = New DateTime(oReader.ReadInt64)
        oMsg.BillingFee = ReadInt(oReader, IntSize.Byte)
        oMsg.OmnibusAccount = ReadShortString(oReader)
        oMsg.ExecutingGroupID = UCase(ReadShortString(oReader))
        oMsg.SessionID = UCase(ReadShortString(oReader))
        oMsg.AppID = UCase(ReadShortString(oReader))
        oMsg.AppName = ReadShortString(oReader)
        oMsg.ActivationType = ReadInt(oReader, IntSize.Byte)
        oMsg.ActivationValue = ReadShortString(oReader)

        oMsg.Trades.ParseMessageBytes2(oReader)
        oMsg.TradeLegs.ParseMessageBytes2(oReader)

        oMsg.PrimaryUser = ReadInt(oReader, IntSize.Byte)

        oMsg.CurrentMaxShow = oReader.ReadInt32()
        oMsg.NewMaxShow = oReader.ReadInt32()

        oMsg.RoutingUserID = ReadShortString(oReader)
        oMsg.RoutingUserName = ReadShortString(oReader)
        oMsg.ExchangeLocation = ReadShortString(oReader)

        ' Each gate below reads the next version's appended block only when MessageVersion passes
        ' it, and otherwise sets a default. For example, a version-5 message reads through
        ' TagRelationID, then gets SequenceOrder -1, empty SMPID and ATSRegulatoryID, MaxVolume
        ' Nothing, an empty InstructionExtra and empty ActivationDetails.
        If MessageVersion > 1 Then
            oMsg.OrderSource = ReadInt(oReader, IntSize.Byte)
        Else
            oMsg.OrderSource = 0
        End If
        If MessageVersion > 2 Then
            oMsg.MasterType = ReadInt(oReader, IntSize.Byte)
        Else
            oMsg.MasterType = 0
        End If
        If MessageVersion > 3 Then
            oMsg.OrderSourceMethod = ReadInt(oReader, IntSize.Byte)
        Else
            oMsg.OrderSourceMethod = 0
        End If
        If MessageVersion > 4 Then
            oMsg.TagClOrdID = ReadShortString(oReader)
            oMsg.TagOrigClOrdID = ReadShortString(oReader)
            oMsg.TagRelationID = ReadShortString(oReader)
        Else
            oMsg.TagClOrdID = ""
            oMsg.TagOrigClOrdID = ""
            oMsg.TagRelationID = ""
        End If
        If MessageVersion > 5 Then
            oMsg.SequenceOrder = oReader.ReadInt32()
        Else
            oMsg.SequenceOrder = -1 'Not sure what this means in this context right now so we are going to use -1 for unknown sequence order
        End If
        If MessageVersion > 6 Then
            oMsg.SMPID = ReadShortString(oReader)
            oMsg.ATSRegulatoryID = ReadShortString(oReader)
        Else
            oMsg.SMPID = ""
            oMsg.ATSRegulatoryID = ""
        End If
        If MessageVersion > 7 Then
            oMsg.MaxVolume = oReader.ReadInt32()
        Else
            oMsg.MaxVolume = Nothing
        End If
        ' From version 9 the string tags replace the numeric text from the header. Below that the
        ' tags keep that text, so a non-numeric tag arrives as "0".
        If MessageVersion > 8 Then
            MsgOrderUpdateBase.BaseParseMessageBytes3(oReader, CType(Update, MsgOrderUpdateBase))
        End If
        If MessageVersion > 9 Then
            oMsg.AuthorizedTraderID = ReadShortString(oReader)
        Else
            oMsg.AuthorizedTraderID = ""
        End If
        ' Below version 11 the prices and the newer trade blocks are not read, and they stay as
        ' the new MsgOrderUpdate left them.
        If MessageVersion > 10 Then
            oMsg.CurrentLimitPrice = ReadPrice(oReader)
            oMsg.CurrentStopPrice = ReadPrice(oReader)
            oMsg.NewLimitPrice = ReadPrice(oReader)
            oMsg.NewStopPrice = ReadPrice(oReader)
            oMsg.TrailPrice = ReadPrice(oReader)
            Update.Trades.ParseMessageBytes16(oReader)
            Update.TradeLegs.ParseMessageBytes16(oReader)
        End If
        If MessageVersion > 11 Then
            oMsg.InstructionExtra = ReadStringDictionary(oReader)
        Else
            ' Older messages get an empty dictionary rather than Nothing, so InstructionExtra is
            ' set at every version.
            oMsg.InstructionExtra = New Dictionary(Of String, String)
        End If
        If MessageVersion > 12 Then
            oMsg.ActivationDetails = oReader.ReadString
        Else
            oMsg.ActivationDetails = ""
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        ' The XML comes entirely from Update, so it reflects the wrapped order rather than
        ' anything held by this message.
        Return Update.ToXML()
    End Function

End Class
