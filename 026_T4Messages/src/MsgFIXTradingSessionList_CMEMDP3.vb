' Models a trading session list message: optional product complex, market segment and security
' group, followed by a repeating group of trade dates, each holding its own repeating group of
' trading sessions. BuildMessageBytes flattens this tree into tag/value text by writing each
' group's count before its entries. ParseTag rebuilds it tag by tag through GroupList.GetActive.
' BuildMessageXML writes it as nested Date and TradingSession elements. Dates is created only in
' InitMessageData, so that must have run before any of these methods touches the list.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Xml
Imports System.Text

Public Class MsgFIXTradingSessionList_CMEMDP3
    Inherits MsgFIXBase_CMEMDP3
    Public ProductComplex As String = ""
    Public MarketSegmentID As String = ""
    Public SecurityGroup As String = ""
    Public Dates As MsgFIXRoot.GroupList(Of [Date])

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXTradingSessionList_CMEMDP3, T4.Messages.MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXTradingSessionList_CMEMDP3, T4.Messages.MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Replacing Dates with a new list discards any dates held from an earlier message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        Dates = New GroupList(Of [Date])
        ProductComplex = ""
        MarketSegmentID = ""
        SecurityGroup = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim os As New StringBuilder
        os.Append(BaseBuildMessage())

        AddTag(os, "1227", ProductComplex, False)   'Optional '1227
        AddTag(os, "1300", MarketSegmentID, False)  'Optional '1300
        AddTag(os, "1151", SecurityGroup, False)    'Optional '1151

        ' Counts come from the live lists, so they match the entries written. For two dates, the
        ' first with one session, the output runs 580=2, 75, 386=1, 336, 625, 341, then 75 and 386
        ' for the second date, followed by its sessions.
        AddTag(os, "580", CStr(Me.Dates.Count), False)    'Required   '580
        For Each oDate As MsgFIXTradingSessionList_CMEMDP3.[Date] In Dates
            AddTag(os, "75", oDate.TradeDate, False) 'Required   '75
            AddTag(os, "386", CStr(oDate.TradingSessions.Count), False) 'Required   '386
            For Each oSession As TradingSession In oDate.TradingSessions
                AddTag(os, "336", oSession.TradingSessionID, False)     'Required   '336
                AddTag(os, "625", oSession.TradingSessionSubID, False)    'Required   '625
                AddTag(os, "341", oSession.TradSesStartTime, False)    'Optional   '341
            Next oSession
        Next oDate


        Return System.Text.Encoding.ASCII.GetBytes(os.ToString())
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' Base tags are tried first, so a tag the base type recognizes is never stored in this
        ' message's fields.
        If MyBase.ParseTag(piTag, psValue) = True Then
            Return True
        Else
            Select Case piTag
                Case 1227 : ProductComplex = psValue
                Case 1300 : MarketSegmentID = psValue
                Case 1151 : SecurityGroup = psValue
                ' The count tags set LastGroupTag, but their values are discarded; on output the
                ' counts are recomputed from the lists.
                Case 580
                    LastGroupTag = piTag
                ' Date-level tags reach the current Date through Dates.GetActive, and
                ' session-level tags go one step deeper through that Date's
                ' TradingSessions.GetActive.
                Case 75 : Dates.GetActive(piTag).TradeDate = psValue
                Case 386
                    LastGroupTag = piTag
                    Dates.GetActive(piTag)
                Case 336 : Dates.GetActive(piTag).TradingSessions.GetActive(piTag).TradingSessionID = psValue
                Case 625 : Dates.GetActive(piTag).TradingSessions.GetActive(piTag).TradingSessionSubID = psValue
                Case 341 : Dates.GetActive(piTag).TradingSessions.GetActive(piTag).TradSesStartTime = psValue

                Case Else
                    Return False
            End Select
        End If
        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim od As New XmlDocument
        Dim oroot As XmlNode = od.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        od.AppendChild(oroot)
        Me.SaveBaseAttributes(oroot)
        XMLUtil.SaveAttribute(oroot, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(oroot, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(oroot, "SecurityGroup", SecurityGroup)
        ' No count attributes are written to the XML; the nesting of Date and TradingSession
        ' elements carries the group structure.
        For Each oDate As MsgFIXTradingSessionList_CMEMDP3.[Date] In Dates
            oDate.AddMessageXML(oroot)
        Next oDate
        Return oroot.OuterXml
    End Function

#Region " Support Classes "

    ''' <summary>
    ''' One entry of the date group: the trade date as text, plus that date's sessions.
    ''' </summary>
    Public Class [Date]
        Public TradeDate As String = ""                             'Required '75
        Public TradingSessions As MsgFIXRoot.GroupList(Of TradingSession) ' Required '386

        Public Sub New()
            MyBase.New()
            TradingSessions = New MsgFIXRoot.GroupList(Of TradingSession)
        End Sub

        Public Sub AddMessageXML(ByVal poNode As XmlNode)

            Dim onode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Date", "")
            poNode.AppendChild(onode)
            XMLUtil.SaveAttribute(onode, "TradeDate", TradeDate)
            For Each oSession As TradingSession In TradingSessions
                oSession.AddMessageXML(onode)
            Next oSession
        End Sub
    End Class

    Public Class TradingSession
        Public TradingSessionID As String 'Required '336
        Public TradingSessionSubID As String = ""  'Required '625
        Public TradSesStartTime As String = ""  'optional '341

        ''' <summary>
        ''' TradingSessionID has no initializer, so this constructor is what keeps it from being
        ''' Nothing; the other two are reset to the empty value they already hold.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            TradingSessionID = ""
            TradingSessionSubID = ""
            TradSesStartTime = ""
        End Sub

        Public Sub AddMessageXML(ByVal poNode As XmlNode)
            Dim onode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "TradingSession", "")
            poNode.AppendChild(onode)
            XMLUtil.SaveAttribute(onode, "TradingSessionID", TradingSessionID)
            XMLUtil.SaveAttribute(onode, "TradingSessionSubID", TradingSessionSubID)
            XMLUtil.SaveAttribute(onode, "TradSesStartTime", TradSesStartTime)
        End Sub
    End Class

#End Region

End Class
