' Represents one market segment as six string fields plus two rule lists, and writes it as a
' MarketSegment element under a given XML node. AddMessageXML writes the attributes first. It then
' appends each price range rule, then each quote size rule, as child elements by calling their own
' AddMessageXML with the new element as root.
Imports System.Xml

Public Class FIXMarketSegment
    Public MarketSegmentID, ImpliedMarketIndicator, MultilegModel, PriceType, PostTradeAnonymity, SettlBusinessDays     As String

    ''' <summary>
    ''' Both rule lists are created with the object, so they can be enumerated without null checks.
    ''' </summary>
    Public PriceRangeRules As New MsgFIXRoot.GroupList(Of FIXPriceRangeRule)
    Public QuoteSizeRules As New MsgFIXRoot.GroupList(Of FIXQuoteSizeRule)

    Public Sub New()
        MarketSegmentID = ""
        ImpliedMarketIndicator = ""
        MultilegModel = ""
        PriceType = ""
        PostTradeAnonymity = ""
        SettlBusinessDays = ""
    End Sub

    Public Sub AddMessageXML(ByVal poRoot As XmlNode)
        Dim loGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "MarketSegment", "")
        poRoot.AppendChild(loGroup)
        SaveAttribute(loGroup, "MarketSegmentID", MarketSegmentID)
        ' ImpliedMarketIndicator and MultilegModel pass False as SaveAttribute's third argument.
        ' The other four fields use the two-argument form.
        SaveAttribute(loGroup, "ImpliedMarketIndicator", ImpliedMarketIndicator, False)
        SaveAttribute(loGroup, "MultilegModel", MultilegModel, False)
        SaveAttribute(loGroup, "PriceType", PriceType)
        SaveAttribute(loGroup, "PostTradeAnonymity", PostTradeAnonymity)
        SaveAttribute(loGroup, "SettlBusinessDays", SettlBusinessDays)
        For Each RangeItem In PriceRangeRules
            RangeItem.AddMessageXML(loGroup)
        Next
        For Each QuoteItem In QuoteSizeRules
            QuoteItem.AddMessageXML(loGroup)
        Next
    End Sub
End Class
