' KN request message holding a data type, a numeric operation code and a parameter string.
' Building writes them as a one-object JSON array. Parsing takes either a JSON payload, kept whole
' in DataType, or an XML document of Key/Value nodes. BuildMessageXML writes the three fields as
' attributes of one element.
Imports System.Text
Public Class MsgNtKNRequest
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public DataType As String '< Tag = "data_type">
    Public OpCode As Integer '< Tag = "opcode">
    Public Parameter As String '< Tag = "parameter">

#Region " Constructors "
    ''' <summary>
    '''  Standard constructor, built message will be version 1.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.NtKNRequest, MessageCategory.Misc, mciMessageVersion)

    End Sub

    ''' <summary>
    '''  Constructor for parsing a received message. Version passed in must be supported.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.NtKNRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub
#End Region

#Region " Public Methods "
    Protected Overrides Sub InitMessageData()
        DataType = "REQUEST_DATA"
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oJson As New StringBuilder
        oJson.Append("[{")
        oJson.AppendFormat("""data_type"":""{0}"",", DataType)
        ' OpCode is emitted as a bare JSON number while the two strings are quoted; e.g.
        ' REQUEST_DATA, 3 and x give [{"data_type":"REQUEST_DATA","opcode":3,"parameter":"x"}].
        oJson.AppendFormat("""opcode"":{0},", OpCode)
        oJson.AppendFormat("""parameter"":""{0}""", Parameter)
        oJson.Append("}]")

        Return Encoding.UTF8.GetBytes(oJson.ToString())
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim sJSON As String
        sJSON = Encoding.UTF8.GetString(pbData)

        'This will help parsing JSON message payload directly from KN
        If sJSON.StartsWith("[") Then
            ' Only DataType changes on this path; OpCode and Parameter keep whatever they held
            ' before.
            DataType = sJSON
            Return
        End If

        ' An empty payload leaves every field untouched.
        If sJSON <> "" Then
            Dim oXmlDoc As New System.Xml.XmlDocument
            oXmlDoc.LoadXml(sJSON)
            Dim oXmlRoot As System.Xml.XmlNode = oXmlDoc.DocumentElement
            For Each oXmlNode As System.Xml.XmlNode In oXmlRoot.ChildNodes
                Dim sKey As String = XMLUtil.GetAttribute(oXmlNode, "Key", "")
                Select Case sKey
                    Case "data_type" : DataType = XMLUtil.GetAttribute(oXmlNode, "Value", "")
                    ' CInt converts the Value text, so an empty or non-numeric value makes the
                    ' parse throw.
                    Case "opcode" : OpCode = CInt(XMLUtil.GetAttribute(oXmlNode, "Value", ""))
                    Case "parameter" : Parameter = XMLUtil.GetAttribute(oXmlNode, "Value", "")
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
        ' Attribute names here are lowercase opcode and parameter, unlike the capitalized DataType
        ' attribute.
        XMLUtil.SaveAttribute(oXmlRoot, "opcode", OpCode.ToString)
        XMLUtil.SaveAttribute(oXmlRoot, "parameter", Parameter)

        Return oXmlRoot.OuterXml
    End Function

#End Region
End Class
