''' <summary>
''' Carries an opaque byte payload with no framing: the array given to a constructor, or the UTF-8
''' bytes of a string, is returned as the body as it is, and parsing just keeps the incoming array.
''' The array reference is stored, not copied, so later changes to the caller's array change the
''' message. Text decodes the bytes as UTF-8 and returns an empty string if decoding throws, which
''' includes the case where no data was ever set. The XML form stores that text in one attribute.
''' </summary>
Public Class MsgRawData
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Private mbData() As Byte

    Public Sub New()
        MyBase.New(MessageType.RawData, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.RawData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public Sub New(ByVal psText As String)
        MyBase.New(MessageType.RawData, MessageCategory.Misc, mciMessageVersion)
        mbData = System.Text.Encoding.UTF8.GetBytes(psText)
    End Sub

    Public Sub New(ByVal pbData() As Byte)
        MyBase.New(MessageType.RawData, MessageCategory.Misc, mciMessageVersion)
        mbData = pbData
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Public ReadOnly Property Text As String
        Get
            Try
                Return System.Text.Encoding.UTF8.GetString(mbData)
            Catch ex As Exception
                Return ""
            End Try
        End Get
    End Property

#Region "Protected Overrides Functions"
    Protected Overrides Function BuildMessageBytes() As Byte()
        Return mbData
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        mbData = pbData
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim root As System.Xml.XmlNode

        root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(root)

        XMLUtil.SaveAttribute(root, "Text", Text)

        Return root.OuterXml
    End Function

#End Region

End Class
