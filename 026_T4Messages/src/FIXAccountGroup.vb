' Holds an account group's identity, split-ratio settings and group margin figures as strings, and
' serializes them through AddMessageXML as attributes of one AccountGroup element appended under
' the caller's node.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Xml

Public Class FIXAccountGroup
    Public GroupID As String = ""
    Public GroupName As String = ""
    Public IsSplitRatio As String = ""
    Public AccountSplitRatioPercent As String = ""
    Public AccountSplitRatioBalance As String = ""
    Public GroupInitialMargin As String = ""
    Public GroupMaintenanceMargin As String = ""
    Public GroupInitialMarginNominal As String = ""
    Public GroupMaintenanceMarginNominal As String = ""
    Public GroupInitialMarginIncludingOrders As String = ""
    Public GroupMaintenanceMarginIncludingOrders As String = ""

    ''' <summary>
    ''' The parent must be owned by a document, since the child is created from its OwnerDocument;
    ''' each call adds another AccountGroup element.
    ''' </summary>
    Public Sub AddMessageXML(poRoot As XmlNode)
        Dim oGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "AccountGroup", "")
        poRoot.AppendChild(oGroup)

        ' These calls use the three-argument form of SaveAttribute, unlike FIXAccount, which
        ' passes an extra False. The margin fields come in initial and maintenance pairs: first
        ' plain, then Nominal, then IncludingOrders.
        XMLUtil.SaveAttribute(oGroup, "GroupID", GroupID)
        XMLUtil.SaveAttribute(oGroup, "GroupName", GroupName)
        XMLUtil.SaveAttribute(oGroup, "IsSplitRatio", IsSplitRatio)
        XMLUtil.SaveAttribute(oGroup, "AccountSplitRatioPercent", AccountSplitRatioPercent)
        XMLUtil.SaveAttribute(oGroup, "AccountSplitRatioBalance", AccountSplitRatioBalance)
        XMLUtil.SaveAttribute(oGroup, "GroupInitialMargin", GroupInitialMargin)
        XMLUtil.SaveAttribute(oGroup, "GroupMaintenanceMargin", GroupMaintenanceMargin)
        XMLUtil.SaveAttribute(oGroup, "GroupInitialMarginNominal", GroupInitialMarginNominal)
        XMLUtil.SaveAttribute(oGroup, "GroupMaintenanceMarginNominal", GroupMaintenanceMarginNominal)
        XMLUtil.SaveAttribute(oGroup, "GroupInitialMarginIncludingOrders", GroupInitialMarginIncludingOrders)
        XMLUtil.SaveAttribute(oGroup, "GroupMaintenanceMarginIncludingOrders", GroupMaintenanceMarginIncludingOrders)
    End Sub
End Class
