' Holds a security list request and converts it between FIX tag text, parsed tag values and XML.
' BuildMessageBytes appends the base header text, then writes the LME or the NADEX tag set, picked
' by the message version. ParseTag accepts any of the request's tags whatever the version, after
' the base class declines them. BuildMessageXML writes every field as an attribute.
Imports System.Data
Imports System.Text
Imports T4.Fix

Public Class MsgFIXSecurityListRequest : Inherits MsgFIXBase

	Public SecurityReqID As String ' 320 Ref>
	Public SecurityRequestType As String ' 559 Ref>
	Public Symbol As String ' 55 Ref>
    Public Product As String ' 460 Ref
    Public SecurityType As String ' 167 Ref
    Public OptPayoutType As String
    Public SubscriptionRequestType As String ' 263 Ref>
    Public TradeDate As String ' 75 Ref>
	''' <summary>
	''' ParseTag never sets this and BuildMessageBytes never writes it; it is only saved to XML.
	''' </summary>
	Public SecurityListRequestType As String
    ''' <summary>
    ''' Read from tag 461 and saved to XML, but neither layout of BuildMessageBytes writes it.
    ''' </summary>
    Public CFICode As String ' 461 Ref>

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXSecurityListRequest, T4.Messages.MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(T4.Messages.MessageType.FIXSecurityListRequest, T4.Messages.MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        SecurityReqID = ""
        SecurityRequestType = ""
        Symbol = ""
        Product = ""
        SecurityType = ""
        OptPayoutType = ""
        SubscriptionRequestType = ""
        TradeDate = ""
        SecurityListRequestType = ""
        CFICode = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim strMessage As New StringBuilder

        strMessage.Append(BaseBuildMessage())

        ' Any version other than LME or NADEX yields only the base text.
        Select Case CType(Me.MessageVersion, FIXUtil.FixMessageVersion)

            ' LME asks by symbol and trade date; product, security type, payout type and
            ' subscription type are left out.
            Case FIXUtil.FixMessageVersion.LME

                AddTag(strMessage, "320", Me.SecurityReqID, False)   ' SecurityReqID

                AddTag(strMessage, "559", Me.SecurityRequestType, False)   ' SecurityRequestType

                AddTag(strMessage, "55", Me.Symbol, False)  ' Symbol

                AddTag(strMessage, "75", Me.TradeDate, True)  ' TradeDate


            ' NADEX asks by product and security type instead of symbol and adds
            ' SubscriptionRequestType; TradeDate is not sent.
            Case FIXUtil.FixMessageVersion.NADEX

                AddTag(strMessage, "320", Me.SecurityReqID, False)     ' SecurityReqID    

                AddTag(strMessage, "559", Me.SecurityRequestType, False)     ' SecurityRequestType    

                AddTag(strMessage, "460", Me.Product, True)
                AddTag(strMessage, "167", Me.SecurityType, True)
                AddTag(strMessage, "1482", Me.OptPayoutType, True)

                AddTag(strMessage, "263", Me.SubscriptionRequestType, False)

        End Select

        ' Characters outside ASCII become question marks in the output bytes.
        Return System.Text.Encoding.ASCII.GetBytes(strMessage.ToString)

    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

        ' A tag that the base accepts is never assigned to a field here.
        If MyBase.ParseTag(piTag, psValue) Then Return True

        Select Case piTag

            Case 320 : Me.SecurityReqID = psValue

            Case 559 : Me.SecurityRequestType = psValue

            Case 55 : Me.Symbol = psValue

            Case 460 : Me.Product = psValue
            Case 167 : Me.SecurityType = psValue

            Case 1482 : Me.OptPayoutType = psValue

            Case 263 : Me.SubscriptionRequestType = psValue

            Case 75 : Me.TradeDate = psValue

            Case 461 : Me.CFICode = psValue

            ' Returns False for tags that neither this class nor the base recognizes.
            Case Else : Return False

        End Select
        Return True
    End Function

    ''' <summary>
    ''' Writes all ten fields as attributes on an element named after the message type, including
    ''' fields that no tag layout sends.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objXmlDoc As New Xml.XmlDocument
        Dim objNode As Xml.XmlNode = objXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        objXmlDoc.AppendChild(objNode)

        SaveBaseAttributes(objNode)

        XMLUtil.SaveAttribute(objNode, "SecurityReqID", Me.SecurityReqID)

        XMLUtil.SaveAttribute(objNode, "SecurityRequestType", Me.SecurityRequestType)

        XMLUtil.SaveAttribute(objNode, "Symbol", Me.Symbol)

        XMLUtil.SaveAttribute(objNode, "Product", Me.Product)

        XMLUtil.SaveAttribute(objNode, "SecurityType", Me.SecurityType)

        XMLUtil.SaveAttribute(objNode, "OptPayoutType", Me.OptPayoutType)

        XMLUtil.SaveAttribute(objNode, "SubscriptionRequestType", Me.SubscriptionRequestType)

        XMLUtil.SaveAttribute(objNode, "TradeDate", Me.TradeDate)

        XMLUtil.SaveAttribute(objNode, "SecurityListRequestType", Me.SecurityListRequestType)

        XMLUtil.SaveAttribute(objNode, "CFICode", Me.CFICode)

        Return objNode.OuterXml

    End Function

End Class
