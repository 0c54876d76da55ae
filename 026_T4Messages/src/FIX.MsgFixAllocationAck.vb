Imports System.Text

Imports System.Xml

Imports T4.Messages.FIXUtil


Public Class MsgFixAllocationAck
    Inherits MsgFIXBase

    Public ClientID As String
    Public AllocID As String
    Public TradeDate As String
    Public TransactTime As String
    Public AllocStatus As String
    Public AllocRejCode As String
    Public OriginatorUserID As String
    Public Text As String
    Public DirectElectronicAccess As String
    Public TradingCapacity As String
    Public LiquidityProvision As String
    Public CommodityDerivIndicator As String
    Public InvestmentDecision As String
    Public ExecutionDecision As String
    Public ClientIDCode As String
    Public MiFIDID As String

    ''' <summary>
    ''' Both constructors fix the type as FixAllocationAck and the category as Order, so this class
    ''' cannot carry any other message type.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FixAllocationAck, MessageCategory.Order)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.FixAllocationAck, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' BaseInitMessageData runs first so Hops exists before any parsing; the body fields are then
    ''' cleared to empty strings.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        BaseInitMessageData()

        ClientID = ""
        AllocID = ""
        TradeDate = ""
        TransactTime = ""
        AllocStatus = ""
        AllocRejCode = ""
        OriginatorUserID = ""
        Text = ""
        DirectElectronicAccess = ""
        TradingCapacity = ""
        LiquidityProvision = ""
        CommodityDerivIndicator = ""
        InvestmentDecision = ""
        ExecutionDecision = ""
        ClientIDCode = ""
        MiFIDID = ""
    End Sub

    ''' <summary>
    ''' The header text is appended before the body, so header tags precede body tags in the output.
    ''' The Select has no Case Else, so any version other than the one listed returns the header
    ''' alone, with no trace. Encoding.ASCII turns any non-ASCII character, for example in Text,
    ''' into a question mark.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oBuf As StringBuilder = New StringBuilder()

        oBuf.Append(BaseBuildMessage)

        Select Case CType(MessageVersion, FixMessageVersion)

            Case FixMessageVersion.ICE
                AddTag(oBuf, "109", ClientID, False)
                AddTag(oBuf, "70", AllocID, False)
                AddTag(oBuf, "75", TradeDate, False)
                AddTag(oBuf, "60", TransactTime, True)
                AddTag(oBuf, "87", AllocStatus, False)
                AddTag(oBuf, "88", AllocRejCode, True)
                AddTag(oBuf, "9139", OriginatorUserID, False)
                AddTag(oBuf, "58", Text, True)
                AddTag(oBuf, "9700", DirectElectronicAccess, True)
                AddTag(oBuf, "9701", TradingCapacity, True)
                AddTag(oBuf, "9702", LiquidityProvision, True) ' O 
                AddTag(oBuf, "9703", CommodityDerivIndicator, True) ' O 
                AddTag(oBuf, "9704", InvestmentDecision, True)
                AddTag(oBuf, "9705", ExecutionDecision, True)
                AddTag(oBuf, "9706", ClientIDCode, True)
                AddTag(oBuf, "9707", MiFIDID, True)

        End Select

        Return Encoding.ASCII.GetBytes(oBuf.ToString)
    End Function

    ''' <summary>
    ''' Returns True as soon as the base claims a tag, so a body tag is only checked after every
    ''' header number has been ruled out. False reaches the caller for tags that neither level
    ''' knows.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then

            Return True
        Else

            Select Case piTag

                Case 109 ' ClientID
                    ClientID = psValue
                Case 70 'AllocID
                    AllocID = psValue
                Case 75 'TradeDate
                    TradeDate = psValue
                Case 60 'TransactTime
                    TransactTime = psValue
                Case 87 ' AllocStatus
                    AllocStatus = psValue
                Case 88 ' AllocRejCode
                    AllocRejCode = psValue
                Case 9139 ' OriginatorUserID
                    OriginatorUserID = psValue
                Case 58 ' Text
                    Text = psValue
                Case 9700 ' DirectElectronicAccess
                    DirectElectronicAccess = psValue
                Case 9701 ' TradingCapacity
                    TradingCapacity = psValue
                Case 9702 ' LiquidityProvision
                    LiquidityProvision = psValue
                Case 9703 ' CommodityDerivIndicator
                    CommodityDerivIndicator = psValue
                Case 9704 ' InvestmentDecision
                    InvestmentDecision = psValue
                Case 9705 ' ExecutionDecision
                    ExecutionDecision = psValue
                Case 9706 ' ClientIDCode
                    ClientIDCode = psValue
                Case 9707 ' MiFIDID
                    MiFIDID = psValue
                Case Else
                    Return False
            End Select

            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds a fresh XmlDocument on each call and returns only the root element's markup. That
    ''' markup holds the header attributes and hop XML from SaveBaseAttributes, followed by the body
    ''' fields under their own names.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim poDocument As XmlDocument = New XmlDocument

        Dim poRoot As XmlNode = poDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        poDocument.AppendChild(poRoot)

        SaveBaseAttributes(poRoot)

        XMLUtil.SaveAttribute(poRoot, "ClientID", ClientID, False)
        XMLUtil.SaveAttribute(poRoot, "AllocID", AllocID, False)
        XMLUtil.SaveAttribute(poRoot, "TradeDate", TradeDate, False)
        XMLUtil.SaveAttribute(poRoot, "TransactTime", TransactTime, False)
        XMLUtil.SaveAttribute(poRoot, "AllocStatus", AllocStatus, False)
        XMLUtil.SaveAttribute(poRoot, "AllocRejCode", AllocRejCode, False)
        XMLUtil.SaveAttribute(poRoot, "OriginatorUserID", OriginatorUserID, False)
        XMLUtil.SaveAttribute(poRoot, "Text", Text, False)
        XMLUtil.SaveAttribute(poRoot, "DirectElectronicAccess", DirectElectronicAccess, False)
        XMLUtil.SaveAttribute(poRoot, "TradingCapacity", TradingCapacity, False)
        XMLUtil.SaveAttribute(poRoot, "LiquidityProvision", LiquidityProvision, False)
        XMLUtil.SaveAttribute(poRoot, "CommodityDerivIndicator", CommodityDerivIndicator, False)
        XMLUtil.SaveAttribute(poRoot, "InvestmentDecision", InvestmentDecision, False)
        XMLUtil.SaveAttribute(poRoot, "ExecutionDecision", ExecutionDecision, False)
        XMLUtil.SaveAttribute(poRoot, "ClientIDCode", ClientIDCode, False)
        XMLUtil.SaveAttribute(poRoot, "MiFIDID", MiFIDID, False)

        Return poRoot.OuterXml
    End Function

End Class
