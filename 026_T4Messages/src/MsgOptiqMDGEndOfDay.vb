Imports System.Text

Public Class MsgOptiqMDGEndOfDay
    Inherits MsgOptiqMDGApplicationBase
    Public SessionTradingDate As String

#Region "Construction"

    ''' <summary>
    ''' Constructor from scratch
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.OptiqMDGEndOfDay, MessageCategory.Depth)
    End Sub
    ''' <summary>
    ''' Constructor from bytes
    ''' </summary>
    ''' <param name="piMessageVersion"></param>
    ''' <param name="pbData"></param>
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.OptiqMDGEndOfDay, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Message-specific parse/serialize"

    ''' <summary>
    ''' Initialize all the message-specific fields
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Base fields are reset first; the inherited MarketDataSequenceNumber is cleared here
        ' for this message.
        Call MyBase.InitMessageData()
        MarketDataSequenceNumber = sEmptyField
        SessionTradingDate = sEmptyField
    End Sub

    ''' <summary>
    ''' Build the FIX message, specific to message type
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New StringBuilder
        sb.Append(BaseBuildMessage())

        ' Tag names must match the ParseTag cases exactly; otherwise a round trip sends the
        ' value to the unexpected-tag branch and it is lost.
        AddTag(sb, "mDSeqNum", MarketDataSequenceNumber, False)
        AddTag(sb, "sessionTradingDay", SessionTradingDate, False)

        ' Encoding.ASCII turns any non-ASCII character into '?', so such text does not survive
        ' a round trip.
        Return Encoding.ASCII.GetBytes(sb.ToString())
    End Function

    ''' <summary>
    ''' Parse tag specific to each message
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean
        Select Case psTagName
            Case "mDSeqNum" : MarketDataSequenceNumber = psValue
            Case "sessionTradingDay" : SessionTradingDate = psValue
            Case Else
                ' Unknown tags with an empty value are dropped silently. The trace key holds
                ' tag number and name but not the value, so repeats of one tag with differing
                ' values share a key.
                If Not String.IsNullOrEmpty(psValue) Then
                    Call Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGEndOfDay.ParseTag(), Tag={piTag}, TagName={psTagName}",
                                    "MsgOptiqMDGEndOfDay.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
                End If
        End Select
        ' Always True, so an unexpected tag never rejects the message.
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
        XMLUtil.SaveAttribute(xmlMessageNode, "SessionTradingDate", SessionTradingDate)

        Return xmlMessageNode.OuterXml
    End Function

#End Region
End Class
