''' <summary>
''' Carries a request for positions and converts it between tagged text, parsed tags and XML, using
''' eight string fields that InitMessageData resets to empty. Only the QST version has a layout in
''' BuildMessageBytes, so any other version yields just the base part. ParseTag accepts the same
''' eight tags for every version, once the base class has declined them.
''' </summary>
Public Class MsgFIXRequestForPositions
    Inherits MsgFIXBase

    Public Sub New()
        MyBase.New(MessageType.FIXRequestForPositions, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXRequestForPositions, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' The base reset must come first so the shared fields are cleared along with these eight.
        BaseInitMessageData()
        Account = ""
        FirmCode = ""
        OfficeCode = ""
        SalesCode = ""
        TradingEnabledFlag = ""
        RiskMonitoringFlag = ""
        SubscriptionRequestType = ""
        PosReqType = ""
    End Sub

    ''' <summary>
    ''' For QST, all eight tags are appended in a fixed order and each is passed a True flag. The
    ''' firm, office, sales and flag values use tags in the 30000 range alongside the standard tags
    ''' 1, 263 and 724.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim messageString As New System.Text.StringBuilder()
        messageString.Append(BaseBuildMessage())
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.QST
                AddTag(messageString, "1", Account, True)
                AddTag(messageString, "30025", FirmCode, True)
                AddTag(messageString, "30026", OfficeCode, True)
                AddTag(messageString, "30027", SalesCode, True)
                AddTag(messageString, "30036", TradingEnabledFlag, True)
                AddTag(messageString, "30037", RiskMonitoringFlag, True)
                AddTag(messageString, "263", SubscriptionRequestType, True)
                AddTag(messageString, "724", PosReqType, True)
        End Select
        Return System.Text.Encoding.ASCII.GetBytes(messageString.ToString())
    End Function


    ''' <summary>
    ''' Returns straight away when the base class handles the tag, so only tags it declines reach
    ''' this Select Case. True means the value was stored, and False means the tag is unknown at
    ''' both levels.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If
        Select Case piTag
            Case 1
                Account = psValue
            Case 30025
                FirmCode = psValue
            Case 30026
                OfficeCode = psValue
            Case 30027
                SalesCode = psValue
            Case 30036
                TradingEnabledFlag = psValue
            Case 30037
                RiskMonitoringFlag = psValue
            Case 263
                SubscriptionRequestType = psValue
            Case 724
                PosReqType = psValue
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Builds an element named after the message type, with the base attributes followed by one
    ''' attribute per field. Unlike the quote request and reject writers, these SaveAttribute calls
    ''' omit the trailing False argument.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New Xml.XmlDocument()
        Dim root As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(root)

        SaveBaseAttributes(root)

        XMLUtil.SaveAttribute(root, "Account", Account)
        XMLUtil.SaveAttribute(root, "FirmCode", FirmCode)
        XMLUtil.SaveAttribute(root, "OfficeCode", OfficeCode)
        XMLUtil.SaveAttribute(root, "SalesCode", SalesCode)
        XMLUtil.SaveAttribute(root, "TradingEnabledFlag", TradingEnabledFlag)
        XMLUtil.SaveAttribute(root, "RiskMonitoringFlag", RiskMonitoringFlag)
        XMLUtil.SaveAttribute(root, "SubscriptionRequestType", SubscriptionRequestType)
        XMLUtil.SaveAttribute(root, "PosReqType", PosReqType)

        Return root.OuterXml
    End Function

#Region "Properties"

    ''' <summary>
    ''' Flag and type values are kept as raw tag text, not parsed into booleans or numbers.
    ''' </summary>
    Public Account As String
    Public FirmCode As String
    Public OfficeCode As String
    Public SalesCode As String
    Public TradingEnabledFlag As String
    Public RiskMonitoringFlag As String
    Public SubscriptionRequestType As String
    Public PosReqType As String

#End Region

End Class
