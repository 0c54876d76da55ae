' Models a security definition request that is written and read as FIX tag/value text and can also
' be dumped as XML. BuildMessageBytes starts from the base header and then picks a tag layout from
' MessageVersion. Each layout writes its own scalar fields and, for most versions, a leg group
' counted by tag 555. ParseTag runs the other way: the base class sees each tag first, and only
' tags it declines are mapped onto these fields or onto the leg that Legs.GetActive returns.
' InitMessageData resets all state, and BuildMessageXML renders the same fields as attributes plus
' one XML call per leg.
Imports System
Imports System.Xml
Imports System.Text

Public Class MsgFIXSecurityDefinitionRequest
    Inherits MsgFIXBase


    ''' <summary>
    ''' Every scalar field holds the raw tag value as a string with no parsing or validation here,
    ''' and InitMessageData sets each one to an empty string.
    ''' </summary>
    Public SecurityReqID As String
    Public SecurityRequestType As String
    Public SecurityType As String
    Public Symbol As String
    Public SubscriptionRequestType As String
    Public SecurityID As String
    Public IDSource As String
    Public MaturityMonthYear As String
    Public MaturityDay As String
    Public PutOrCall As String
    Public StrikePrice As String
    Public SecurityDesc As String
    Public TradingSessionID As String

    ' CME
    Public SecuritySubType As String

    ' LiffeUTP
    Public PriceType As String
    Public StrikePriceType As String

    ' CME
    Public SecurityExchange As String
    ''' <summary>
    ''' These three are set only from tags 1300, 1227 and 25015 in ParseTag and are carried into the
    ''' XML output.
    ''' </summary>
    Public MarketSegmentID As String
    Public ProductComplex As String
    Public RegulatoryText As String
    ''' <summary>
    ''' Parsed from tags 1028 and 5149 and written only in one version's layout, where they come
    ''' right after the base header.
    ''' </summary>
    Public ManualOrderIndicator As String
    Public Memo As String

    ' Legs
    Public Legs As MsgFIXRoot.GroupList(Of FIXLeg)


    ''' --------------------------------------------------------------------
    Public Sub New()
        ' Fixes the message type and the Misc category; no version or payload is supplied.
        MyBase.New(MessageType.FIXSecurityDefinitionRequest, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        ' Uses the same type and category as the default constructor, plus a version number and
        ' raw message bytes handed to the base class.
        MyBase.New(MessageType.FIXSecurityDefinitionRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub


    ''' --------------------------------------------------------------------
    Protected Overrides Sub InitMessageData()
        ' Base fields are reset before this class's own, so a reinitialised message carries no
        ' stale values from either level.
        MyBase.BaseInitMessageData()

        SecurityReqID = ""
        SecurityRequestType = ""
        SecurityType = ""
        Symbol = ""
        SubscriptionRequestType = ""
        SecurityID = ""
        IDSource = ""
        MaturityMonthYear = ""
        MaturityDay = ""
        PutOrCall = ""
        StrikePrice = ""
        SecurityDesc = ""
        TradingSessionID = ""

        ' CME
        SecuritySubType = ""

        ' LiffeUTP
        PriceType = ""
        StrikePriceType = ""

        ' CME
        SecurityExchange = ""
        MarketSegmentID = ""
        ProductComplex = ""
        RegulatoryText = ""

        ManualOrderIndicator = ""
        Memo = ""
        ' A new list replaces the old one rather than clearing it, so any reference to the
        ' previous list keeps its legs.
        Legs = New MsgFIXRoot.GroupList(Of FIXLeg)()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsb As StringBuilder = New StringBuilder

        ' Output is the base header text followed by the version-specific tags, converted to bytes
        ' as one string at the end.
        lsb.Append(Me.BaseBuildMessage())

        ' *** NOTE, if the tag is a duplicate, create a bool variable andonly send it once!!! ***
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)

            ' Each case has its own tag set and order. A MessageVersion that matches no case adds
            ' nothing, leaving only the base output. Some AddTag calls carry a trailing True and
            ' others do not; what that changes is decided inside AddTag.
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(lsb, "320", SecurityReqID)
                AddTag(lsb, "321", SecurityRequestType)
                AddTag(lsb, "48", SecurityID)
                AddTag(lsb, "167", SecurityType)

                ' The group count comes from Legs.Count, followed by one block of leg tags per leg
                ' in list order. For example, two legs give AddTag 555 with 2, then tags 600
                ' through 1017 for the first leg and again for the second.
                AddTag(lsb, "555", Legs.Count)
                For Each lf As FIXLeg In Legs
                    AddTag(lsb, "600", lf.LegSymbol)
                    AddTag(lsb, "609", lf.LegSecurityType, True)
                    AddTag(lsb, "611", lf.LegMaturityDate, True)
                    AddTag(lsb, "607", lf.LegProduct, True)
                    AddTag(lsb, "624", lf.LegSide)
                    AddTag(lsb, "612", lf.LegStrikePrice, True)
                    AddTag(lsb, "623", lf.LegRatioQty)
                    AddTag(lsb, "566", lf.LegPrice, True)
                    AddTag(lsb, "1017", lf.LegOptionDelta, True)
                Next

            ' This layout writes only four scalar tags and no leg group.
            Case FIXUtil.FixMessageVersion.NADEX

                AddTag(lsb, "320", SecurityReqID)
                AddTag(lsb, "321", SecurityRequestType)
                AddTag(lsb, "55", Symbol)
                AddTag(lsb, "263", SubscriptionRequestType)

            ' SubscriptionRequestType goes out under 9463 here, not 263, and ParseTag maps both
            ' tags back to the same field.
            Case FIXUtil.FixMessageVersion.CBOE

                AddTag(lsb, "320", SecurityReqID)
                AddTag(lsb, "321", SecurityRequestType)
                AddTag(lsb, "55", Symbol, True)
                AddTag(lsb, "48", SecurityID, True)
                AddTag(lsb, "22", IDSource, True)
                AddTag(lsb, "167", SecurityType, True)
                AddTag(lsb, "200", MaturityMonthYear, True)
                AddTag(lsb, "205", MaturityDay, True)
                AddTag(lsb, "201", PutOrCall, True)
                AddTag(lsb, "202", StrikePrice, True)
                AddTag(lsb, "107", SecurityDesc, True)

                AddTag(lsb, "336", TradingSessionID)
                AddTag(lsb, "9463", SubscriptionRequestType, True)


            ' Security identification (22, 48, 167, 762) precedes the leg group, and each leg
            ' block starts with 603 and 602 rather than a symbol.
            Case FIXUtil.FixMessageVersion.LiffeUTP

                AddTag(lsb, "320", SecurityReqID)
                AddTag(lsb, "321", SecurityRequestType)
                AddTag(lsb, "22", IDSource)
                AddTag(lsb, "48", SecurityID)
                AddTag(lsb, "167", SecurityType)
                AddTag(lsb, "762", SecuritySubType)
                AddTag(lsb, "423", PriceType, True)
                AddTag(lsb, "8007", StrikePriceType, True)

                AddTag(lsb, "555", Legs.Count)
                For Each lf As FIXLeg In Legs
                    AddTag(lsb, "603", lf.LegSecurityIDSource)
                    AddTag(lsb, "602", lf.LegSecurityID)
                    AddTag(lsb, "623", lf.LegRatioQty)
                    AddTag(lsb, "609", lf.LegSecurityType, True)
                    AddTag(lsb, "1358", lf.LegPutOrCall, True)
                    AddTag(lsb, "566", lf.LegPrice, True)
                    AddTag(lsb, "612", lf.LegStrikePrice, True)
                    AddTag(lsb, "1303", lf.LegMaturityMonthYearFormat, True)
                    AddTag(lsb, "610", lf.LegMaturityMonthYear, True)
                    AddTag(lsb, "624", lf.LegSide)
                Next


            Case FIXUtil.FixMessageVersion.CME

                ' These come first
                AddTag(lsb, "1028", ManualOrderIndicator)
                ' Tags 1028 and 5149 are written only in this layout, ahead of the request ID.
                AddTag(lsb, "5149", Memo, True)

                AddTag(lsb, "320", SecurityReqID)
                AddTag(lsb, "321", SecurityRequestType)
                AddTag(lsb, "762", SecuritySubType, True)

                AddTag(lsb, "555", Legs.Count)
                For Each lf As FIXLeg In Legs
                    AddTag(lsb, "600", lf.LegSymbol)
                    AddTag(lsb, "602", lf.LegSecurityID, True)
                    AddTag(lsb, "603", lf.LegSecurityIDSource, True)
                    AddTag(lsb, "608", lf.LegCFICode, True)
                    AddTag(lsb, "620", lf.LegSecurityDesc)
                    AddTag(lsb, "623", lf.LegRatioQty, True)
                    AddTag(lsb, "624", lf.LegSide)
                    AddTag(lsb, "566", lf.LegPrice, True)
                    AddTag(lsb, "1017", lf.LegOptionDelta, True)
                Next

            ' Leg blocks here include LegLastTradingDate under tag 21092, which ParseTag routes
            ' back to the active leg.
            Case FIXUtil.FixMessageVersion.EuronextOptiq

                AddTag(lsb, "320", SecurityReqID)
                AddTag(lsb, "321", SecurityRequestType)

                AddTag(lsb, "48", SecurityID)
                AddTag(lsb, "22", IDSource)
                AddTag(lsb, "167", SecurityType)

                AddTag(lsb, "762", SecuritySubType, True)

                AddTag(lsb, "555", Legs.Count)
                For Each lf As FIXLeg In Legs
                    AddTag(lsb, "600", lf.LegSymbol)
                    AddTag(lsb, "602", lf.LegSecurityID)
                    AddTag(lsb, "603", lf.LegSecurityIDSource)
                    AddTag(lsb, "609", lf.LegSecurityType, True)
                    AddTag(lsb, "21092", lf.LegLastTradingDate, True)
                    AddTag(lsb, "612", lf.LegStrikePrice, True)
                    AddTag(lsb, "21091", lf.LegRatioQty)
                    AddTag(lsb, "624", lf.LegSide)
                    AddTag(lsb, "1358", lf.LegPutOrCall, True)
                    AddTag(lsb, "566", lf.LegPrice, True)
                Next

            Case FIXUtil.FixMessageVersion.T4

                AddTag(lsb, "320", SecurityReqID)
                AddTag(lsb, "321", SecurityRequestType)
                AddTag(lsb, "55", Symbol, True)
                AddTag(lsb, "167", SecurityType, True)
                AddTag(lsb, "200", MaturityMonthYear, True)
                AddTag(lsb, "205", MaturityDay, True)
                AddTag(lsb, "201", PutOrCall, True)
                AddTag(lsb, "202", StrikePrice, True)
                ' Tag 207 (SecurityExchange) is written only in this layout.
                AddTag(lsb, "207", SecurityExchange, True)
                AddTag(lsb, "48", SecurityID, True)
                AddTag(lsb, "107", SecurityDesc, True)
                AddTag(lsb, "762", SecuritySubType, True)

                ' Unlike the other leg-bearing layouts, this one omits tag 555 and all leg tags
                ' when Legs is empty, so zero legs produce no group at all.
                If (Legs.Count > 0) Then
                    AddTag(lsb, "555", Legs.Count)
                    For Each lf As FIXLeg In Legs
                        AddTag(lsb, "600", lf.LegSymbol)
                        AddTag(lsb, "602", lf.LegSecurityID, True)
                        AddTag(lsb, "620", lf.LegSecurityDesc)
                        AddTag(lsb, "623", lf.LegRatioQty, True)
                        AddTag(lsb, "624", lf.LegSide)
                        AddTag(lsb, "566", lf.LegPrice, True)
                        AddTag(lsb, "1017", lf.LegOptionDelta, True)
                    Next
                End If

            ' Minimal layout: request ID and type, then legs identified only by security ID, ratio
            ' and side.
            Case FIXUtil.FixMessageVersion.MIAX

                AddTag(lsb, "320", SecurityReqID)
                AddTag(lsb, "321", SecurityRequestType)

                AddTag(lsb, "555", Legs.Count)
                For Each lf As FIXLeg In Legs
                    AddTag(lsb, "602", lf.LegSecurityID)
                    AddTag(lsb, "623", lf.LegRatioQty)
                    AddTag(lsb, "624", lf.LegSide)
                Next


        End Select
        ' Encoding.ASCII replaces any character outside 0 to 127 with '?', so non-ASCII field text
        ' does not survive into the bytes.
        Return Encoding.ASCII.GetBytes(lsb.ToString)

    End Function

    ''' <summary>
    ''' Returns True when the tag was consumed, either by the base class or by a case below. False
    ''' tells the caller that the tag is unknown to this message.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' Base tags take priority, so a tag number the base class accepts never reaches these
        ' cases.
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        Else
            Select Case piTag
                Case 320
                    SecurityReqID = psValue
                    Return True

                Case 321
                    SecurityRequestType = psValue
                    Return True

                Case 167
                    SecurityType = psValue
                    Return True

                Case 55
                    Symbol = psValue
                    Return True

                Case 263
                    SubscriptionRequestType = psValue
                    Return True

                Case 48
                    SecurityID = psValue
                    Return True

                Case 22
                    IDSource = psValue
                    Return True

                Case 200
                    MaturityMonthYear = psValue
                    Return True

                Case 205
                    MaturityDay = psValue
                    Return True

                Case 201
                    PutOrCall = psValue
                    Return True

                Case 202
                    StrikePrice = psValue
                    Return True

                Case 107
                    SecurityDesc = psValue
                    Return True

                Case 336
                    TradingSessionID = psValue
                    Return True

                ' Both 263 and 9463 land in SubscriptionRequestType, so whichever arrives last
                ' wins.
                Case 9463
                    SubscriptionRequestType = psValue
                    Return True

                Case 762
                    SecuritySubType = psValue
                    Return True

                Case 423
                    PriceType = psValue
                    Return True

                Case 8007
                    StrikePriceType = psValue
                    Return True

                Case 207
                    SecurityExchange = psValue
                    Return True

                Case 603
                    ' Leg tags write to whichever leg Legs.GetActive returns for the tag number;
                    ' which leg that is depends on GetActive, not on any count read here.
                    Legs.GetActive(piTag).LegSecurityIDSource = psValue
                    Return True
                Case 602
                    Legs.GetActive(piTag).LegSecurityID = psValue
                    Return True
                Case 607
                    Legs.GetActive(piTag).LegProduct = psValue
                    Return True
                Case 611
                    Legs.GetActive(piTag).LegMaturityDate = psValue
                    Return True
                Case 623
                    Legs.GetActive(piTag).LegRatioQty = psValue
                    Return True
                Case 609
                    Legs.GetActive(piTag).LegSecurityType = psValue
                    Return True
                Case 1358
                    Legs.GetActive(piTag).LegPutOrCall = psValue
                    Return True
                Case 566
                    Legs.GetActive(piTag).LegPrice = psValue
                    Return True
                Case 612
                    Legs.GetActive(piTag).LegStrikePrice = psValue
                    Return True
                Case 1303
                    Legs.GetActive(piTag).LegMaturityMonthYearFormat = psValue
                    Return True
                Case 610
                    Legs.GetActive(piTag).LegMaturityMonthYear = psValue
                    Return True
                Case 624
                    Legs.GetActive(piTag).LegSide = psValue
                    Return True
                Case 600
                    Legs.GetActive(piTag).LegSymbol = psValue
                    Return True
                Case 608
                    Legs.GetActive(piTag).LegCFICode = psValue
                    Return True
                Case 620
                    Legs.GetActive(piTag).LegSecurityDesc = psValue
                    Return True
                Case 1017
                    Legs.GetActive(piTag).LegOptionDelta = psValue
                    Return True
                Case 21092
                    Legs.GetActive(piTag).LegLastTradingDate = psValue
                    Return True
                Case 1300
                    MarketSegmentID = psValue
                    Return True
                Case 1227
                    ProductComplex = psValue
                    Return True
                Case 25015
                    RegulatoryText = psValue
                    Return True
                Case 1028
                    ManualOrderIndicator = psValue
                    Return True
                Case 5149
                    Memo = psValue
                    Return True
                Case 555
                    ' Tag 555 is accepted but its value is discarded, because both builders take
                    ' the count from Legs.Count instead.
                    Return True
                Case Else
                    ' Unknown tags return False and leave every field unchanged.
                    Return False
            End Select
        End If
    End Function

    ''' <summary>
    ''' A root element named from MessageType holds the base attributes, then every scalar field as
    ''' an attribute, whichever version layout would send it.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim x As New XmlDocument
        Dim xb As XmlNode
        xb = x.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        x.AppendChild(xb)

        SaveBaseAttributes(xb)

        XMLUtil.SaveAttribute(xb, "SecurityReqID", SecurityReqID)
        XMLUtil.SaveAttribute(xb, "SecurityRequestType", SecurityRequestType)
        XMLUtil.SaveAttribute(xb, "SecurityType", SecurityType)
        XMLUtil.SaveAttribute(xb, "SecuritySubType", SecuritySubType)
        XMLUtil.SaveAttribute(xb, "Symbol", Symbol)
        XMLUtil.SaveAttribute(xb, "PriceType", PriceType)
        XMLUtil.SaveAttribute(xb, "SubscriptionRequestType", SubscriptionRequestType)
        XMLUtil.SaveAttribute(xb, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(xb, "IDSource", IDSource)
        XMLUtil.SaveAttribute(xb, "MaturityMonthYear", MaturityMonthYear)
        XMLUtil.SaveAttribute(xb, "MaturityDay", MaturityDay)
        XMLUtil.SaveAttribute(xb, "PutOrCall", PutOrCall)
        XMLUtil.SaveAttribute(xb, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(xb, "StrikePriceType", StrikePriceType)
        XMLUtil.SaveAttribute(xb, "SecurityDesc", SecurityDesc)
        XMLUtil.SaveAttribute(xb, "TradingSessionID", TradingSessionID)
        XMLUtil.SaveAttribute(xb, "SecurityExchange", SecurityExchange)
        XMLUtil.SaveAttribute(xb, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(xb, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(xb, "RegulatoryText", RegulatoryText)

        XMLUtil.SaveAttribute(xb, "ManualOrderIndicator", ManualOrderIndicator)
        XMLUtil.SaveAttribute(xb, "Memo", Memo)

        ' Legs
        For Each lf As FIXLeg In Legs
            ' Each leg writes its own XML onto the root in list order, and an empty list adds
            ' nothing.
            lf.AddMessageXML(xb)
        Next

        ' Only the root element's markup is returned, without an XML declaration.
        Return (xb.OuterXml)

    End Function

End Class
