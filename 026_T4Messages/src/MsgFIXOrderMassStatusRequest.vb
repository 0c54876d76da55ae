''' <summary>
''' Carries an order mass-status request between its field form, FIX tag/value bytes and XML.
''' Construction fixes the message type and the Order category, and the byte constructor also passes
''' a version and data for the base class to decode. ParseTag fills fields from incoming tags and
''' InitMessageData resets them. BuildMessageBytes writes a different tag set per version: T4 writes
''' the request identifiers and filters, while QST writes the account plus the firm, office, sales
''' and flag tags.
''' </summary>
Public Class MsgFIXOrderMassStatusRequest
	Inherits MsgFIXBase
	Public Sub New()
		MyBase.New(MessageType.FIXOrderMassStatusRequest, MessageCategory.Order)
	End Sub
	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.FIXOrderMassStatusRequest, MessageCategory.Order, piMessageVersion, pbData)
	End Sub
	Public MassStatusReqID As String
	Public MassStatusReqType As String
	Public OrdStatusReqType As String
	Public Account As String
	Public SecurityExchange As String
	Public Symbol As String
	Public SecurityID As String
	Public UserName As String
	Public TimeInForce As String
	Public TransactTime As String

	Public ManualOrderIndicator As String

	Public FirmCode As String
	Public OfficeCode As String
	Public SalesCode As String
	Public TradingEnabledFlag As String
	Public RiskMonitoringFlag As String

	''' <summary>
	''' Base values are reset first, then every field becomes an empty string, so a field missing
	''' from the parsed data builds from "" rather than Nothing.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()

		MassStatusReqID = ""
		MassStatusReqType = ""
		OrdStatusReqType = ""
		Account = ""
		SecurityExchange = ""
		Symbol = ""
		SecurityID = ""
		UserName = ""
		TimeInForce = ""
		TransactTime = ""
		ManualOrderIndicator = ""

		FirmCode = ""
		OfficeCode = ""
		SalesCode = ""
		TradingEnabledFlag = ""
		RiskMonitoringFlag = ""

	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim sb As New Text.StringBuilder()
		sb.Append(BaseBuildMessage())

		' Versions other than T4 and QST match no case, so they get only the base portion with no
		' body tags.
		Dim fixVersion As FIXUtil.FixMessageVersion = CType(Me.MessageVersion, FIXUtil.FixMessageVersion)
		Select Case fixVersion
			Case FIXUtil.FixMessageVersion.T4
				' The firm, office, sales and flag fields are not written in this branch, so
				' values set in them are not sent under T4.
				AddTag(sb, "584", MassStatusReqID)
				AddTag(sb, "585", MassStatusReqType)
				AddTag(sb, "5000", OrdStatusReqType, True)
				AddTag(sb, "1", Account, True)
				AddTag(sb, "207", SecurityExchange, True)
				AddTag(sb, "55", Symbol, True)
				AddTag(sb, "48", SecurityID, True)
				AddTag(sb, "553", UserName, True)
				AddTag(sb, "59", TimeInForce, True)
				AddTag(sb, "60", TransactTime)
				AddTag(sb, "1028", ManualOrderIndicator, True)
			Case FIXUtil.FixMessageVersion.QST
				' Account is the only tag written under both T4 and QST. The request ID, type,
				' symbol and time fields are not sent under QST.
				AddTag(sb, "1", Account, True) ' Account
				AddTag(sb, "30025", FirmCode, True)
				AddTag(sb, "30026", OfficeCode, True)
				AddTag(sb, "30027", SalesCode, True)
				AddTag(sb, "30036", TradingEnabledFlag, True)
				AddTag(sb, "30037", RiskMonitoringFlag, True)
		End Select

		' Encoded as ASCII, so each character becomes one byte and any non-ASCII character becomes
		' '?'.
		Return System.Text.Encoding.ASCII.GetBytes(sb.ToString())

	End Function

	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

		' The base class gets first claim on every tag, so only tags it rejects are matched here.
		If MyBase.ParseTag(piTag, psValue) Then Return True

		' The cases do not check the message version, so parsing either dialect's bytes fills any
		' of these fields whose tags are present.
		Select Case piTag
			Case 584 ' MassStatusReqID
				MassStatusReqID = psValue
			Case 585 ' MassStatusReqType
				MassStatusReqType = psValue
			Case 5000
				OrdStatusReqType = psValue
			Case 1
				Account = psValue
			Case 207
				SecurityExchange = psValue
			Case 55
				Symbol = psValue
			Case 48
				SecurityID = psValue
			Case 553
				UserName = psValue
			Case 59
				TimeInForce = psValue
			Case 60
				TransactTime = psValue
			Case 1028
				ManualOrderIndicator = psValue

			Case 30025
				FirmCode = psValue
			Case 30026
				OfficeCode = psValue
			Case 30027
				SalesCode = psValue
			Case 30036
				TradingEnabledFlag = psValue
			Case 30037
				RiskMonitoringFlag = psValue

			' False reports that the tag is unknown to both this class and the base class.
			Case Else
				Return False
		End Select

		Return True

	End Function

	''' <summary>
	''' Every field is written whatever the version, so the XML can hold attributes that
	''' BuildMessageBytes would leave out for the current version.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim xmlDoc As New Xml.XmlDocument
		Dim xmlEl As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		xmlDoc.AppendChild(xmlEl)
		SaveBaseAttributes(xmlEl)

		XMLUtil.SaveAttribute(xmlEl, "MassStatusReqID", MassStatusReqID)
		XMLUtil.SaveAttribute(xmlEl, "MassStatusReqType", MassStatusReqType)
		XMLUtil.SaveAttribute(xmlEl, "OrdStatusReqType", OrdStatusReqType)
		XMLUtil.SaveAttribute(xmlEl, "Account", Account)
		XMLUtil.SaveAttribute(xmlEl, "SecurityExchange", SecurityExchange)
		XMLUtil.SaveAttribute(xmlEl, "Symbol", Symbol)
		XMLUtil.SaveAttribute(xmlEl, "SecurityID", SecurityID)
		XMLUtil.SaveAttribute(xmlEl, "UserName", UserName)
		XMLUtil.SaveAttribute(xmlEl, "TimeInForce", TimeInForce)
		XMLUtil.SaveAttribute(xmlEl, "TransactTime", TransactTime)
		XMLUtil.SaveAttribute(xmlEl, "ManualOrderIndicator", ManualOrderIndicator)

		XMLUtil.SaveAttribute(xmlEl, "FirmCode", FirmCode)
		XMLUtil.SaveAttribute(xmlEl, "OfficeCode", OfficeCode)
		XMLUtil.SaveAttribute(xmlEl, "SalesCode", SalesCode)
		XMLUtil.SaveAttribute(xmlEl, "TradingEnabledFlag", TradingEnabledFlag)
		XMLUtil.SaveAttribute(xmlEl, "RiskMonitoringFlag", RiskMonitoringFlag)

		Return xmlEl.OuterXml

	End Function

End Class
