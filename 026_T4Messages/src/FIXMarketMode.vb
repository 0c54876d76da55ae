' Pairs a time with a market mode value and writes both as attributes of a MarketMode element
' added under the supplied node.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Xml

Public Class FIXMarketMode
    Public Time As String = ""
    Public MarketMode As String = ""

#Region "Message XML"

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)
        Dim oGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "MarketMode", "")
        poRoot.AppendChild(oGroup)

        XMLUtil.SaveAttribute(oGroup, "Time", Time)
        XMLUtil.SaveAttribute(oGroup, "MarketMode", MarketMode)
    End Sub

#End Region

End Class
