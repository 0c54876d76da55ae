' Defines four account messages, each turning its public fields into a binary payload, rebuilding
' them from one, and rendering them as one XML element. Every class passes its message type,
' category and version to the Message or MessageArray base constructor. The byte-array
' constructors hand the sender's version and data to the base. ParseMessageBytes must read fields
' in exactly the order BuildMessageBytes writes them, and it checks MessageVersion before reading
' fields added in later versions. InitMessageData gives string fields an empty-string start value.
#If Not CF Then
Imports System.Xml
Imports System.IO
#End If

Public Class MsgAccountProfit
    Inherits Message

    ''' <summary>
    ''' Current wire version. Version 2 appended RPL to the end of the payload, and
    ''' ParseMessageBytes reads RPL only when MessageVersion is above 1.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 2

    Public AccountId As String
    Public UpdateTime As Date
    ''' <summary>
    ''' The profit and warning figures are nullable, so any of them can be left unset.
    ''' InitMessageData does not touch them, so they start as Nothing.
    ''' </summary>
    Public UPL As Decimal?
    Public UPLTrade As Decimal?
    Public DayUPL As Decimal?
    Public DayRPL As Decimal?
    Public DayUPLTrade As Decimal?
    Public WarningPL As Integer?
    Public WarningLossLimit As Integer?
    Public WarningMargin As Integer?
    Public TotalWorkingOrders As Integer?
    Public TotalWorkingVolume As Integer?
    ''' <summary>
    ''' These Boolean? flags go through the integer helpers Write7BitIntN and Read7BitIntN. This
    ''' relies on VB's implicit conversion: True becomes -1, and any nonzero value read back becomes
    ''' True.
    ''' </summary>
    Public IsAlertingLiveMargin As Boolean?
    Public IsAlertingFullMargin As Boolean?
    Public RPL As Decimal?

#Region "Methods"

    Public Sub New()
        MyBase.New(MessageType.AccountProfit, MessageCategory.Account, mciMessageVersion)

    End Sub

    ''' <summary>
    ''' Lets a derived class reuse this field layout under its own type, category and version.
    ''' </summary>
    Protected Sub New(penType As MessageType, penCategory As MessageCategory, piMessageVersion As Int16)
        MyBase.New(penType, penCategory, piMessageVersion)

    End Sub

#If CF Then
#Else
    ''' <summary>
    ''' Rebuilds a received message. It passes both the sender's version (piMessageVersion) and this
    ''' class's current version to the base. It is left out of CF builds, where messages of this
    ''' kind can only be built for sending.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.AccountProfit, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)

    End Sub
#End If

    Protected Overrides Sub InitMessageData()
        AccountId = ""
    End Sub

    ''' <summary>
    ''' AccountId goes through BinaryWriter.Write(String), so it is a length-prefixed UTF-8 string.
    ''' ParseMessageBytes reads it back with ReadString. RPL is written last, which lets the parser
    ''' stop before it on version 1 payloads.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMs = New MemoryStream
        Dim oBw = New BinaryWriter(oMs, System.Text.Encoding.UTF8)
        oBw.Write(AccountId)
        Write7BitDatetime(oBw, UpdateTime)
        Write7BitDecimalN(oBw, UPL)
        Write7BitDecimalN(oBw, UPLTrade)
        Write7BitDecimalN(oBw, DayUPL)
        Write7BitDecimalN(oBw, DayRPL)
        Write7BitDecimalN(oBw, DayUPLTrade)
        Write7BitIntN(oBw, WarningPL)
        Write7BitIntN(oBw, WarningLossLimit)
        Write7BitIntN(oBw, WarningMargin)
        Write7BitIntN(oBw, TotalWorkingOrders)
        Write7BitIntN(oBw, TotalWorkingVolume)
        Write7BitIntN(oBw, IsAlertingLiveMargin)
        Write7BitIntN(oBw, IsAlertingFullMargin)
        Write7BitDecimalN(oBw, RPL)
        Return oMs.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMs As New MemoryStream(pbData)
        Dim oBr As New BinaryReader(oMs, System.Text.Encoding.UTF8)
        ' Must stay ReadString to match the length-prefixed string written by BuildMessageBytes.
        ' The short-string helpers used by other messages here write a different format.
        AccountId = oBr.ReadString()
        UpdateTime = Read7BitDatetime(oBr)
        UPL = Read7BitDecimalN(oBr)
        UPLTrade = Read7BitDecimalN(oBr)
        DayUPL = Read7BitDecimalN(oBr)
        DayRPL = Read7BitDecimalN(oBr)
        DayUPLTrade = Read7BitDecimalN(oBr)
        WarningPL = Read7BitIntN(oBr)
        WarningLossLimit = Read7BitIntN(oBr)
        WarningMargin = Read7BitIntN(oBr)
        TotalWorkingOrders = Read7BitIntN(oBr)
        TotalWorkingVolume = Read7BitIntN(oBr)
        IsAlertingLiveMargin = Read7BitIntN(oBr)
        IsAlertingFullMargin = Read7BitIntN(oBr)
        ' A version 1 payload ends after IsAlertingFullMargin, so there is no RPL to read and RPL
        ' stays Nothing.
        If MessageVersion > 1 Then
            RPL = Read7BitDecimalN(oBr)
        End If

    End Sub

    ''' <summary>
    ''' Attributes are matched by name, so their order (RPL right after UPLTrade) does not need to
    ''' follow the binary layout.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc = New XmlDocument()
        Dim oRoot = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)
        XMLUtil.SaveAttribute(oRoot, "AccountID", AccountId)
        XMLUtil.SaveAttribute(oRoot, "UpdateTime", UpdateTime)
        XMLUtil.SaveAttribute(oRoot, "UPL", UPL)
        XMLUtil.SaveAttribute(oRoot, "UPLTrade", UPLTrade)
        XMLUtil.SaveAttribute(oRoot, "RPL", RPL)
        XMLUtil.SaveAttribute(oRoot, "DayUPL", DayUPL)
        XMLUtil.SaveAttribute(oRoot, "DayRPL", DayRPL)
        XMLUtil.SaveAttribute(oRoot, "DayUPLTrade", DayUPLTrade)
        XMLUtil.SaveAttribute(oRoot, "WarningPL", WarningPL)
        XMLUtil.SaveAttribute(oRoot, "WarningLossLimit", WarningLossLimit)
        XMLUtil.SaveAttribute(oRoot, "WarningMargin", WarningMargin)
        XMLUtil.SaveAttribute(oRoot, "TotalWorkingOrders", TotalWorkingOrders)
        XMLUtil.SaveAttribute(oRoot, "TotalWorkingVolume", TotalWorkingVolume)
        XMLUtil.SaveAttribute(oRoot, "IsAlertingLiveMargin", IsAlertingLiveMargin)
        XMLUtil.SaveAttribute(oRoot, "IsAlertingFullMargin", IsAlertingFullMargin)
        Return oRoot.OuterXml

    End Function

#End Region

End Class

''' <summary>
''' Carries two process IDs as a pair of length-prefixed strings. The received IDs are upper-cased.
''' </summary>
Public Class MsgAccountServerMaintenanceMode
    Inherits Message

    Private Const mciMessageVersion As Int16 = 1

    Public MaintenanceProcessID As String
    Public HandoverProcessID As String

#Region "Methods"

    Public Sub New()
        MyBase.New(MessageType.AccountServerMaintenanceMode, MessageCategory.Account, mciMessageVersion)

    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.AccountServerMaintenanceMode, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)

    End Sub

    Protected Overrides Sub InitMessageData()
        MaintenanceProcessID = ""
        HandoverProcessID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMs = New MemoryStream
        Dim oBw = New BinaryWriter(oMs, System.Text.Encoding.UTF8)
        ' A Nothing ID is passed through IfNull with an empty-string default before writing,
        ' because BinaryWriter.Write(String) cannot take Nothing.
        oBw.Write(IfNull(MaintenanceProcessID, ""))
        oBw.Write(IfNull(HandoverProcessID, ""))
        Return oMs.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMs As New MemoryStream(pbData)
        Dim oBr As New BinaryReader(oMs, System.Text.Encoding.UTF8)
        ' UCase is applied when parsing, so an ID sent as "abc" is read as "ABC". Code on the
        ' receiving side sees only upper-case IDs.
        MaintenanceProcessID = UCase(oBr.ReadString())
        HandoverProcessID = UCase(oBr.ReadString())
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc = New XmlDocument()
        Dim oRoot = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)
        XMLUtil.SaveAttribute(oRoot, "MaintenanceProcessID", MaintenanceProcessID)
        XMLUtil.SaveAttribute(oRoot, "HandoverProcessID", HandoverProcessID)
        Return oRoot.OuterXml

    End Function

#End Region

End Class

''' <summary>
''' Account header fields followed by a list of contained messages. The list is kept and serialised
''' by the MessageArray base.
''' </summary>
Public Class MsgAccountSnapshot
    Inherits MessageArray

    Public AccountID As String
    Public LastUpdateRequested As Long
    Public LastUpdateSupplied As Long
    Public Status As AccountStatus
    Public DueToConnection As Boolean

#Region "Methods"

    Public Sub New()
        MyBase.New(MessageType.AccountSnapshot, MessageCategory.Order)

    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.AccountSnapshot, MessageCategory.Order, piMessageVersion, pbData)

    End Sub

    ''' <summary>
    ''' Copies the header fields, then copies each contained message. OrderUpdate-family messages,
    ''' in both their plain and "2" forms, are turned into the matching "D" class. For the "2"
    ''' forms, the Update member is passed instead of the message itself. Any other message is added
    ''' as it is.
    ''' </summary>
    <Obsolete("Not needed when all servers are running 4.7.14", False)>
    Public Sub New(poMessage As MsgAccountSnapshot)
        MyBase.New(MessageType.AccountSnapshot, MessageCategory.Order)
        AccountID = poMessage.AccountID
        LastUpdateRequested = poMessage.LastUpdateRequested
        LastUpdateSupplied = poMessage.LastUpdateSupplied
        Status = poMessage.Status
        DueToConnection = poMessage.DueToConnection
        For Each oMsg As Message In poMessage
            Select Case oMsg.MessageType
                Case MessageType.OrderUpdate
                    Add(New MsgOrderUpdateD(DirectCast(oMsg, MsgOrderUpdate)))
                Case MessageType.OrderUpdate2
                    Add(New MsgOrderUpdateD(DirectCast(oMsg, MsgOrderUpdate2).Update))
                Case MessageType.OrderUpdateFailed
                    Add(New MsgOrderUpdateFailedD(DirectCast(oMsg, MsgOrderUpdateFailed)))
                Case MessageType.OrderUpdateFailed2
                    Add(New MsgOrderUpdateFailedD(DirectCast(oMsg, MsgOrderUpdateFailed2).Update))
                Case MessageType.OrderUpdateStatus
                    Add(New MsgOrderUpdateStatusD(DirectCast(oMsg, MsgOrderUpdateStatus)))
                Case MessageType.OrderUpdateStatus2
                    Add(New MsgOrderUpdateStatusD(DirectCast(oMsg, MsgOrderUpdateStatus2).Update))
                Case MessageType.OrderUpdateTrade
                    Add(New MsgOrderUpdateTradeD(DirectCast(oMsg, MsgOrderUpdateTrade)))
                Case MessageType.OrderUpdateTrade2
                    Add(New MsgOrderUpdateTradeD(DirectCast(oMsg, MsgOrderUpdateTrade2).Update))
                Case MessageType.OrderUpdateTradeLeg
                    Add(New MsgOrderUpdateTradeLegD(DirectCast(oMsg, MsgOrderUpdateTradeLeg)))
                Case MessageType.OrderUpdateTradeLeg2
                    Add(New MsgOrderUpdateTradeLegD(DirectCast(oMsg, MsgOrderUpdateTradeLeg2).Update))
                Case MessageType.OrderUpdateMulti
                    Add(New MsgOrderUpdateMultiD(DirectCast(oMsg, MsgOrderUpdateMulti)))
                Case MessageType.OrderUpdateMulti2
                    Add(New MsgOrderUpdateMultiD(DirectCast(oMsg, MsgOrderUpdateMulti2).Update))
                Case Else
                    Add(oMsg)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' BaseInitMessageData lets the base reset its own data before AccountID is cleared.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        AccountID = ""
    End Sub

    ''' <summary>
    ''' The header fields come first and BaseBuildMessageBytes then writes the contained list on the
    ''' same writer. ParseMessageBytes reads the header in the same order before calling
    ''' BaseParseMessageBytes, so a new header field must go before the base call on both sides.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMs = New MemoryStream
        Dim oBw = New BinaryWriter(oMs, System.Text.Encoding.UTF8)
        WriteShortString(oBw, AccountID)
        oBw.Write(LastUpdateRequested)
        oBw.Write(LastUpdateSupplied)
        ' Status is written at IntSize.Byte and read back at IntSize.Byte. The two sizes must stay
        ' the same.
        WriteInt(oBw, CInt(Status), IntSize.Byte)
        WriteBoolean(oBw, DueToConnection)
        BaseBuildMessageBytes(oBw)
        Return oMs.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMs As New MemoryStream(pbData)
        Dim oBr As New BinaryReader(oMs, System.Text.Encoding.UTF8)
        AccountID = ReadShortString(oBr)
        LastUpdateRequested = oBr.ReadInt64()
        LastUpdateSupplied = oBr.ReadInt64()
        Status = CType(ReadInt(oBr, IntSize.Byte), AccountStatus)
        DueToConnection = ReadBoolean(oBr)
        BaseParseMessageBytes(oBr)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc = New XmlDocument()
        Dim oRoot = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)
        XMLUtil.SaveAttribute(oRoot, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oRoot, "LastUpdateRequested", LastUpdateRequested.ToString())
        XMLUtil.SaveAttribute(oRoot, "LastUpdateSupplied", LastUpdateSupplied.ToString())
        XMLUtil.SaveAttribute(oRoot, "Status", Status.ToString())
        XMLUtil.SaveAttribute(oRoot, "DueToConnection", DueToConnection.ToString())
        ' ListToXML adds the contained messages under the root element, after the header
        ' attributes.
        ListToXML(oRoot)
        Return oRoot.OuterXml

    End Function

#End Region

End Class

''' <summary>
''' Asks for a snapshot of one account. The AccountID goes through WriteShortString and is read back
''' with ReadShortString.
''' </summary>
Public Class MsgAccountSnapshotRequest
    Inherits Message

    Private Const mciMessageVersion As Int16 = 1

    Public AccountID As String

#Region "Methods"

    Public Sub New()
        MyBase.New(MessageType.AccountSnapshotRequest, MessageCategory.Account, mciMessageVersion)

    End Sub

    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.AccountSnapshotRequest, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)

    End Sub

    Protected Overrides Sub InitMessageData()
        AccountID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMs = New MemoryStream
        Dim oBw = New BinaryWriter(oMs, System.Text.Encoding.UTF8)
        WriteShortString(oBw, AccountID)
        Return oMs.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMs As New MemoryStream(pbData)
        Dim oBr As New BinaryReader(oMs, System.Text.Encoding.UTF8)
        AccountID = ReadShortString(oBr)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc = New XmlDocument()
        Dim oRoot = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oDoc.AppendChild(oRoot)
        XMLUtil.SaveAttribute(oRoot, "AccountID", AccountID)
        Return oRoot.OuterXml

    End Function

#End Region

End Class
