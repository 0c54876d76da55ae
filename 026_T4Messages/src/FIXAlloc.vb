' Describes one allocation of an order to an account, with handling instruction, clearing firm,
' quantity, price and account ID source, and writes it as an Alloc element under a given node.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Xml

Public Class FIXAlloc
    Public AllocHandlInst As String = ""
    Public GiveUpClearingFirm As String = ""
    Public AllocAccount As String = ""
    Public AllocQty As String = ""
    Public AllocPrice As String = ""
    Public AllocAccIDSource As String = ""

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Covers the case where only the allocation account is known at creation; the other fields
    ''' stay empty.
    ''' </summary>
    Public Sub New(ByVal psAllocAccount As String)
        MyBase.New()
        AllocAccount = psAllocAccount
    End Sub

    Public Sub AddMessageXML(poRoot As XmlNode)
        Dim oGroup As XmlNode = poRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "Alloc", "")
        poRoot.AppendChild(oGroup)

        ' AllocAccount is written first, ahead of its place in the declaration order.
        XMLUtil.SaveAttribute(oGroup, "AllocAccount", AllocAccount)
        XMLUtil.SaveAttribute(oGroup, "AllocHandlInst", AllocHandlInst)
        XMLUtil.SaveAttribute(oGroup, "GiveUpClearingFirm", GiveUpClearingFirm)
        XMLUtil.SaveAttribute(oGroup, "AllocQty", AllocQty)
        XMLUtil.SaveAttribute(oGroup, "AllocPrice", AllocPrice)
        XMLUtil.SaveAttribute(oGroup, "AllocAccIDSource", AllocAccIDSource)
    End Sub
End Class
