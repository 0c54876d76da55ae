''' <summary>
''' Acknowledges a position request by carrying the request type and the result as raw strings
''' through build, parse and XML. Only the QST version writes tags 724 and 728; every other version
''' produces just the base part.
''' </summary>
Public Class MsgFIXRequestForPositionsAck
    Inherits MsgFIXBase

    Public Sub New()
        MyBase.New(MessageType.FIXRequestForPositionsAck, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXRequestForPositionsAck, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Base fields are reset before the two own fields are set to empty strings.
        BaseInitMessageData()
        PosReqType = ""
        PosReqResult = ""
    End Sub

    ''' <summary>
    ''' Both tags are passed with a False flag, whereas the request message passes True for tag 724.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim messageString As New System.Text.StringBuilder()
        messageString.Append(BaseBuildMessage())
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.QST
                AddTag(messageString, "724", PosReqType, False)
                AddTag(messageString, "728", PosReqResult, False)
        End Select
        Return System.Text.Encoding.ASCII.GetBytes(messageString.ToString())
    End Function


    ''' <summary>
    ''' The base class gets the first claim on each tag. The two own tags are stored verbatim, and
    ''' any other tag returns False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If
        Select Case piTag
            Case 724
                PosReqType = psValue
            Case 728
                PosReqResult = psValue
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Writes the two fields as attributes after the base ones, on an element named after the
    ''' message type, and returns only that element's OuterXml.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New Xml.XmlDocument()
        Dim root As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(root)

        SaveBaseAttributes(root)

        XMLUtil.SaveAttribute(root, "PosReqType", PosReqType)
        XMLUtil.SaveAttribute(root, "PosReqResult", PosReqResult)

        Return root.OuterXml
    End Function

#Region "Properties"

    Public PosReqType As String
    Public PosReqResult As String

#End Region

End Class
