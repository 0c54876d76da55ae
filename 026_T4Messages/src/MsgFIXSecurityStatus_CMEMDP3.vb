' Models a security status market-data message: the security or group it concerns, its trading
' status, halt reason, trading event and trade date. BuildMessageBytes turns the fields into
' tag/value text encoded as ASCII. Three ParseTag overloads take a tag with a text, date or
' decimal value back into the matching field. BuildMessageXML renders the same fields as
' attributes. TransactTime and MatchEventIndicator are not declared in this class but are written
' and parsed alongside the local fields.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Xml
Imports System.Text

Public Class MsgFIXSecurityStatus_CMEMDP3
    Inherits MsgFIXBase_CMEMDP3

    ''' <summary>
    ''' The Nullable fields start as Nothing and stay so until a matching tag is parsed or the
    ''' caller sets them.
    ''' </summary>
    Public TradeDate As Nullable(Of DateTime)       'Optional - Tag 75
    Public SecurityGroup As String = ""             'Optional - Tag 1151
    Public Asset As String = ""                     'Optional - Tag 6937
    Public SecurityID As Nullable(Of Decimal)       'Optional - Tag 48
    Public SecurityTradingStatus As Nullable(Of Decimal)        'Optional - Tag 326
    Public HaltReason As Nullable(Of Decimal)       'Optional - Tag 327
    Public SecurityTradingEvent As Nullable(Of Decimal)       'Optional - Tag 1174

#Region " Standard Message Methods "

    ''' <summary>
    ''' Builds an empty message filed under the Depth category; the second constructor instead hands
    ''' a message version and raw bytes to the base type.
    ''' </summary>
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXSecurityStatus_CMEMDP3, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXSecurityStatus_CMEMDP3, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets only the two string fields after the base reset; the Nullable fields are not touched
    ''' here.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        SecurityGroup = ""
        Asset = ""
    End Sub

    ''' <summary>
    ''' Tags are emitted in a fixed order: time and event fields first, then identification, then
    ''' status codes. Each non-text value is converted to text by the base helpers before being
    ''' added.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim os As New StringBuilder
        os.Append(BaseBuildMessage())

        AddTag(os, "60", DateTimeToString(TransactTime), False)      'Required    '60
        AddTag(os, "75", DateTimeToString(TradeDate), False)
        AddTag(os, "5799", DecimalToString(MatchEventIndicator), False)

        AddTag(os, "1151", SecurityGroup, False)                     'Optional    '1151
        AddTag(os, "6937", Asset, False)                             'Optional    '6937
        AddTag(os, "48", DecimalToString(SecurityID), False)         'Optional    '48

        AddTag(os, "326", DecimalToString(SecurityTradingStatus), False)
        AddTag(os, "327", DecimalToString(HaltReason), False)
        AddTag(os, "1174", DecimalToString(SecurityTradingEvent), False)

        Return System.Text.Encoding.ASCII.GetBytes(os.ToString())
    End Function

    ''' <summary>
    ''' Returns False for any tag not listed so the caller can treat it as unknown. Unlike the
    ''' trading session list message, this override does not consult MyBase.ParseTag first.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            Case 60 : TransactTime = StringToDateTime(psValue)
            Case 75 : TradeDate = StringToDateTime(psValue)
            Case 5799 : MatchEventIndicator = StringToDecimal(psValue)

            Case 1151 : SecurityGroup = psValue
            Case 6937 : Asset = psValue
            Case 48 : SecurityID = StringToDecimal(psValue)
            Case 326 : SecurityTradingStatus = StringToDecimal(psValue)
            Case 327 : HaltReason = StringToDecimal(psValue)
            Case 1174 : SecurityTradingEvent = StringToDecimal(psValue)
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Only tags 60 and 75 carry dates; any other tag given as a date is rejected with False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal pdValue As Nullable(Of Date)) As Boolean
        Select Case piTag
            Case 60 : TransactTime = pdValue
            Case 75 : TradeDate = pdValue
            Case Else
                Return False
        End Select
        Return True
    End Function


    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal pdecValue As Nullable(Of Decimal)) As Boolean
        Select Case piTag
            Case 5799 : MatchEventIndicator = pdecValue

            Case 48 : SecurityID = pdecValue
            Case 326 : SecurityTradingStatus = pdecValue
            Case 327 : HaltReason = pdecValue
            Case 1174 : SecurityTradingEvent = pdecValue
            Case Else
                Return False
        End Select
        Return True
    End Function

#End Region

#Region " XML Methods "

    ''' <summary>
    ''' The root element is named after the message type, and the base attributes are saved before
    ''' the local ones.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim od As New XmlDocument
        Dim oroot As XmlNode = od.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        od.AppendChild(oroot)
        Me.SaveBaseAttributes(oroot)
        XMLUtil.SaveAttribute(oroot, "TransactTime", TransactTime)
        XMLUtil.SaveAttribute(oroot, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(oroot, "MatchEventIndicator", MatchEventIndicator)
        XMLUtil.SaveAttribute(oroot, "SecurityGroup", SecurityGroup)
        XMLUtil.SaveAttribute(oroot, "Asset", Asset)
        XMLUtil.SaveAttribute(oroot, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oroot, "SecurityTradingStatus", SecurityTradingStatus)
        XMLUtil.SaveAttribute(oroot, "HaltReason", HaltReason)
        XMLUtil.SaveAttribute(oroot, "SecurityTradingEvent", SecurityTradingEvent)
        Return oroot.OuterXml
    End Function

#End Region


End Class
