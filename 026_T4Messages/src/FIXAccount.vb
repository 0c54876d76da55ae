' Carries one trading account's settings as plain strings and writes them out as XML. A caller
' fills the public fields, then passes a parent node to AddMessageXML, which appends one Account
' element under it and stores each field as an attribute of the same name. Every field starts as
' an empty string, so fields the caller never set are still passed to the attribute writer as
' empty text rather than Nothing. Unlike the sibling group classes, each attribute call here
' passes an explicit False as a fourth argument.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Xml

''' <summary>
''' One instance maps to one Account element; nothing here validates or converts the values, so
''' numeric, time and flag settings travel as whatever text the caller assigned.
''' </summary>
Public Class FIXAccount
    Public AccountID As String = ""
    Public AccountName As String = ""
    Public ActiveTimeStart As String = ""
    Public ActiveTimeStop As String = ""
    Public BlockExpiring As String = ""
    Public DayLossLimit As String = ""
    Public Deleted As String = ""
    Public DisplayName As String = ""
    Public EditMargin As String = ""
    Public EMail As String = ""
    Public Enabled As String = ""
    Public Firm As String = ""
    Public FirmID As String = ""
    Public LossLimit As String = ""
    Public LossLimitPC As String = ""
    Public MarginPC As String = ""
    Public MaxAccountPosition As String = ""
    Public MaxClipSize As String = ""
    Public MaxContractMargin As String = ""
    Public MaxPosition As String = ""
    Public MinBalance As String = ""
    Public Mode As String = ""
    Public OrderRouting As String = ""
    Public OvernightMarginPC As String = ""
    Public ParentFirmID As String = ""
    Public PLRollover As String = ""
    Public PositionRollover As String = ""
    Public PreTradeDisabled As String = ""
    Public RiskAlerts As String = ""
    Public StrategyMaxClipSize As String = ""
    Public StrategyMaxPosition As String = ""
    Public StrategyTotalPitTrades As String = ""
    Public TotalPitTrades As String = ""
    Public UsePLForMargin As String = ""
    Public WarningThresholdLossLimit As String = ""
    Public WarningThresholdMargin As String = ""
    Public WarningThresholdPL As String = ""
    Public WideMarket As String = ""
    Public Commission As String = ""
    Public CommType As String = ""

    ''' <summary>
    ''' The parent must be owned by a document, because the new element is created through
    ''' poRoot.OwnerDocument, which is Nothing when an XmlDocument itself is passed, so pass its
    ''' root element instead. Calling this twice appends two separate Account elements.
    ''' </summary>
    Public Sub AddMessageXML(poRoot As XmlNode)
        Dim oGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "Account", "")
        ' The element is attached to the parent before its attributes are filled; the result is
        ' the same either way, since the node is updated in place.
        poRoot.AppendChild(oGroup)

        ' Attributes are written in the order of these calls, which matches the field declaration
        ' order; the same False argument is passed for every field.
        XMLUtil.SaveAttribute(oGroup, "AccountID", AccountID, False)
        XMLUtil.SaveAttribute(oGroup, "AccountName", AccountName, False)
        XMLUtil.SaveAttribute(oGroup, "ActiveTimeStart", ActiveTimeStart, False)
        XMLUtil.SaveAttribute(oGroup, "ActiveTimeStop", ActiveTimeStop, False)
        XMLUtil.SaveAttribute(oGroup, "BlockExpiring", BlockExpiring, False)
        XMLUtil.SaveAttribute(oGroup, "DayLossLimit", DayLossLimit, False)
        XMLUtil.SaveAttribute(oGroup, "Deleted", Deleted, False)
        XMLUtil.SaveAttribute(oGroup, "DisplayName", DisplayName, False)
        XMLUtil.SaveAttribute(oGroup, "EditMargin", EditMargin, False)
        XMLUtil.SaveAttribute(oGroup, "EMail", EMail, False)
        XMLUtil.SaveAttribute(oGroup, "Enabled", Enabled, False)
        XMLUtil.SaveAttribute(oGroup, "Firm", Firm, False)
        XMLUtil.SaveAttribute(oGroup, "FirmID", FirmID, False)
        XMLUtil.SaveAttribute(oGroup, "LossLimit", LossLimit, False)
        XMLUtil.SaveAttribute(oGroup, "LossLimitPC", LossLimitPC, False)
        XMLUtil.SaveAttribute(oGroup, "MarginPC", MarginPC, False)
        XMLUtil.SaveAttribute(oGroup, "MaxAccountPosition", MaxAccountPosition, False)
        XMLUtil.SaveAttribute(oGroup, "MaxClipSize", MaxClipSize, False)
        XMLUtil.SaveAttribute(oGroup, "MaxContractMargin", MaxContractMargin, False)
        XMLUtil.SaveAttribute(oGroup, "MaxPosition", MaxPosition, False)
        XMLUtil.SaveAttribute(oGroup, "MinBalance", MinBalance, False)
        XMLUtil.SaveAttribute(oGroup, "Mode", Mode, False)
        XMLUtil.SaveAttribute(oGroup, "OrderRouting", OrderRouting, False)
        XMLUtil.SaveAttribute(oGroup, "OvernightMarginPC", OvernightMarginPC, False)
        XMLUtil.SaveAttribute(oGroup, "ParentFirmID", ParentFirmID, False)
        XMLUtil.SaveAttribute(oGroup, "PLRollover", PLRollover, False)
        XMLUtil.SaveAttribute(oGroup, "PositionRollover", PositionRollover, False)
        XMLUtil.SaveAttribute(oGroup, "PreTradeDisabled", PreTradeDisabled, False)
        XMLUtil.SaveAttribute(oGroup, "RiskAlerts", RiskAlerts, False)
        XMLUtil.SaveAttribute(oGroup, "StrategyMaxClipSize", StrategyMaxClipSize, False)
        XMLUtil.SaveAttribute(oGroup, "StrategyMaxPosition", StrategyMaxPosition, False)
        XMLUtil.SaveAttribute(oGroup, "StrategyTotalPitTrades", StrategyTotalPitTrades, False)
        XMLUtil.SaveAttribute(oGroup, "TotalPitTrades", TotalPitTrades, False)
        XMLUtil.SaveAttribute(oGroup, "UsePLForMargin", UsePLForMargin, False)
        XMLUtil.SaveAttribute(oGroup, "WarningThresholdLossLimit", WarningThresholdLossLimit, False)
        XMLUtil.SaveAttribute(oGroup, "WarningThresholdMargin", WarningThresholdMargin, False)
        XMLUtil.SaveAttribute(oGroup, "WarningThresholdPL", WarningThresholdPL, False)
        XMLUtil.SaveAttribute(oGroup, "WideMarket", WideMarket, False)
        ' Commission and CommType come last, after the alphabetical run of the other settings.
        XMLUtil.SaveAttribute(oGroup, "Commission", Commission, False)
        XMLUtil.SaveAttribute(oGroup, "CommType", CommType, False)
    End Sub
End Class
