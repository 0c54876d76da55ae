' Wraps a plain ASCII text payload as a message. Parsing turns the whole byte payload into Text,
' and building turns Text alone back into bytes, with no base fields added. The XML form carries
' only a Text attribute.
Imports T4Definitions

Public Class MsgFIXFreeText
	Inherits MsgFIXBase

	Public Text As String

	Public Sub New()
		MyBase.New(MessageType.FIXFreeText, MessageCategory.Misc)
	End Sub

	Public Sub New(piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.FIXFreeText, MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		Me.BaseInitMessageData()
		Me.Text = ""
	End Sub

	''' <summary>
	''' Unlike the other messages, BaseBuildMessage is not prepended, so the bytes are exactly Text;
	''' .NET's ASCII encoding writes any non-ASCII character as '?'.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Return System.Text.Encoding.ASCII.GetBytes(Me.Text)
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Text = System.Text.Encoding.ASCII.GetString(pbData)
	End Sub

	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
		If MyBase.ParseTag(piTag, psValue) = True Then
			Return True
		End If
		Return False
	End Function

	Protected Overrides Function BuildMessageXML() As String
		Dim lxmdoc As System.Xml.XmlDocument = New System.Xml.XmlDocument()
		Dim lxmNode As System.Xml.XmlNode
		lxmNode = lxmdoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")

		lxmdoc.AppendChild(lxmNode)
		Call XMLUtil.SaveAttribute(lxmNode, "Text", Me.Text)
		Return lxmNode.OuterXml
	End Function
End Class
