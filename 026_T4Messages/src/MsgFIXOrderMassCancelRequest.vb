''' <summary>
''' Represents an order mass-cancel request as fields, as FIX tag/value bytes or as XML. Both
''' constructors give the base class a fixed message type and the Order category. The second
''' constructor also passes a version and raw bytes for the base class to decode. InitMessageData
''' clears the fields, and ParseTag copies each recognised tag into its field. BuildMessageBytes and
''' BuildMessageXML read those fields back out after the base class has written its own part, and
''' only the ICE version emits any body tags.
''' </summary>
Public Class MsgFIXOrderMassCancelRequest
	Inherits MsgFIXBase
	Public Sub New()
		MyBase.New(MessageType.FIXOrderMassCancelRequest, MessageCategory.Order)
	End Sub
	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.FIXOrderMassCancelRequest, MessageCategory.Order, piMessageVersion, pbData)
	End Sub
	Public ClOrdID As String
	Public MassCancelRequestType As String
	Public SecurityID As String
	Public Side As String
	Public TransactTime As String
	Public IncludeGTC As String
	Public CancelToPx As String
	Public OperatorID As String
	Public TradingSessionSubID As String
	Public ClientId As String
	Public OriginatorUserID As String
	Public Symbol As String
	Public Price As String
	Public OrdType As String
	Public TimeInForce As String
	''' <summary>
	''' Base values are reset first, then every field is set to an empty string rather than Nothing,
	''' so the build methods never read an unset field.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()
		ClOrdID = ""
		MassCancelRequestType = ""
		SecurityID = ""
		Side = ""
		TransactTime = ""
		IncludeGTC = ""
		CancelToPx = ""
		OperatorID = ""
		TradingSessionSubID = ""
		ClientId = ""
		OriginatorUserID = ""
		Symbol = ""
		Price = ""
		OrdType = ""
		TimeInForce = ""
	End Sub
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim sb As New Text.StringBuilder()

		sb.Append(BaseBuildMessage())

		' MessageVersion is read as a FIX dialect. Any version other than ICE matches no case and
		' produces only the base portion.
		Dim fixVersion As FIXUtil.FixMessageVersion = CType(Me.MessageVersion, FIXUtil.FixMessageVersion)
		Select Case fixVersion
			Case FIXUtil.FixMessageVersion.ICE
				AddTag(sb, "11", ClOrdID)
				AddTag(sb, "530", MassCancelRequestType)
				AddTag(sb, "625", TradingSessionSubID, True)
				AddTag(sb, "109", ClientId)
				AddTag(sb, "9139", OriginatorUserID)
				AddTag(sb, "55", Symbol)
				AddTag(sb, "48", SecurityID, True)
				AddTag(sb, "40", OrdType, True)
				AddTag(sb, "59", TimeInForce, True)
				AddTag(sb, "54", Side)
				AddTag(sb, "44", Price)
				AddTag(sb, "60", TransactTime)

		End Select

		' ASCII encoding replaces any non-ASCII character in a field with '?', so the result has
		' one byte per character of the built string.
		Return System.Text.Encoding.ASCII.GetBytes(sb.ToString())
	End Function
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean


		' The base class gets the tag first, so a tag number it claims never reaches the cases
		' below.
		If MyBase.ParseTag(piTag, psValue) Then Return True

		Select Case piTag
			Case 11 ' Client Order ID
				ClOrdID = psValue
			Case 530 ' Mass Cancel Request Type
				MassCancelRequestType = psValue
			Case 40 ' Order Type
				OrdType = psValue
			Case 44 ' Price
				Price = psValue
			Case 48 ' Security ID
				SecurityID = psValue
			Case 54 ' Side
				Side = psValue
			Case 55 ' Symbol
				Symbol = psValue
			Case 59 ' Time In Force
				TimeInForce = psValue
			Case 60 ' TransactTime
				TransactTime = psValue
			Case 109 ' Client Id (FirmCode)
				ClientId = psValue
			Case 625 ' Trading Sessions Sub Id
				TradingSessionSubID = psValue
			Case 5007 ' Include GTC
				IncludeGTC = psValue
			Case 5044
				CancelToPx = psValue
			Case 5004
				OperatorID = psValue
			Case 9139 ' OriginatorUserID (user Login)
				OriginatorUserID = psValue


			' Returning False tells the caller that neither this class nor the base class
			' recognised the tag.
			Case Else
				Return False

		End Select

		Return True
	End Function
	''' <summary>
	''' Creates one element named after the message type, adds the base attributes and then one
	''' attribute per field, and returns only that element's markup.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim xmlDoc As New Xml.XmlDocument
		Dim xmlEl As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		xmlDoc.AppendChild(xmlEl)
		SaveBaseAttributes(xmlEl)

		XMLUtil.SaveAttribute(xmlEl, "ClOrdID", ClOrdID)
		XMLUtil.SaveAttribute(xmlEl, "MassCancelRequestType", MassCancelRequestType)
		XMLUtil.SaveAttribute(xmlEl, "SecurityID", SecurityID)
		XMLUtil.SaveAttribute(xmlEl, "Symbol", Symbol)
		XMLUtil.SaveAttribute(xmlEl, "SecurityID", SecurityID)
		XMLUtil.SaveAttribute(xmlEl, "OrdType", OrdType)
		XMLUtil.SaveAttribute(xmlEl, "TimeInForce", TimeInForce)
		XMLUtil.SaveAttribute(xmlEl, "Side", Side)
		XMLUtil.SaveAttribute(xmlEl, "Price", Price)
		XMLUtil.SaveAttribute(xmlEl, "TransactTime", TransactTime)
		XMLUtil.SaveAttribute(xmlEl, "IncludeGTC", IncludeGTC)
		XMLUtil.SaveAttribute(xmlEl, "CancelToPx", CancelToPx)
		XMLUtil.SaveAttribute(xmlEl, "OperatorID", OperatorID)
		XMLUtil.SaveAttribute(xmlEl, "TradingSessionSubID", TradingSessionSubID)
		XMLUtil.SaveAttribute(xmlEl, "ClientId", ClientId)
		XMLUtil.SaveAttribute(xmlEl, "OriginatorUserID", OriginatorUserID)

		Return xmlEl.OuterXml

	End Function
End Class
