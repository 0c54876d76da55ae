' Models a FIX heartbeat whose only own field is TestReqID, carried in tag 112. Building appends
' the base portion and then tag 112 for each venue version named in the Select. Parsing offers
' each tag to the base class first and keeps 112 itself. The XML form holds the base attributes
' plus TestReqID. InitMessageData resets the field to an empty string, so it is never Nothing when
' building.
Imports T4Definitions

Public Class MsgFIXHeartbeat
	Inherits MsgFIXBase

	''' <summary>
	''' Value of tag 112, kept as the raw string with no validation.
	''' </summary>
	Public TestReqID As String

	Public Sub New()
		MyBase.New(MessageType.FIXHeartbeat, MessageCategory.Misc)
	End Sub

	Public Sub New(piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.FIXHeartbeat, MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		Me.BaseInitMessageData()
		Me.TestReqID = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lsb As New System.Text.StringBuilder()

		lsb.Append(Me.BaseBuildMessage())
		' MessageVersion is a Short cast to the enum, so the match is by numeric value. Every case
		' writes tag 112 identically. A version not named in any case gets only the base portion
		' and no 112 tag.
		Select Case CType(Me.MessageVersion, FIXUtil.FixMessageVersion)
			Case FIXUtil.FixMessageVersion.ICE
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.CME
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.LME
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.NADEX
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.CBOE
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.CFEBats
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.LiffeUTP
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.Fidessa
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.EuronextOptiq
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.T4
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.EurexEMDI, FIXUtil.FixMessageVersion.EurexEMDI25, FIXUtil.FixMessageVersion.EurexEMDI40, FIXUtil.FixMessageVersion.EurexEMDI50, _
					FIXUtil.FixMessageVersion.EurexEMDI60, FIXUtil.FixMessageVersion.EurexEMDI61, FIXUtil.FixMessageVersion.EurexEMDI70, FIXUtil.FixMessageVersion.EurexEMDI71, FIXUtil.FixMessageVersion.EurexEMDI80, _
					FIXUtil.FixMessageVersion.EurexEMDI81, FIXUtil.FixMessageVersion.EurexEMDI90, FIXUtil.FixMessageVersion.EurexEMDI91, FIXUtil.FixMessageVersion.EurexEMDI100, FIXUtil.FixMessageVersion.EurexEMDI101, FIXUtil.FixMessageVersion.EurexEMDI110, FIXUtil.FixMessageVersion.EurexEMDI111, FIXUtil.FixMessageVersion.EurexEMDI120, _
					FIXUtil.FixMessageVersion.EurexEMDI121, FIXUtil.FixMessageVersion.EurexEMDI130, FIXUtil.FixMessageVersion.EurexEMDI131, FIXUtil.FixMessageVersion.EurexEMDI140
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.MIAX
				Me.AddTag(lsb, "112", Me.TestReqID, True)

			Case FIXUtil.FixMessageVersion.Kalshi
				Me.AddTag(lsb, "112", Me.TestReqID, True)

		End Select

		' ASCII encoding turns any non-ASCII character in TestReqID into '?'.
		Return System.Text.Encoding.ASCII.GetBytes(lsb.ToString())
	End Function

	Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
		If MyBase.ParseTag(piTag, psValue) = True Then
			Return True

		Else
			' Only 112 is consumed here, and a repeated 112 overwrites the earlier value. Any
			' other tag returns False to report that it was not handled.
			Select Case piTag
				Case 112
					Me.TestReqID = psValue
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
		Call Me.SaveBaseAttributes(lxmlnode)
		Call XMLUtil.SaveAttribute(lxmlnode, "TestReqID", Me.TestReqID, False)
		Return lxmlnode.OuterXml
	End Function
End Class
