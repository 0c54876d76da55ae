''' <summary>
''' Represents a status check message that indicates whether the MDG infrastructure is actively sending a feed.
''' </summary>
Public Class MsgOptiqMDGHealthStatus
	Inherits MsgOptiqMDGApplicationBase


	Public EventTime As String

	''' <summary>
	''' Create a MsgOptiqMDGHealthStatus instance
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.OptiqMDGHealthStatus, MessageCategory.Depth)
	End Sub

	''' <summary>
	''' Create a MsgOptiqMDGHealthStatus instance. This should be called from the message factory
	''' </summary>
	''' <param name="piMessageVersion">Message version from header</param>
	''' <param name="pbData">Bytes for the message</param>
	Public Sub New(piMessageVersion As Int16, pbData() As Byte)
		MyBase.New(MessageType.OptiqMDGHealthStatus, MessageCategory.Depth, piMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Initialize the message structure. This can also be used to zero out all the fields
	''' </summary>
	Protected Overrides Sub InitMessageData()
		MyBase.InitMessageData()

		' MarketDataSequenceNumber is declared in the base class but reset here, because each
		' message type shown fills it from its own mDSeqNum tag.
		MarketDataSequenceNumber = sEmptyField
		EventTime = sEmptyField

	End Sub

	''' <summary>
	''' Build a bytes string from the message structure data member (including the header)
	''' </summary>
	''' <returns>Bytes</returns>
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim sb = New System.Text.StringBuilder
		sb.Append(BaseBuildMessage()) 'Add base message before this messages data

		' These tag strings must match the Case labels in ParseTag exactly, or the rebuilt
		' bytes would hit the unknown-tag branch when parsed again.
		AddTag(sb, "mDSeqNum", MarketDataSequenceNumber)
		AddTag(sb, "eventTime", EventTime)

		' ASCII encoding replaces any non-ASCII character with '?', so only plain ASCII values
		' survive the round trip unchanged.
		Return System.Text.Encoding.ASCII.GetBytes(sb.ToString)
	End Function

	''' <summary>
	''' Parse a single tag from the message and save it to the message structure
	''' </summary>
	''' <param name="piTag">Message tag number</param>
	''' <param name="psTagName">Message tag name (mnemonic)</param>
	''' <param name="psValue">Message value</param>
	Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean

		Select Case psTagName

			Case "mDSeqNum" : MarketDataSequenceNumber = psValue
			Case "eventTime" : EventTime = psValue

			Case Else
				' An unknown tag with an empty value is ignored silently. A non-empty one
				' sends at most one email per day for each tag number and name pair, because
				' the value is not part of the key.
				If Not String.IsNullOrEmpty(psValue) Then
					Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGHealthStatus.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGFullTradeInformation.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
				End If
		End Select

		' Always True, so an unexpected tag never fails the parse.
		Return True
	End Function

	''' <summary>
	''' Convert the message data to XML string without the base message attributes
	''' </summary>
	''' <returns>XML string</returns>
	Protected Overrides Function BuildMessageXML() As String

		Dim xmlDoc As New Xml.XmlDocument()
		Dim xmlMessageNode As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		xmlDoc.AppendChild(xmlMessageNode)

		'Add base message before this messages data
		SaveBaseAttributes(xmlMessageNode)

		XMLUtil.SaveAttribute(xmlMessageNode, "MarketDataSequenceNumber", MarketDataSequenceNumber, True)
		XMLUtil.SaveAttribute(xmlMessageNode, "EventTime", EventTime, True)

		Return xmlMessageNode.OuterXml
	End Function
End Class
