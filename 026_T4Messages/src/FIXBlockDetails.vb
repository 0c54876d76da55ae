' Holds the block type, trade type and minimum quantity for one kind of block trade, and renders
' them as a BlockDetails element appended to a given node.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Xml

'Contains settings for different block trade types
Public Class FIXBlockDetails
    Public BlockDetailsBlockType As String = ""
    Public BlockDetailsTradeType As String = ""
    Public BlockDetailsMinQty As String = ""

    ''' <summary>
    ''' Attribute names keep the BlockDetails prefix of the field names.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poNode As System.Xml.XmlNode)
        Dim oGroup As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "BlockDetails", "")
        poNode.AppendChild(oGroup)

        XMLUtil.SaveAttribute(oGroup, "BlockDetailsBlockType", BlockDetailsBlockType)
        XMLUtil.SaveAttribute(oGroup, "BlockDetailsTradeType", BlockDetailsTradeType)
        XMLUtil.SaveAttribute(oGroup, "BlockDetailsMinQty", BlockDetailsMinQty)
    End Sub
End Class
