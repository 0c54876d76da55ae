' Holds a market data cross request as string fields plus a repeating group of sides, and converts
' it to and from a tag/value byte message and to an XML element. The base class supplies the
' header, and InitMessageData resets the body fields. Body tags are written to bytes only for the
' Eurex EMDI versions listed. ParseTag, by contrast, accepts the body tags whatever the version,
' and the XML form always writes every field.
Imports System.Text

Public Class MsgFIXMarketDataCrossRequest
    Inherits MsgFIXBase

#Region " Properties "

    Public MarketSegmentID As String
    Public SecurityID As String
    Public SecurityIDSource As String
    Public OrderQty As String
    Public Price As String
    Public TransactTime As String
    Public RegulatoryText As String
    Public CrossRequestType As String

    ''' <summary>
    ''' Each entry carries one InputSource (979) and Side (54) pair. The list's count becomes the
    ''' 552 group count when the message is built.
    ''' </summary>
    Public Sides As GroupList(Of FIXSide)

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.FIXMarketDataCrossRequest, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXMarketDataCrossRequest, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Sets every field to an empty string and Sides to a fresh list, so building and parsing start
    ''' from empty values rather than Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()

        MarketSegmentID = ""
        SecurityID = ""
        SecurityIDSource = ""
        OrderQty = ""
        Price = ""
        TransactTime = ""
        RegulatoryText = ""
        CrossRequestType = ""
        Sides = New GroupList(Of FIXSide)
    End Sub

#End Region

#Region " Build Message "

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim liMsgBuilder As New StringBuilder

        'First add in the common header stuff...this sets up messageVersion
        liMsgBuilder.Append(MyBase.BaseBuildMessage())

        ' For any version not listed, no body tags are added and the message carries only what
        ' BaseBuildMessage produced.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
        Case FIXUtil.FixMessageVersion.EurexEMDI, FIXUtil.FixMessageVersion.EurexEMDI25, FIXUtil.FixMessageVersion.EurexEMDI40, _
             FIXUtil.FixMessageVersion.EurexEMDI50, FIXUtil.FixMessageVersion.EurexEMDI60, FIXUtil.FixMessageVersion.EurexEMDI61, _
             FIXUtil.FixMessageVersion.EurexEMDI70, FIXUtil.FixMessageVersion.EurexEMDI71, FIXUtil.FixMessageVersion.EurexEMDI80, _
             FIXUtil.FixMessageVersion.EurexEMDI81, FIXUtil.FixMessageVersion.EurexEMDI90, FIXUtil.FixMessageVersion.EurexEMDI91, _
             FIXUtil.FixMessageVersion.EurexEMDI100, FIXUtil.FixMessageVersion.EurexEMDI101, FIXUtil.FixMessageVersion.EurexEMDI110, _
             FIXUtil.FixMessageVersion.EurexEMDI111, FIXUtil.FixMessageVersion.EurexEMDI120, FIXUtil.FixMessageVersion.EurexEMDI121, _
             FIXUtil.FixMessageVersion.EurexEMDI130, FIXUtil.FixMessageVersion.EurexEMDI131, FIXUtil.FixMessageVersion.EurexEMDI140
            AddTag(liMsgBuilder, "1300", MarketSegmentID, False)
            AddTag(liMsgBuilder, "48", SecurityID, False)
            AddTag(liMsgBuilder, "22", SecurityIDSource, True)
            AddTag(liMsgBuilder, "28771", CrossRequestType, True)
            AddTag(liMsgBuilder, "38", OrderQty, False)
            AddTag(liMsgBuilder, "44", Price, True)
            AddTag(liMsgBuilder, "60", TransactTime, True)
            AddTag(liMsgBuilder, "25015", RegulatoryText, True)

            ' The group is written only when at least one side exists. For example, two sides give
            ' 552=2, then 979 and 54 for the first side, then 979 and 54 for the second, in list
            ' order.
            If Sides.Count > 0 Then
                AddTag(liMsgBuilder, "552", CStr(Sides.Count), False)
                For Each loQuoteRequestEntry As FIXSide In Sides
                    AddTag(liMsgBuilder, "979", loQuoteRequestEntry.InputSource, False)
                    AddTag(liMsgBuilder, "54", loQuoteRequestEntry.Side, False)
                Next
            End If
        End Select

        ' ASCII encoding turns any non-ASCII character in a field into a question mark.
        Return System.Text.ASCIIEncoding.ASCII.GetBytes(liMsgBuilder.ToString())
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' Header and common tags go to the base class first. Only tags it does not claim reach the
        ' body cases below.
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        Select Case piTag
        'General Information
        Case 1300 : MarketSegmentID = psValue
        Case 48 : SecurityID = psValue
        Case 22 : SecurityIDSource = psValue
        Case 38 : OrderQty = psValue
        Case 44 : Price = psValue
        Case 60 : TransactTime = psValue
        Case 25015 : RegulatoryText = psValue
        Case 28771 : CrossRequestType = psValue

            'Sides
        Case 979 : Sides.GetActive(piTag).InputSource = psValue
        Case 54 : Sides.GetActive(piTag).Side = psValue

        ' Returning False tells the caller this tag was not recognised by the base or by this
        ' message.
        Case Else : Return False
        End Select

        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim lxml As New Xml.XmlDocument
        Dim lXMLMsgType As Xml.XmlNode = lxml.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
        lxml.AppendChild(lXMLMsgType)

        SaveBaseAttributes(lXMLMsgType)

        XMLUtil.SaveAttribute(lXMLMsgType, "MarketSegmentID", MarketSegmentID, False)
        XMLUtil.SaveAttribute(lXMLMsgType, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(lXMLMsgType, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(lXMLMsgType, "OrderQty", OrderQty, False)
        XMLUtil.SaveAttribute(lXMLMsgType, "Price", Price, False)
        XMLUtil.SaveAttribute(lXMLMsgType, "TransactTime", TransactTime, False)
        XMLUtil.SaveAttribute(lXMLMsgType, "RegulatoryText", RegulatoryText, False)
        XMLUtil.SaveAttribute(lXMLMsgType, "CrossRequestType", CrossRequestType, False)

        ' Each side appends its own XML under the message element, so sides keep their list order.
        For Each loRequestEntry As FIXSide In Sides
            loRequestEntry.AddMessageXML(lXMLMsgType)
        Next

        ' Returns only the message element's markup, not an XML declaration.
        Return lXMLMsgType.OuterXml()
    End Function

#End Region

End Class
