' Carries KN login credentials in both directions. Building produces a one-object JSON array, with
' the four string fields escaped through JsonEscape. Parsing accepts either raw JSON, which is
' kept whole in DataType, or an XML document of Key/Value child nodes mapped onto the fields.
' BuildMessageXML renders the same four fields as attributes of one element.
Imports System.Text
Public Class MsgNtKNLogin
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public DataType As String '< Tag = "data_type">
    Public LoginID As String '< Tag = "login_id">
    Public Password As String '< Tag = "password">
    Public Organization As String '< Tag = "org">

#Region " Constructors "
    ''' <summary>
    '''  Standard constructor, built message will be version 1.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.NtKNLogin, MessageCategory.Misc, mciMessageVersion)

    End Sub

    ''' <summary>
    '''  Constructor for parsing a received message. Version passed in must be supported.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.NtKNLogin, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub
#End Region

#Region " Public Methods "
    Protected Overrides Sub InitMessageData()
        ' Default tag for outgoing logins; a parsed payload may replace it.
        DataType = "LOGIN_DATA"
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oJson As New StringBuilder
        oJson.Append("[{")
        ' Every field but the last ends with a comma; e.g. DataType LOGIN_DATA, LoginID a,
        ' Password b and Organization c give
        ' [{"data_type":"LOGIN_DATA","login_id":"a","password":"b","org":"c"}].
        oJson.AppendFormat("""data_type"":""{0}"",", JsonEscape(DataType))
        oJson.AppendFormat("""login_id"":""{0}"",", JsonEscape(LoginID))
        oJson.AppendFormat("""password"":""{0}"",", JsonEscape(Password))
        oJson.AppendFormat("""org"":""{0}""", JsonEscape(Organization))
        oJson.Append("}]")

        Return Encoding.UTF8.GetBytes(oJson.ToString())
    End Function

    Private Shared Function JsonEscape(ByVal psValue As String) As String
        If psValue Is Nothing Then Return ""
        Dim oSb As New StringBuilder
        For Each c As Char In psValue
            Select Case c
                Case """"c : oSb.Append("\""")
                Case "\"c : oSb.Append("\\")
                Case Else
                    If AscW(c) < &H20 Then
                        oSb.Append("\u").Append(AscW(c).ToString("x4"))
                    Else
                        oSb.Append(c)
                    End If
            End Select
        Next
        Return oSb.ToString()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim sJSON As String
        sJSON = Encoding.UTF8.GetString(pbData)

        'This will help parsing JSON message payload directly from KN
        If sJSON.StartsWith("[") Then
            ' The raw JSON text lands in DataType unparsed, and LoginID, Password and Organization
            ' keep their earlier values.
            DataType = sJSON
            Return
        End If

        If sJSON <> "" Then
            Dim oXmlDoc As New System.Xml.XmlDocument
            oXmlDoc.LoadXml(sJSON)
            Dim oXmlRoot As System.Xml.XmlNode = oXmlDoc.DocumentElement
            ' Each child is expected to carry Key and Value attributes; unknown keys are skipped
            ' and a repeated key leaves the last value.
            For Each oXmlNode As System.Xml.XmlNode In oXmlRoot.ChildNodes
                Dim sKey As String = XMLUtil.GetAttribute(oXmlNode, "Key", "")
                Select Case sKey
                    Case "data_type" : DataType = XMLUtil.GetAttribute(oXmlNode, "Value", "")
                    Case "login_id" : LoginID = XMLUtil.GetAttribute(oXmlNode, "Value", "")
                    Case "password" : Password = XMLUtil.GetAttribute(oXmlNode, "Value", "")
                    Case "org" : Organization = XMLUtil.GetAttribute(oXmlNode, "Value", "")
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
        XMLUtil.SaveAttribute(oXmlRoot, "LoginID", LoginID)
        XMLUtil.SaveAttribute(oXmlRoot, "Password", Password)
        XMLUtil.SaveAttribute(oXmlRoot, "Organization", Organization)

        Return oXmlRoot.OuterXml
    End Function

#End Region
End Class
