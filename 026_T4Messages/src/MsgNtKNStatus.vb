' KN status notification carrying login, status, enabled and protocol strings plus a list of feed
' names. Its outgoing bytes are only an empty JSON array. Incoming XML of Key/Value nodes fills
' the fields, and the feeds entry holds one child per feed. BuildMessageXML turns the string
' fields into root attributes and each feed into a Feed child element.
Imports System.Text
Public Class MsgNtKNStatus
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public DataType As String '< Tag = "data_type">
    Public LoginID As String '< Tag = "loginID">
    Public Status As String '< Tag = "status">
    Public Enabled As String '< Tag = "enabled">
    Public Protocol As String '< Tag = "protocol">
    Public Feeds As Specialized.StringCollection '< Tag = "feeds">

#Region " Constructors "
    ''' <summary>
    '''  Standard constructor, built message will be version 1.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.NtKNStatus, MessageCategory.Misc, mciMessageVersion)

    End Sub

    ''' <summary>
    '''  Constructor for parsing a received message. Version passed in must be supported.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.NtKNStatus, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub
#End Region

#Region " Public Methods "
    Protected Overrides Sub InitMessageData()
        DataType = "STATUS_DATA"
        ' Gives Feeds a collection so BuildMessageXML can enumerate it; a Nothing Feeds would make
        ' that loop throw.
        Feeds = New Specialized.StringCollection
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sJSON As String

        sJSON = "[]"

        Return Encoding.UTF8.GetBytes(sJSON)
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim sJSON As String

        ' Recreated before parsing so feeds from an earlier parse do not accumulate, and so Feeds
        ' exists even when the payload is empty.
        Feeds = New Specialized.StringCollection

        sJSON = Encoding.UTF8.GetString(pbData)

        If sJSON <> "" Then
            Dim oXmlDoc As New System.Xml.XmlDocument
            oXmlDoc.LoadXml(sJSON)
            Dim oXmlRoot As System.Xml.XmlNode = oXmlDoc.DocumentElement
            For Each oXmlNode As System.Xml.XmlNode In oXmlRoot.ChildNodes
                Dim sKey As String = XMLUtil.GetAttribute(oXmlNode, "Key", "")
                Select Case sKey
                    Case "data_type" : DataType = XMLUtil.GetAttribute(oXmlNode, "Value", "")
                    Case "loginID" : LoginID = XMLUtil.GetAttribute(oXmlNode, "Value", "")
                    Case "status" : Status = XMLUtil.GetAttribute(oXmlNode, "Value", "")
                    Case "enabled" : Enabled = XMLUtil.GetAttribute(oXmlNode, "Value", "")
                    Case "protocol" : Protocol = XMLUtil.GetAttribute(oXmlNode, "Value", "")
                    ' Feed names come from each grandchild's Value attribute in document order,
                    ' and duplicates are kept.
                    Case "feeds"
                        For Each oFeedNode As System.Xml.XmlNode In oXmlNode.ChildNodes
                            Feeds.Add(XMLUtil.GetAttribute(oFeedNode, "Value", ""))
                        Next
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
        XMLUtil.SaveAttribute(oXmlRoot, "Status", Status)
        XMLUtil.SaveAttribute(oXmlRoot, "Enabled", Enabled)
        XMLUtil.SaveAttribute(oXmlRoot, "Protocol", Protocol)
        ' Each feed becomes a Feed element whose text is the name; e.g. feeds A and B give
        ' <Feed>A</Feed><Feed>B</Feed> after the attributes.
        For Each sTmp As String In Feeds
            Dim oXmlNode As System.Xml.XmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "Feed", "")
            oXmlRoot.AppendChild(oXmlNode)
            oXmlNode.InnerText = sTmp
        Next

        Return oXmlRoot.OuterXml
    End Function

#End Region
End Class
