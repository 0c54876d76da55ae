' Models a FIX list cancel request holding seven string fields for the list ID, times, free text
' and manual-order flag. Parsing lets the base class try each tag first and maps the remaining
' known tag numbers onto these fields. Building writes them only for the T4 message version, while
' the XML form always includes all seven. Values stay raw strings, so no date or length checking
' happens here.
Imports T4Definitions

Public Class MsgFIXListCancelRequest
	Inherits MsgFIXBase

	Public ListID As String
	Public TransactTime As String
	Public TradeDate As String
	Public Text As String
	Public EncodedTextLength As String
	Public EncodedText As String
	Public ManualOrderIndicator As String

	Public Sub New()
		MyBase.New(MessageType.FIXListCancelRequest, MessageCategory.Order)
	End Sub

	Public Sub New(piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.FIXListCancelRequest, MessageCategory.Order, piMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		Me.BaseInitMessageData()
		Me.ListID = ""
		Me.TransactTime = ""
		Me.TradeDate = ""
		Me.Text = ""
		Me.EncodedTextLength = ""
		Me.EncodedText = ""
		Me.ManualOrderIndicator = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lsb As New System.Text.StringBuilder()

		lsb.Append(Me.BaseBuildMessage())
		' Only the T4 version has a body; for any other version the result is just the base
		' portion. ListID and TransactTime pass False as the last AddTag argument, while the other
		' five pass True.
		Select Case CType(Me.MessageVersion, FIXUtil.FixMessageVersion)
			Case FIXUtil.FixMessageVersion.T4
				Me.AddTag(lsb, "66", Me.ListID, False)
				Me.AddTag(lsb, "60", Me.TransactTime, False)
				Me.AddTag(lsb, "75", Me.TradeDate, True)
				Me.AddTag(lsb, "58", Me.Text, True)
				Me.AddTag(lsb, "354", Me.EncodedTextLength, True)
				Me.AddTag(lsb, "355", Me.EncodedText, True)
				Me.AddTag(lsb, "1028", Me.ManualOrderIndicator, True)
		End Select

		Return System.Text.Encoding.ASCII.GetBytes(lsb.ToString())
	End Function

	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
		If MyBase.ParseTag(piTag, psValue) = True Then
			Return True

		Else
			' A tag seen twice keeps its last value. Tags other than these seven return False, so
			' the caller learns they were not consumed.
			Select Case piTag
				Case 66
					Me.ListID = psValue
				Case 60
					Me.TransactTime = psValue
				Case 75
					Me.TradeDate = psValue
				Case 58
					Me.Text = psValue
				Case 354
					Me.EncodedTextLength = psValue
				Case 355
					Me.EncodedText = psValue
				Case 1028
					Me.ManualOrderIndicator = psValue
				Case Else
					Return False
			End Select
			Return True
		End If
	End Function

	Protected Overrides Function BuildMessageXML() As String
		Dim lxmldoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
		Dim lxmlnode As System.Xml.XmlNode
		lxmlnode = lxmldoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")

		lxmldoc.AppendChild(lxmlnode)
		' Attributes are written for every message version, so the XML can show fields that
		' BuildMessageBytes leaves out for non-T4 versions.
		Call Me.SaveBaseAttributes(lxmlnode)
		Call XMLUtil.SaveAttribute(lxmlnode, "ListID", Me.ListID, False)
		Call XMLUtil.SaveAttribute(lxmlnode, "TransactTime", Me.TransactTime, False)
		Call XMLUtil.SaveAttribute(lxmlnode, "TradeDate", Me.TradeDate, False)
		Call XMLUtil.SaveAttribute(lxmlnode, "Text", Me.Text, False)
		Call XMLUtil.SaveAttribute(lxmlnode, "EncodedTextLength", Me.EncodedTextLength, False)
		Call XMLUtil.SaveAttribute(lxmlnode, "EncodedText", Me.EncodedText, False)
		Call XMLUtil.SaveAttribute(lxmlnode, "ManualOrderIndicator", Me.ManualOrderIndicator, False)
		Return lxmlnode.OuterXml
	End Function
End Class
