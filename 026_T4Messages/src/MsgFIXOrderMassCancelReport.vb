' Represents the report on a mass cancel request: six string fields read from FIX tags 11, 37 and
' 530–533, on top of MsgFIXBase. ParseTag fills them once the base class declines a tag.
' BuildMessageXML writes them as attributes of a root element named after the message type.
Imports System.Text

Public Class MsgFIXOrderMassCancelReport
    Inherits MsgFIXBase

    Public ClOrdID As String ' Unique identifier of Mass Cancel Request as assigned by institution (firm)
    Public OrderID As String
    Public MassCancelRequestType As String ' Specifies type of Mass Cancel Request being acknowledged
    Public MassCancelResponse As String ' Acknowledgment of the cancel request
    Public MassCancelRejectReason As String ' The reason a Mass Cancel Request was rejected
    Public TotalAffectedOrders As String ' The number of orders canceled by the request

    Public Sub New()
        MyBase.New(MessageType.FIXOrderMassCancelReport, MessageCategory.Order)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXOrderMassCancelReport, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base data, then empties all six fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ClOrdID = ""
        OrderID = ""
        MassCancelRequestType = ""
        MassCancelResponse = ""
        MassCancelRejectReason = ""
        TotalAffectedOrders = ""
    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New StringBuilder
        sb.Append(BaseBuildMessage)

        ' Every version falls through to the empty Case Else, so the bytes hold only the
        ' BaseBuildMessage output and none of the six fields.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case Else
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString())
    End Function

    ''' <summary>
    ''' The base class is asked first, and only tags it does not claim reach the Select. A repeated
    ''' tag overwrites the earlier value.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        Else
            Select Case piTag
                Case 11 : ClOrdID = psValue
                Case 37 : OrderID = psValue
                Case 530 : MassCancelRequestType = psValue
                Case 531 : MassCancelResponse = psValue
                Case 532 : MassCancelRejectReason = psValue
                Case 533 : TotalAffectedOrders = psValue
                ' Unlisted tags return False, leaving them unclaimed.
                Case Else : Return False
            End Select
            Return True
        End If
    End Function
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New Xml.XmlDocument
        Dim docRoot As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(docRoot)

        SaveBaseAttributes(docRoot)

        ' The fields are saved as attributes in declaration order, after the base attributes.
        XMLUtil.SaveAttribute(docRoot, "ClOrdID", ClOrdID, False)
        XMLUtil.SaveAttribute(docRoot, "OrderID", OrderID, False)
        XMLUtil.SaveAttribute(docRoot, "MassCancelRequestType", MassCancelRequestType, False)
        XMLUtil.SaveAttribute(docRoot, "MassCancelResponse", MassCancelResponse, False)
        XMLUtil.SaveAttribute(docRoot, "MassCancelRejectReason", MassCancelRejectReason, False)
        XMLUtil.SaveAttribute(docRoot, "TotalAffectedOrders", TotalAffectedOrders, False)

        Return docRoot.OuterXml
    End Function
End Class
