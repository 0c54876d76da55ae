' Carries an arbitrary set of FIX tags that the base class does not recognise. Parsing collects
' every unrecognised tag-value pair into Tags in arrival order. Building writes the base portion
' followed by those pairs, so the extra tags are kept. The XML form mirrors this with one
' attribute per collected tag.
Imports T4Definitions

Public Class MsgFIXGeneric
	Inherits MsgFIXBase

	Public Tags As List(Of FIXTag)

	Public Sub New()
		MyBase.New(MessageType.FIXGeneric, MessageCategory.Misc)
	End Sub

	Public Sub New(piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.FIXGeneric, MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		Me.BaseInitMessageData()
		Me.Tags = New List(Of FIXTag)
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lsb As New System.Text.StringBuilder
		lsb.Append(Me.BaseBuildMessage())

		For Each lTag As FIXTag In Me.Tags
			Me.AddTag(lsb, Convert.ToString(lTag.Tag), lTag.Value, False)
		Next
		Return System.Text.Encoding.ASCII.GetBytes(lsb.ToString())
	End Function

	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
		If MyBase.ParseTag(piTag, psValue) = True Then
			Return True
		Else
			' Creates the list if InitMessageData has not set it. Duplicate tag numbers are kept
			' as separate entries, and since every tag is accepted this branch always returns
			' True.
			If Me.Tags Is Nothing Then Me.Tags = New List(Of FIXTag)
			Tags.Add(New FIXTag(piTag, psValue))
			Return True
		End If
	End Function

	Protected Overrides Function BuildMessageXML() As String
		Dim lxmldoc As System.Xml.XmlDocument = New System.Xml.XmlDocument
		Dim lxmlnode As System.Xml.XmlNode
		lxmlnode = lxmldoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")

		lxmldoc.AppendChild(lxmlnode)
		Call Me.SaveBaseAttributes(lxmlnode)

		For Each lTag As FIXTag In Me.Tags
			Call XMLUtil.SaveAttribute(lxmlnode, Convert.ToString(lTag.Tag), lTag.Value, False)
		Next
		Return lxmlnode.OuterXml
	End Function
End Class
