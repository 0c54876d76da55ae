' Models a FIX business reject message whose fields hold the rejected message's references, reason
' and free text. BuildMessageBytes appends these fields as tags after the base content, and
' MessageVersion picks which tags go out and in what order. ParseTag fills the fields from
' incoming tags that the base class does not claim. BuildMessageXML exports every field as an
' attribute, whatever the version.
Imports System.Text
Imports System.Xml

Public Class MsgFIXBusinessReject
    Inherits MsgFIXBase

    ''' <summary>
    ''' Each field keeps the raw tag value as a string, with no conversion or validation when it is
    ''' set, parsed or built.
    ''' </summary>
    Public RefSeqNum As String
    Public RefMsgType As String
    Public BusinessRejectRefID As String
    Public BusinessRejectReason As String
    Public Text As String
    Public ManualOrderIndicator As String
    Public CustOrderHandlingInst As String
    Public Memo As String
    Public RefTagID As String

    Sub New()

        MyBase.New(MessageType.FIXBusinessReject, MessageCategory.Order)

    End Sub

    ''' <summary>
    ''' The version and raw bytes go straight on to the base constructor together with this
    ''' message's type and category.
    ''' </summary>
    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())

        MyBase.New(MessageType.FIXBusinessReject, MessageCategory.Order, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()

        ' Base fields are reset first, then every field here becomes an empty string, so none is
        ' Nothing after this runs.
        BaseInitMessageData()

        RefSeqNum = ""
        RefMsgType = ""
        BusinessRejectRefID = ""
        BusinessRejectReason = ""
        Text = ""
        ManualOrderIndicator = ""
        CustOrderHandlingInst = ""
        Memo = ""
        RefTagID = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim sb As New StringBuilder()

        ' Base content is written first, and the version-specific tags below are appended after
        ' it.
        sb.Append(BaseBuildMessage())

        ' Each case fixes which fields are written and in what order, so a field not listed for
        ' the active version is dropped even when set. A version with no case here yields only the
        ' base content. For example, in the second case with RefSeqNum "12", tags 45, 372, 379,
        ' 380 and 58 follow the base content in that order.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)

            Case FIXUtil.FixMessageVersion.ICE

                AddTag(sb, "45", RefSeqNum, True)
                AddTag(sb, "372", RefMsgType, False)
                AddTag(sb, "380", BusinessRejectReason, False)
                AddTag(sb, "58", Text, False)


            Case FIXUtil.FixMessageVersion.LME
                AddTag(sb, "45", RefSeqNum, False)
                AddTag(sb, "372", RefMsgType, False)
                AddTag(sb, "379", BusinessRejectRefID, False)
                AddTag(sb, "380", BusinessRejectReason, False)
                AddTag(sb, "58", Text, False)

            Case FIXUtil.FixMessageVersion.CME

                AddTag(sb, "45", RefSeqNum, False)
                AddTag(sb, "372", RefMsgType, False)
                AddTag(sb, "379", BusinessRejectRefID, False)
                AddTag(sb, "380", BusinessRejectReason, False)
                AddTag(sb, "58", Text, False)
                ' These three tags are written only in this case, yet ParseTag reads them under
                ' any version.
                AddTag(sb, "1028", ManualOrderIndicator, False)
                AddTag(sb, "1031", CustOrderHandlingInst, True)
                AddTag(sb, "5149", Memo, True)

            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(sb, "45", RefSeqNum, True)
                AddTag(sb, "372", RefMsgType, False)
                AddTag(sb, "379", BusinessRejectRefID, True)
                AddTag(sb, "380", BusinessRejectReason, False)
                AddTag(sb, "58", Text, True)

            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(sb, "45", RefSeqNum, True)
                AddTag(sb, "372", RefMsgType, False)
                AddTag(sb, "379", BusinessRejectRefID, True)
                AddTag(sb, "380", BusinessRejectReason, False)
                AddTag(sb, "58", Text, True)

            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(sb, "45", RefSeqNum, True)
                AddTag(sb, "372", RefMsgType, False)
                AddTag(sb, "379", BusinessRejectRefID, True)
                AddTag(sb, "380", BusinessRejectReason, False)
                AddTag(sb, "58", Text, True)
            Case FIXUtil.FixMessageVersion.QST
                AddTag(sb, "45", RefSeqNum, True)
                ' This case writes tag 58 ahead of 372 and 380, unlike the cases above it.
                AddTag(sb, "58", Text, True)
                AddTag(sb, "372", RefMsgType, False)
                AddTag(sb, "380", BusinessRejectReason, False)

            Case FIXUtil.FixMessageVersion.MIAX
                AddTag(sb, "45", RefSeqNum, False)
                AddTag(sb, "372", RefMsgType, False)
                AddTag(sb, "379", BusinessRejectRefID, False)
                AddTag(sb, "380", BusinessRejectReason, False)
                AddTag(sb, "58", Text, True)

            Case FIXUtil.FixMessageVersion.Kalshi
                ' Only this case writes tag 371 from RefTagID, and it places 58 directly after 45.
                AddTag(sb, "45", RefSeqNum, False)
                AddTag(sb, "58", Text, True)
                AddTag(sb, "371", RefTagID, True)
                AddTag(sb, "372", RefMsgType, True)
                AddTag(sb, "379", BusinessRejectRefID, True)
                AddTag(sb, "380", BusinessRejectReason, True)
        End Select


        ' Encoding.ASCII replaces any non-ASCII character in a field with "?" in the returned
        ' bytes.
        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString())

    End Function

    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean

        ' The base class gets first claim on every tag, so a tag it consumes never reaches the
        ' cases below.
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        ' Tags are stored whatever MessageVersion is, and a repeated tag overwrites the earlier
        ' value, so the last one wins.
        Select Case piTag

            Case 45
                RefSeqNum = psValue

            Case 371
                RefTagID = psValue

            Case 372
                RefMsgType = psValue

            Case 379
                BusinessRejectRefID = psValue

            Case 380
                BusinessRejectReason = psValue

            Case 58
                Text = psValue

            Case 1028
                ManualOrderIndicator = psValue

            Case 1031
                CustOrderHandlingInst = psValue
            Case 5149
                Memo = psValue

            Case Else
                ' False tells the caller that neither the base class nor this message recognised
                ' the tag.
                Return False

        End Select

        Return True

    End Function

    Protected Overrides Function BuildMessageXML() As String

        Dim doc As New XmlDocument()
        ' The root element is named after the MessageType value, and the base attributes are saved
        ' onto it before this message's fields.
        Dim node As XmlNode = doc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        doc.AppendChild(node)

        SaveBaseAttributes(node)

        ' Every field is exported whatever the version, including tags the active version never
        ' writes in BuildMessageBytes. The last three calls use the overload without a fourth
        ' argument.
        XMLUtil.SaveAttribute(node, "RefSeqNum", RefSeqNum, False)
        XMLUtil.SaveAttribute(node, "RefTagID", RefTagID, False)
        XMLUtil.SaveAttribute(node, "RefMsgType", RefMsgType, False)
        XMLUtil.SaveAttribute(node, "BusinessRejectRefID", BusinessRejectRefID, False)
        XMLUtil.SaveAttribute(node, "BusinessRejectReason", BusinessRejectReason, False)
        XMLUtil.SaveAttribute(node, "Text", Text, False)
        XMLUtil.SaveAttribute(node, "ManualOrderIndicator", ManualOrderIndicator)
        XMLUtil.SaveAttribute(node, "CustOrderHandlingInst", CustOrderHandlingInst)
        XMLUtil.SaveAttribute(node, "Memo", Memo)

        Return node.OuterXml

    End Function


End Class
