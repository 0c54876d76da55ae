' Holds one auction type rule with its closed-book and market-imbalance indicators, and appends it
' as an AuctionTypeRule element, with one attribute per field, under the node passed to
' AddMessageXML.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Xml

Public Class FIXAuctionTypeRule
    Public AuctionType As String = ""
    Public ClosedBookIndicator As String = ""
    Public MarketImbalanceIndicator As String = ""

    Public Sub AddMessageXML(poRoot As XmlNode)
        Dim oGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "AuctionTypeRule", "")
        poRoot.AppendChild(oGroup)

        XMLUtil.SaveAttribute(oGroup, "AuctionType", AuctionType)
        XMLUtil.SaveAttribute(oGroup, "ClosedBookIndicator", ClosedBookIndicator)
        XMLUtil.SaveAttribute(oGroup, "MarketImbalanceIndicator", MarketImbalanceIndicator)
    End Sub
End Class
