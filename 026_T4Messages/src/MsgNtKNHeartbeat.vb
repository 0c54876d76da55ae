' Heartbeat notification with no fields: it sends an empty JSON array, ignores any received
' payload, and renders as an empty XML element named after the message type.
Imports System.Text
Public Class MsgNtKNHeartbeat
    Inherits Message

    Private Const mciMessageVersion As Short = 1

#Region " Constructors "
    ''' <summary>
    '''  Standard constructor, built message will be version 1.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.NtKNHeartbeat, MessageCategory.Misc, mciMessageVersion)

    End Sub

    ''' <summary>
    '''  Constructor for parsing a received message. Version passed in must be supported.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.NtKNHeartbeat, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub
#End Region

#Region " Public Methods "
    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sJSON As String


        sJSON = "[]"

        Return Encoding.UTF8.GetBytes(sJSON)
    End Function

    ''' <summary>
    ''' Received content is discarded and nothing is stored from the bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())


    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oXmlRoot As System.Xml.XmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlRoot)

        ' No attributes or children are added, so the result is a single empty element.
        Return oXmlRoot.OuterXml
    End Function
#End Region
End Class
