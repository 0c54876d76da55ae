' Represents a KN update notification whose received payload is an XML document of Key/Value child
' nodes. Parsing keeps the whole document element in Data and takes the data_type entry into
' DataType. Outgoing bytes are only an empty JSON array, and BuildMessageXML writes DataType as an
' attribute with Data nested inside.
Imports System.Text
''' <summary>
'''  Message Definition for KN update data.
''' </summary>
Public Class MsgNtKNUpdate
    Inherits Message

    Private Const mciMessageVersion As Short = 1


    Public DataType As String '< Tag = "data_type">
    ''' <summary>
    ''' Holds the document element of the last non-empty parsed payload.
    ''' </summary>
    Public Data As System.Xml.XmlNode

#Region " Constructors "
    ''' <summary>
    '''  Standard constructor, built message will be version 1.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.NtKNUpdate, MessageCategory.Misc, mciMessageVersion)

    End Sub

    ''' <summary>
    '''  Constructor for parsing a received message. Version passed in must be supported.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.NtKNUpdate, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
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

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim sJSON As String

        sJSON = Encoding.UTF8.GetString(pbData)

        ' An empty payload skips LoadXml and leaves DataType and Data as they were.
        If sJSON <> "" Then
            Dim oXmlDoc As New System.Xml.XmlDocument
            oXmlDoc.LoadXml(sJSON)
            Data = oXmlDoc.DocumentElement
            For Each oXmlNode As System.Xml.XmlNode In Data.ChildNodes
                Dim sKey As String = XMLUtil.GetAttribute(oXmlNode, "Key", "")
                ' Only the data_type key is read; a later duplicate overwrites an earlier one.
                Select Case sKey
                    Case "data_type" : DataType = XMLUtil.GetAttribute(oXmlNode, "Value", "")
                End Select
            Next
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New System.Xml.XmlDocument
        Dim oXmlRoot As System.Xml.XmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlRoot)

        'Save attributes
        XMLUtil.SaveAttribute(oXmlRoot, "DataType", DataType)

        If Data IsNot Nothing Then
            ' Setting InnerXml parses the text, nesting the received root element under the new
            ' root.
            oXmlRoot.InnerXml = Data.OuterXml
        End If

        Return oXmlRoot.OuterXml
    End Function

#End Region
End Class
