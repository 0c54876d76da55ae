Imports System.Text
Imports T4.Instruments

<Obsolete("Not needed after MDG segment change goes live near end of April, 2019")>
Public Class MsgOptiqMDGExchange
    Inherits MsgOptiqMDGApplicationBase
    Public RebroadcastIndicator As String
    Public EMM As String
    Public EventTime As String
    Public SymbolIndex As String
    ''' <summary>
    ''' In case of EMM like Lockdown, Cancel Lockdown, All connectivity and execution share this one.  To identify the type, refer to EMM tag.
    ''' </summary>
    Public MessageNumber As String
    ''' <summary>
    ''' e.g. Warning, Alert, Notice
    ''' </summary>
    Public PriorityIndicator As String
    ''' <summary>
    ''' starts from one of the set.  Used when the type is one among cancelReset, revi
    ''' </summary>
    Public NumberOfMessages As String
    Public MessageTitle As String
    Public MessageContent As String

#Region "Construction"

    ''' <summary>
    ''' Constructor from scratch
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.OptiqMDGExchange, MessageCategory.Depth)
    End Sub
    ''' <summary>
    ''' Constructor from bytes
    ''' </summary>
    ''' <param name="piMessageVersion"></param>
    ''' <param name="pbData"></param>
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.OptiqMDGExchange, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Message-specific parse/serialize"

    ''' <summary>
    ''' Initialize all the message-specific fields
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' A field added to this class needs a reset here as well as a tag in
        ' BuildMessageBytes, a case in ParseTag and an XML attribute.
        Call MyBase.InitMessageData()
        MarketDataSequenceNumber = sEmptyField
        RebroadcastIndicator = sEmptyField
        EMM = sEmptyField
        EventTime = sEmptyField
        SymbolIndex = sEmptyField
        MessageNumber = sEmptyField
        PriorityIndicator = sEmptyField
        NumberOfMessages = sEmptyField
        MessageTitle = sEmptyField
        MessageContent = sEmptyField
    End Sub

    ''' <summary>
    ''' Build the FIX message, specific to message type
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New StringBuilder
        sb.Append(BaseBuildMessage())

        AddTag(sb, "mDSeqNum", MarketDataSequenceNumber, False)
        AddTag(sb, "rebroadcastIndicator", RebroadcastIndicator, False)

        AddTag(sb, "eMM", EMM, False)
        AddTag(sb, "eventTime", EventTime, False)
        ' symbolIndex and messageTitle pass True as AddTag's last argument while the others
        ' pass False; keep that flag with its tag when moving lines.
        AddTag(sb, "symbolIndex", SymbolIndex, True)
        AddTag(sb, "messageNumber", MessageNumber, False)
        AddTag(sb, "priorityIndicator", PriorityIndicator, False)
        ' The wire tag is the singular "numberOfMessage" while the field and XML attribute are
        ' plural. ParseTag matches the same singular string, so both must change together.
        AddTag(sb, "numberOfMessage", NumberOfMessages, False)
        AddTag(sb, "messageTitle", MessageTitle, True)
        AddTag(sb, "messageContent", MessageContent, False)

        ' Encoding.ASCII turns any non-ASCII character in MessageTitle or MessageContent into
        ' '?', so such text does not survive a round trip.
        Return Encoding.ASCII.GetBytes(sb.ToString())
    End Function

    ''' <summary>
    ''' Parse tag specific to each message
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean
        Select Case psTagName
            Case "mDSeqNum" : MarketDataSequenceNumber = psValue
            Case "rebroadcastIndicator" : RebroadcastIndicator = psValue

            Case "eMM" : EMM = psValue
            Case "eventTime" : EventTime = psValue
            Case "symbolIndex" : SymbolIndex = psValue
            Case "messageNumber" : MessageNumber = psValue
            Case "priorityIndicator" : PriorityIndicator = psValue
            Case "numberOfMessage" : NumberOfMessages = psValue
            Case "messageTitle" : MessageTitle = psValue
            Case "messageContent" : MessageContent = psValue
            Case Else
                ' Unknown tags with an empty value are dropped silently. The trace key holds
                ' tag number and name but not the value, so repeats of one tag with differing
                ' values share a key.
                If Not String.IsNullOrEmpty(psValue) Then
                    Call Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGExchange.ParseTag(), Tag={piTag}, TagName={psTagName}",
                                    "MsgOptiqMDGExchange.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
                End If
        End Select
        ' Always True: an unexpected tag never rejects the message.
        Return (True)
    End Function

    ''' <summary>
    ''' Create an XML message.
    ''' </summary>
    ''' <returns>An XML formatted message to be sent.</returns>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument()
        ' The element name is MessageType.ToString(), so renaming the enum member changes the
        ' XML. Base attributes are written before the message-specific ones.
        Dim xmlMessageNode As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(xmlMessageNode)
        SaveBaseAttributes(xmlMessageNode)    ' Add common elements to FIX messages

        'Message specific attributes
        XMLUtil.SaveAttribute(xmlMessageNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(xmlMessageNode, "RebroadcastIndicator", RebroadcastIndicator)

        XMLUtil.SaveAttribute(xmlMessageNode, "EMM", EMM)
        XMLUtil.SaveAttribute(xmlMessageNode, "EventTime", EventTime)
        XMLUtil.SaveAttribute(xmlMessageNode, "SymbolIndex", SymbolIndex)
        XMLUtil.SaveAttribute(xmlMessageNode, "MessageNumber", MessageNumber)
        XMLUtil.SaveAttribute(xmlMessageNode, "PriorityIndicator", PriorityIndicator)
        XMLUtil.SaveAttribute(xmlMessageNode, "NumberOfMessages", NumberOfMessages)
        XMLUtil.SaveAttribute(xmlMessageNode, "MessageTitle", MessageTitle)
        XMLUtil.SaveAttribute(xmlMessageNode, "MessageContent", MessageContent)

        Return xmlMessageNode.OuterXml
    End Function

#End Region
End Class
