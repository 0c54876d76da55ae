''' <summary>
''' Holds XML text as raw bytes in the same way as MsgRawData: constructors keep the given array or
''' the UTF-8 bytes of a string, and the body is those bytes with no framing. The XML form does not
''' wrap the payload in an element named after the message type. It loads Text as an XML document
''' and returns its markup, and if loading fails, for example on non-XML text, it returns the text
''' unchanged.
''' </summary>
Public Class MsgXMLData
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Private mbData() As Byte

    Public Sub New()
        MyBase.New(MessageType.XMLData, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.XMLData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public Sub New(ByVal psText As String)
        MyBase.New(MessageType.XMLData, MessageCategory.Misc, mciMessageVersion)
        mbData = System.Text.Encoding.UTF8.GetBytes(psText)
    End Sub

    Public Sub New(ByVal pbData() As Byte)
        MyBase.New(MessageType.XMLData, MessageCategory.Misc, mciMessageVersion)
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
        Try
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.LoadXml(Text)

            Return xmlDoc.InnerXml
        Catch ex As Exception
            Return Text
        End Try
    End Function

#End Region

End Class
