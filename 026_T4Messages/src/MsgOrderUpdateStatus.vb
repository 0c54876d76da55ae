Option Explicit On
Option Strict On

''' <summary>
''' A message describing a change to an order's status.  For a fill, see the MsgFill message. 
''' For new orders, clients should input as well as look out for this message and adjust their internal copy with the exchange order ID.
''' </summary> 
<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdateStatus : Inherits T4.Messages.MsgOrderUpdateBase
    ''' <summary>
    ''' This is the version this class writes. ParseMessageBytes handles every version from 1 up to
    ''' this one, and each "MessageVersion &gt; n" block reads the fields that version n+1 appended.
    ''' </summary>
    Private Const mciMessageVersion As Short = 17
    Public ExchangeOrderID As String
    ''' <summary> The current working volume on the order </summary>
    Public CurrentVolume As Integer
    ''' <summary> The current limit price of the order, or GS_NO_PRICE for market orders.</summary> 
    <Obsolete("Use Price Instead")>
    Public CurrentLimitTicks As Integer
    ''' <summary> The current limit price of the order, or Nothing for market orders.</summary> 
    Public CurrentLimitPrice As Price?
    ''' <summary> The current stop price of the order, or GS_NO_PRICE for market orders.</summary> 
    <Obsolete("Use Price Instead")>
    Public CurrentStopTicks As Integer
    ''' <summary> The current stop price of the order, or Nothing for non-stop orders.</summary> 
    Public CurrentStopPrice As Price?
    ''' <summary>Describes if this is a limit, market, or stop order</summary> 
    Public PriceType As PriceType
    ''' <summary>Describes what time instruction this order fills under (GTC, Day, IOC, FOK)</summary>
    Public TimeType As TimeType
    ''' <summary> The order's current working volume.  If this is 0, the order is not working (no longer in the market). </summary>
    Public WorkingVolume As Integer
    ''' <summary> Readable login id of the originating user used for the order.  This is not maintained across restarts. </summary>
    Public ExecutingLoginID As String
    ''' <summary> Activation type of the order.  </summary>
    Public ActivationType As ActivationType
    ''' <summary> Activation value for the order, or empty if there is no activation value.  
    ''' Activation values may differ by ExchangeLocation.</summary>
    <Obsolete("Use ActivationDetails Instead")>
    Public ActivationValue As String
    ''' <summary>The current trail in ticks, or 0 for NON linked stop orders.</summary> 
    <Obsolete("Use Price Instead")>
    Public TrailTicks As Integer
    ''' <summary>The current Trail, or Nothing for non trailing stop orders.</summary> 
    Public TrailPrice As Price?
    ''' <summary> The current maximum iceberg volume, or -1 for regular orders. </summary>
    Public CurrentMaxShow As Integer
    ''' <summary> The user ID of the user submitting the order. </summary>
    Public UserID As String
    ''' <summary> The name of the user submitting the order. </summary>
    Public UserName As String
    ''' <summary> The address of the user submitting the order. </summary>
    Public UserAddress As String
    ''' <summary> The session ID that the order arrived through. </summary>
    Public SessionID As String
    ''' <summary> The application ID used to enter the order, or an empty string. </summary>
    Public AppID As String
    ''' <summary> The application name used to enter the order.  If AppID is populated, AppName
    ''' should map to it or be an empty string. </summary>
    Public AppName As String
    ''' <summary>
    ''' Versions before 2 do not carry these, so the parse copies them from UserID and UserName.
    ''' </summary>
    Public RoutingUserID As String
    Public RoutingUserName As String

    ''' <summary>The new volume of the order.</summary> 
    Public NewVolume As Integer
    ''' <summary>The new limit price of the order, or GS_NO_PRICE for market orders.</summary> 
    <Obsolete("Use Price Instead")>
    Public NewLimitTicks As Integer
    ''' <summary>The new limit price of the order, or Nothing for market orders.</summary> 
    Public NewLimitPrice As Price?
    ''' <summary>The new stop price of the order, or GS_INVALID_PRICE for market orders.</summary> 
    <Obsolete("Use Price Instead")>
    Public NewStopTicks As Integer
    ''' <summary>The new stop price of the order, or Nothing for non-stop orders.</summary> 
    Public NewStopPrice As Price?
    ''' <summary>
    ''' This is the new maximum iceberg volume. It equals CurrentMaxShow when parsed from a version
    ''' below 3.
    ''' </summary>
    Public NewMaxShow As Integer

    ' The best way to identify a transaction system order between server and client is to include a unique,
    ' key (per trading day).

    ''' <summary>Identifies who sent the original order instruction</summary>
    Public Tag As String
    ''' <summary>A tag, unique per day per tag, assigned by who sent the original order instruction</summary>
    Public TagClOrdId As String
    ''' <summary>If this order is asociated with a previous order instruction, this identifies the previous order instruction</summary>
    Public TagOrigClOrdId As String
    Public SMPID As String
    ''' <summary>Exchange login ID of the login that will send the order instruction</summary>
    Public ExchangeLoginID As String
    ''' <summary>Exchange location associated to the market for the order instruction</summary>
    Public ExchangeLocation As String
    ''' <summary>If ExchangeLocationID = "NYF_ATS", this may identify the ats that needs the order reported as</summary>
    Public ATSRegulatoryID As String
    ''' <summary>
    ''' This is 0 when parsed from a message older than version 11.
    ''' </summary>
    Public MaxVolume As Integer
    Public SequenceOrder As Integer  ' indicates the order in the routing state machine
    ''' <summary>If present, this is the ID of the trader associated to this order instruction</summary>
    Public AuthorizedTraderID As String
    ''' <summary>
    ''' InitMessageData sets this to an empty dictionary, and so does parsing a version below 16.
    ''' BuildMessageXML enumerates it with For Each, so it must not be Nothing.
    ''' </summary>
    Public InstructionExtra As Dictionary(Of String, String)
    Public AppType As ApplicationType
    Public ActivationDetails As String

    Public Sub New()
        MyBase.New(MessageType.OrderUpdateStatus, mciMessageVersion)
    End Sub
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OrderUpdateStatus, piMessageVersion, mciMessageVersion, pbData)
    End Sub
    Protected Overrides Sub InitMessageData()
        ' Base fields are initialised first. Every string and the dictionary then get non-Nothing
        ' defaults, while integer and enum fields keep their zero values and the Price? fields
        ' stay Nothing.
        Me.BaseInitMessageData()
        Me.ExchangeOrderID = ""
        Me.ExecutingLoginID = ""
        Me.ActivationValue = ""
        Me.UserID = ""
        Me.UserName = ""
        Me.UserAddress = ""
        Me.SessionID = ""
        Me.AppID = ""
        Me.AppName = ""
        Me.RoutingUserID = ""
        Me.RoutingUserName = ""
        Me.Tag = ""
        Me.TagClOrdId = ""
        Me.TagOrigClOrdId = ""
        Me.SMPID = ""
        Me.ExchangeLoginID = ""
        Me.ExchangeLocation = ""
        Me.ATSRegulatoryID = ""
        Me.AuthorizedTraderID = ""
        Me.InstructionExtra = New Dictionary(Of String, String)
        Me.ActivationDetails = ""
    End Sub
    ''' <summary>
    ''' Fields are written in exactly the order ParseMessageBytes reads them, and every field is
    ''' located by position. Add new fields only at the end, bump mciMessageVersion, and guard the
    ''' matching read with a new version check. Moving or removing any write, including the obsolete
    ''' tick fields, shifts every later field.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim stmOutput As New IO.MemoryStream
        Dim bnwOutput As New IO.BinaryWriter(stmOutput, System.Text.Encoding.UTF8)
        Me.BaseBuildMessageBytes(bnwOutput)
        ' BinaryWriter.Write(String) throws on Nothing, so these strings go through IfNull. The
        ' fields from Tag onward use WriteShortString instead, and ParseMessageBytes must read
        ' each field with the call that matches its write.
        bnwOutput.Write(Message.IfNull(Me.ExchangeOrderID, ""))
        bnwOutput.Write(Me.CurrentVolume)
        bnwOutput.Write(Me.CurrentLimitTicks)
        bnwOutput.Write(Me.CurrentStopTicks)
        ' Enums go on the wire as four-byte integers here. AppType further down is written with
        ' IntSize.Byte instead.
        bnwOutput.Write(Convert.ToInt32(Me.PriceType))
        bnwOutput.Write(Convert.ToInt32(Me.TimeType))
        bnwOutput.Write(Me.WorkingVolume)
        bnwOutput.Write(Message.IfNull(Me.ExecutingLoginID, ""))
        bnwOutput.Write(Message.IfNull(Me.UserID, ""))
        bnwOutput.Write(Message.IfNull(Me.UserName, ""))
        bnwOutput.Write(Message.IfNull(Me.UserAddress, ""))
        bnwOutput.Write(Message.IfNull(Me.SessionID, ""))
        bnwOutput.Write(Message.IfNull(Me.AppID, ""))
        bnwOutput.Write(Message.IfNull(Me.AppName, ""))
        bnwOutput.Write(Convert.ToInt32(Me.ActivationType))
        bnwOutput.Write(Message.IfNull(Me.ActivationValue, ""))
        bnwOutput.Write(Me.TrailTicks)
        bnwOutput.Write(Me.CurrentMaxShow)
        bnwOutput.Write(Message.IfNull(Me.RoutingUserID, ""))
        bnwOutput.Write(Message.IfNull(Me.RoutingUserName, ""))
        bnwOutput.Write(Me.NewVolume)
        bnwOutput.Write(Me.NewLimitTicks)
        bnwOutput.Write(Me.NewStopTicks)
        bnwOutput.Write(Me.NewMaxShow)
        Message.WriteShortString(bnwOutput, Me.Tag)
        Message.WriteShortString(bnwOutput, Me.TagClOrdId)
        Message.WriteShortString(bnwOutput, Me.TagOrigClOrdId)
        Message.WriteShortString(bnwOutput, Me.SMPID)
        bnwOutput.Write(Me.SequenceOrder)
        Message.WriteShortString(bnwOutput, Me.ExchangeLoginID)
        Message.WriteShortString(bnwOutput, Me.ExchangeLocation)
        Message.WriteShortString(bnwOutput, Me.ATSRegulatoryID)
        bnwOutput.Write(Me.MaxVolume)
        ' Base fields added in version 12 sit between MaxVolume and AuthorizedTraderID, and the
        ' parse calls BaseParseMessageBytes3 at the same point.
        Me.BaseBuildMessageBytes3(bnwOutput, Me)
        Message.WriteShortString(bnwOutput, Me.AuthorizedTraderID)
        Message.WriteInt(bnwOutput, Convert.ToInt32(Me.AppType), Message.IntSize.Byte)
        ' The five price fields were all added in version 15. They come after the version 14
        ' AppType byte and before the version 16 dictionary.
        Message.WritePrice(bnwOutput, Me.CurrentLimitPrice)
        Message.WritePrice(bnwOutput, Me.CurrentStopPrice)
        Message.WritePrice(bnwOutput, Me.NewLimitPrice)
        Message.WritePrice(bnwOutput, Me.NewStopPrice)
        Message.WritePrice(bnwOutput, Me.TrailPrice)
        Message.WriteStringDictionary(bnwOutput, Me.InstructionExtra)
        ' Unlike the earlier strings this write has no IfNull guard, and
        ' BinaryWriter.Write(String) throws on Nothing. ActivationDetails must therefore not be
        ' Nothing when building. InitMessageData and ParseMessageBytes always set it to a string.
        bnwOutput.Write(Me.ActivationDetails)

        Return stmOutput.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim stmInput As New IO.MemoryStream(pbData)
        Dim bnrInput As New IO.BinaryReader(stmInput, System.Text.Encoding.UTF8)
        Me.BaseParseMessageBytes(bnrInput)

        Me.ExchangeOrderID = bnrInput.ReadString()
        Me.CurrentVolume = bnrInput.ReadInt32()
        Me.CurrentLimitTicks = bnrInput.ReadInt32()
        Me.CurrentStopTicks = bnrInput.ReadInt32()
        Me.PriceType = CType(bnrInput.ReadInt32(), PriceType)
        Me.TimeType = CType(bnrInput.ReadInt32(), TimeType)
        Me.WorkingVolume = bnrInput.ReadInt32()
        Me.ExecutingLoginID = bnrInput.ReadString()
        ' UserID, SessionID and AppID are upper-cased on read but written as given, so a round
        ' trip through bytes can change their case.
        Me.UserID = UCase(bnrInput.ReadString())
        Me.UserName = bnrInput.ReadString()
        Me.UserAddress = bnrInput.ReadString()
        Me.SessionID = UCase(bnrInput.ReadString())
        Me.AppID = UCase(bnrInput.ReadString())
        Me.AppName = bnrInput.ReadString()
        Me.ActivationType = CType(bnrInput.ReadInt32(), ActivationType)
        Me.ActivationValue = bnrInput.ReadString()
        Me.TrailTicks = bnrInput.ReadInt32()
        Me.CurrentMaxShow = bnrInput.ReadInt32()
        ' Version 1 has no routing user. The parse copies UserID, already upper-cased, and
        ' UserName, so the routing fields mirror the submitting user.
        If Me.MessageVersion > 1 Then
            Me.RoutingUserID = bnrInput.ReadString()
            Me.RoutingUserName = bnrInput.ReadString()
        Else
            Me.RoutingUserID = Me.UserID
            Me.RoutingUserName = Me.UserName
        End If
        ' Before version 3 there are no New* fields. Copying the Current* values makes an old
        ' message read as an update with no change. This relies on the Current* fields having been
        ' read above.
        If Me.MessageVersion > 2 Then
            Me.NewVolume = bnrInput.ReadInt32()
            Me.NewLimitTicks = bnrInput.ReadInt32()
            Me.NewStopTicks = bnrInput.ReadInt32()
            Me.NewMaxShow = bnrInput.ReadInt32()
        Else
            Me.NewVolume = Me.CurrentVolume
            Me.NewLimitTicks = Me.CurrentLimitTicks
            Me.NewStopTicks = Me.CurrentStopTicks
            Me.NewMaxShow = Me.CurrentMaxShow
        End If
        If Me.MessageVersion > 3 Then
            Me.Tag = Message.ReadShortString(bnrInput)
        Else
            Me.Tag = ""
        End If
        If Me.MessageVersion > 4 Then
            Me.TagClOrdId = Message.ReadShortString(bnrInput)
        Else
            Me.TagClOrdId = ""
        End If
        If Me.MessageVersion > 5 Then
            Me.TagOrigClOrdId = Message.ReadShortString(bnrInput)
        Else
            Me.TagOrigClOrdId = ""
        End If
        If Me.MessageVersion > 6 Then
            Me.SMPID = Message.ReadShortString(bnrInput)
        Else
            Me.SMPID = ""
        End If
        ' A missing SequenceOrder reads as -1, while a newly constructed message leaves it at 0
        ' because InitMessageData does not set it.
        If Me.MessageVersion > 7 Then
            Me.SequenceOrder = bnrInput.ReadInt32()
        Else
            Me.SequenceOrder = -1
        End If
        If Me.MessageVersion > 8 Then
            Me.ExchangeLoginID = Message.ReadShortString(bnrInput)
            Me.ExchangeLocation = Message.ReadShortString(bnrInput)
        Else
            Me.ExchangeLoginID = ""
            Me.ExchangeLocation = ""
        End If
        If Me.MessageVersion > 9 Then
            Me.ATSRegulatoryID = Message.ReadShortString(bnrInput)
        Else
            Me.ATSRegulatoryID = ""
        End If
        If Me.MessageVersion > 10 Then
            Me.MaxVolume = bnrInput.ReadInt32()
        Else
            Me.MaxVolume = 0
        End If
        ' There is no else branch, so for versions below 12 the base fields read by
        ' BaseParseMessageBytes3 are not assigned here.
        If Me.MessageVersion > 11 Then
            BaseParseMessageBytes3(bnrInput, Me)
        End If
        If Me.MessageVersion > 12 Then
            Me.AuthorizedTraderID = Message.ReadShortString(bnrInput)
        Else
            Me.AuthorizedTraderID = ""
        End If
        ' AppType is read with IntSize.Byte, matching its write. Messages older than version 14
        ' get ApplicationType.Undefined.
        If Me.MessageVersion > 13 Then
            Me.AppType = CType(Message.ReadInt(bnrInput, Message.IntSize.Byte), ApplicationType)
        Else
            Me.AppType = ApplicationType.Undefined
        End If

        ' There is no else branch here either. For versions below 15 the Price? fields are not
        ' assigned, so from those senders only the obsolete tick fields carry prices.
        If Me.MessageVersion > 14 Then
            Me.CurrentLimitPrice = Message.ReadPrice(bnrInput)
            Me.CurrentStopPrice = Message.ReadPrice(bnrInput)
            Me.NewLimitPrice = Message.ReadPrice(bnrInput)
            Me.NewStopPrice = Message.ReadPrice(bnrInput)
            Me.TrailPrice = Message.ReadPrice(bnrInput)
        End If

        If Me.MessageVersion > 15 Then
            Me.InstructionExtra = Message.ReadStringDictionary(bnrInput)
        Else
            Me.InstructionExtra = New Dictionary(Of String, String)
        End If

        If Me.MessageVersion > 16 Then
            Me.ActivationDetails = bnrInput.ReadString
        Else
            Me.ActivationDetails = ""
        End If


    End Sub
    ''' <summary>
    ''' Attribute order here does not follow the byte layout. Both the obsolete tick fields and
    ''' their Price? counterparts are emitted. The XmlDocument only serves to create nodes, and the
    ''' message element's OuterXml is what gets returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New Xml.XmlDocument()
        Dim xmlMessage As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(xmlMessage)
        Me.BaseToXML(xmlMessage)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "ExchangeOrderID", Me.ExchangeOrderID)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "CurrentVolume", Me.CurrentVolume.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "CurrentLimitTicks", Me.CurrentLimitTicks.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "CurrentLimitPrice", Me.CurrentLimitPrice)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "CurrentStopTicks", Me.CurrentStopTicks.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "CurrentStopPrice", Me.CurrentStopPrice)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "NewVolume", Me.NewVolume.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "NewLimitTicks", Me.NewLimitTicks.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "NewLimitPrice", Me.NewLimitPrice)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "NewStopTicks", Me.NewStopTicks.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "NewStopPrice", Me.NewStopPrice)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "PriceType", Me.PriceType.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "TimeType", Me.TimeType.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "WorkingVolume", Me.WorkingVolume.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "ExecutingLoginID", Me.ExecutingLoginID)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "UserID", Me.UserID)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "UserName", Me.UserName)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "UserAddress", Me.UserAddress)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "SessionID", Me.SessionID)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "AppID", Me.AppID)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "AppName", Me.AppName)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "ActivationType", Me.ActivationType.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "ActivationValue", Me.ActivationValue)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "ActivationDetails", Me.ActivationDetails)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "TrailTicks", Me.TrailTicks.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "TrailPrice", Me.TrailPrice)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "CurrentMaxShow", Me.CurrentMaxShow.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "NewMaxShow", Me.NewMaxShow.ToString)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "RoutingUserID", Me.RoutingUserID)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "RoutingUserName", Me.RoutingUserName)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "Tag", Me.Tag)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "TagClOrdId", Me.TagClOrdId)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "TagOrigClOrdId", Me.TagOrigClOrdId)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "SMPID", Me.SMPID)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "SequenceOrder", Me.SequenceOrder)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "ExchangeLoginID", Me.ExchangeLoginID)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "ExchangeLocation", Me.ExchangeLocation)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "ATSRegulatoryID", Me.ATSRegulatoryID)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "MaxVolume", Me.MaxVolume)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "AuthorizedTraderID", Me.AuthorizedTraderID)
        T4.Messages.XMLUtil.SaveAttribute(xmlMessage, "AppType", Me.AppType.ToString)

        Dim xmlInstructionExtra As Xml.XmlNode

        ' The InstructionExtra element is always added, even when there are no entries. Each entry
        ' becomes a Detail child with Key and Value attributes.
        xmlInstructionExtra = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "InstructionExtra", "")
        xmlMessage.AppendChild(xmlInstructionExtra)

        For Each kvp In Me.InstructionExtra
            Dim xmlExtra As Xml.XmlNode

            xmlExtra = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "Detail", "")
            xmlInstructionExtra.AppendChild(xmlExtra)

            T4.Messages.XMLUtil.SaveAttribute(xmlExtra, "Key", kvp.Key)
            T4.Messages.XMLUtil.SaveAttribute(xmlExtra, "Value", kvp.Value)
        Next

        Return xmlMessage.OuterXml
    End Function
End Class
