''' <summary>
''' Carries a market data report's count, event, transaction time, segment and instrument totals,
''' and market identifier, and moves them between a tag stream, parsed tags and XML. Two families of
''' message versions use different tag numbers for the same fields. BuildMessageBytes picks the
''' family from MessageVersion. ParseTag accepts the tag numbers of both families and maps each pair
''' onto one field, so a report decoded under one family can be rebuilt under the other.
''' InitMessageData starts every local field as an empty string.
''' </summary>
Public Class MsgFIXMarketDataReport
    Inherits MsgFIXBase
    Public MDCount As String
    Public MDReportEvent As String
    Public TransactTime As String
    Public TotNoMarketSegments As String
    Public TotNoInstruments As String
    Public MarketID As String

    Public Sub New()
        MyBase.New(MessageType.FIXMarketDataReport, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXMarketDataReport, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears only the fields declared in this class, after the base reset. LastMsgSeqNumProcessed
    ''' is written by this class but not declared here, so it is not cleared in this method.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        MDCount = ""
        MDReportEvent = ""
        TransactTime = ""
        TotNoMarketSegments = ""
        TotNoInstruments = ""
        MarketID = ""
    End Sub

    ''' <summary>
    ''' Versions outside both case lists produce only the base header text. A new version value must
    ''' be added to the list whose tag numbers it uses; otherwise its reports carry none of the
    ''' fields below the header.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sMessage As New System.Text.StringBuilder
        sMessage.Append(BaseBuildMessage)

        Select Case MessageVersion
            Case FIXUtil.FixMessageVersion.EurexEDS,
                FIXUtil.FixMessageVersion.EurexEMDI,
                FIXUtil.FixMessageVersion.EurexRDI,
                FIXUtil.FixMessageVersion.EurexRDI25,
                FIXUtil.FixMessageVersion.EurexEMDI25,
                FIXUtil.FixMessageVersion.EurexEMDI40,
                FIXUtil.FixMessageVersion.EurexEMDI50,
                FIXUtil.FixMessageVersion.EurexEDS50,
                FIXUtil.FixMessageVersion.EurexEMDI60,
                FIXUtil.FixMessageVersion.EurexEDS60,
                FIXUtil.FixMessageVersion.EurexEMDI61,
                FIXUtil.FixMessageVersion.EurexEDS61,
                FIXUtil.FixMessageVersion.EurexEMDI70,
                FIXUtil.FixMessageVersion.EurexEDS70,
                FIXUtil.FixMessageVersion.EurexEMDI71,
                FIXUtil.FixMessageVersion.EurexEDS71,
                FIXUtil.FixMessageVersion.EurexEMDI80,
                FIXUtil.FixMessageVersion.EurexEDS80,
                FIXUtil.FixMessageVersion.EurexEMDI81,
                FIXUtil.FixMessageVersion.EurexEDS81,
                FIXUtil.FixMessageVersion.EurexEMDI90,
                FIXUtil.FixMessageVersion.EurexEDS90,
                FIXUtil.FixMessageVersion.EurexEMDI91,
                FIXUtil.FixMessageVersion.EurexEDS91,
                FIXUtil.FixMessageVersion.EurexEMDI100,
                FIXUtil.FixMessageVersion.EurexEDS100,
                FIXUtil.FixMessageVersion.EurexEMDI101,
                FIXUtil.FixMessageVersion.EurexEDS101,
                FIXUtil.FixMessageVersion.EurexEMDI110,
                FIXUtil.FixMessageVersion.EurexEDS110,
                FIXUtil.FixMessageVersion.EurexEMDI111,
                FIXUtil.FixMessageVersion.EurexEDS111,
                FIXUtil.FixMessageVersion.EurexEMDI120,
                FIXUtil.FixMessageVersion.EurexEDS120,
                FIXUtil.FixMessageVersion.EurexEMDI121,
                FIXUtil.FixMessageVersion.EurexEDS121,
                FIXUtil.FixMessageVersion.EurexEMDI130,
                FIXUtil.FixMessageVersion.EurexEDS130,
                FIXUtil.FixMessageVersion.EurexEMDI131,
                FIXUtil.FixMessageVersion.EurexEDS131,
                FIXUtil.FixMessageVersion.EurexEMDI140,
                FIXUtil.FixMessageVersion.EurexEDS140
                ' First family: six tags and no MarketID, even when MarketID was parsed. For
                ' example, an MDCount of "3" goes out under 5468 here but under 2536 in the other
                ' family.
                AddTag(sMessage, "5468", MDCount)
                AddTag(sMessage, "369", LastMsgSeqNumProcessed)
                AddTag(sMessage, "28827", MDReportEvent)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "28825", TotNoMarketSegments)
                AddTag(sMessage, "28826", TotNoInstruments)

            Case FIXUtil.FixMessageVersion.EurexRDI40,
                FIXUtil.FixMessageVersion.EurexRDI50,
                FIXUtil.FixMessageVersion.EurexRDI60,
                FIXUtil.FixMessageVersion.EurexRDI61,
                FIXUtil.FixMessageVersion.EurexRDI70,
                FIXUtil.FixMessageVersion.EurexRDI71,
                FIXUtil.FixMessageVersion.EurexRDI80,
                FIXUtil.FixMessageVersion.EurexRDI81,
                FIXUtil.FixMessageVersion.EurexRDI90,
                FIXUtil.FixMessageVersion.EurexRDI91,
                FIXUtil.FixMessageVersion.EurexRDI100,
                FIXUtil.FixMessageVersion.EurexRDI101,
                FIXUtil.FixMessageVersion.EurexRDI110,
                FIXUtil.FixMessageVersion.EurexRDI111,
                FIXUtil.FixMessageVersion.EurexRDI120,
                FIXUtil.FixMessageVersion.EurexRDI121,
                FIXUtil.FixMessageVersion.EurexRDI130,
                FIXUtil.FixMessageVersion.EurexRDI131,
                FIXUtil.FixMessageVersion.EurexRDI140
                ' Second family: the same values under different tag numbers, plus MarketID.
                ' MarketID is placed second, ahead of the sequence number, so the order is not the
                ' same as the first family's.
                AddTag(sMessage, "2536", MDCount)
                AddTag(sMessage, "1301", MarketID)
                AddTag(sMessage, "369", LastMsgSeqNumProcessed)
                AddTag(sMessage, "2535", MDReportEvent)
                AddTag(sMessage, "60", TransactTime)
                AddTag(sMessage, "2537", TotNoMarketSegments)
                AddTag(sMessage, "2538", TotNoInstruments)

        End Select

        Return System.Text.Encoding.ASCII.GetBytes(sMessage.ToString)
    End Function

    ''' <summary>
    ''' Base tags are tried first. Each multi-value case pairs one tag from each family, so the
    ''' stored field is the same whichever family sent it. For example, 2535 and 28827 both fill
    ''' MDReportEvent. Tag 28826 has its own case but fills TotNoInstruments just as 2538 does. Tag
    ''' 369 fills LastMsgSeqNumProcessed, which is not declared in this class. Any other tag returns
    ''' False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        Select Case piTag
            Case 2536, 5468
                MDCount = psValue
            Case 369
                LastMsgSeqNumProcessed = psValue
            Case 28827, 2535
                MDReportEvent = psValue
            Case 60
                TransactTime = psValue
            Case 2537, 28825
                TotNoMarketSegments = psValue
            Case 2538
                TotNoInstruments = psValue
            Case 1301
                MarketID = psValue
            Case 28826
                TotNoInstruments = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Adds the six local fields as attributes after the base attributes. This method writes no
    ''' attribute for LastMsgSeqNumProcessed.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXML As New System.Xml.XmlDocument, oNode As System.Xml.XmlNode

        oNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXML.AppendChild(oNode)

        SaveBaseAttributes(oNode)
        XMLUtil.SaveAttribute(oNode, "MDCount", MDCount, False)
        XMLUtil.SaveAttribute(oNode, "MDReportEvent", MDReportEvent, False)
        XMLUtil.SaveAttribute(oNode, "TransactTime", TransactTime, False)
        XMLUtil.SaveAttribute(oNode, "TotNoMarketSegments", TotNoMarketSegments, False)
        XMLUtil.SaveAttribute(oNode, "TotNoInstruments", TotNoInstruments, False)
        XMLUtil.SaveAttribute(oNode, "MarketID", MarketID, False)

        Return oNode.OuterXml
    End Function
End Class
