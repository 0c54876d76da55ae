Imports System.Text

''' <summary>
''' Here MarketDataSequenceNumber travels under lastMDSeqNum, not the mDSeqNum used by the
''' end-of-day and exchange messages; its XML attribute name stays MarketDataSequenceNumber.
''' </summary>
Public Class MsgOptiqMDGEndOfSnapshot
    Inherits MsgOptiqMDGApplicationBase
    Public SnapshotTime As String

#Region "Construction"

    ''' <summary>
    ''' Constructor from scratch
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.OptiqMDGEndOfSnapshot, MessageCategory.Depth)
    End Sub
    ''' <summary>
    ''' Constructor from bytes
    ''' </summary>
    ''' <param name="piMessageVersion"></param>
    ''' <param name="pbData"></param>
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.OptiqMDGEndOfSnapshot, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Message-specific parse/serialize"

    ''' <summary>
    ''' Initialize all the message-specific fields
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Call MyBase.InitMessageData()
        MarketDataSequenceNumber = sEmptyField
        SnapshotTime = sEmptyField
    End Sub

    ''' <summary>
    ''' Build the FIX message, specific to message type
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New StringBuilder
        sb.Append(BaseBuildMessage())

        ' These tag strings must match the ParseTag cases exactly, or a round trip drops the
        ' field into the unexpected-tag branch.
        AddTag(sb, "lastMDSeqNum", MarketDataSequenceNumber, False)
        AddTag(sb, "snapshotTime", SnapshotTime, False)

        ' Encoding.ASCII turns any non-ASCII character into '?'.
        Return Encoding.ASCII.GetBytes(sb.ToString())
    End Function

    ''' <summary>
    ''' Parse tag specific to each message
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean
        Select Case psTagName
            Case "lastMDSeqNum" : MarketDataSequenceNumber = psValue
            Case "snapshotTime" : SnapshotTime = psValue
            Case Else
                ' Unknown tags with an empty value are dropped silently. The trace key omits
                ' the value, so differing values of one unexpected tag share a key.
                If Not String.IsNullOrEmpty(psValue) Then
                    Call Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGEndOfSnapshot.ParseTag(), Tag={piTag}, TagName={psTagName}",
                                    "MsgOptiqMDGEndOfSnapshot.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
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
        ' XML.
        Dim xmlMessageNode As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(xmlMessageNode)
        SaveBaseAttributes(xmlMessageNode)    ' Add common elements to FIX messages

        'Message specific attributes
        XMLUtil.SaveAttribute(xmlMessageNode, "MarketDataSequenceNumber", MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(xmlMessageNode, "SnapshotTime", SnapshotTime)

        Return xmlMessageNode.OuterXml
    End Function

#End Region
End Class
