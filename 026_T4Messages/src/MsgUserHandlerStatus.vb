' Reports one handler's state: ID, machine name, DriverMode, ConnectionState, a Stress value and a
' timestamp. All six are written in a fixed order: strings length-prefixed, both enums as Int32,
' Stress as an 8-byte double and Time as Int64 ticks. Parsing reads them back in the same order.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgUserHandlerStatus
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	Public ID As String
	Public MachineName As String
	Public DriverMode As DriverMode
	Public ConnectionState As ConnectionSvrState
	Public Stress As Double
	Public Time As DateTime

	Sub New()
		MyBase.New(MessageType.UserHandlerStatus, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.UserHandlerStatus, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		ID = ""
		MachineName = ""
		' A fresh message is stamped with the current high-resolution time, which stays unless the
		' caller overwrites it.
		Time = HighResolutionDateTime.Now
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lo As New MemoryStream
		Dim lw As New BinaryWriter(lo, Encoding.UTF8)

		lw.Write(IfNull(ID, ""))
		lw.Write(IfNull(MachineName, ""))
		' Enums travel as their Int32 values. CType on the way back does not check them, so an
		' unknown number becomes an undefined enum value rather than an error.
		lw.Write(Convert.ToInt32(DriverMode))
		lw.Write(Convert.ToInt32(ConnectionState))
		lw.Write(Stress)
		lw.Write(Time.Ticks)

		Return (lo.ToArray)
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim lo As New MemoryStream(pbData)
		Dim lr As New BinaryReader(lo, Encoding.UTF8)

		ID = lr.ReadString
		MachineName = lr.ReadString
		DriverMode = CType(lr.ReadInt32, DriverMode)
		ConnectionState = CType(lr.ReadInt32, ConnectionSvrState)
		Stress = lr.ReadDouble
		' Rebuilding from ticks restores the exact instant but leaves DateTimeKind unspecified.
		Time = New DateTime(lr.ReadInt64)
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New XmlDocument
		Dim loNode As XmlNode

		loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
		loDoc.AppendChild(loNode)

		XMLUtil.SaveAttribute(loNode, "MachineName", MachineName)
		XMLUtil.SaveAttribute(loNode, "DriverMode", DriverMode.ToString)
		XMLUtil.SaveAttribute(loNode, "ConnectionState", ConnectionState.ToString)
		XMLUtil.SaveAttribute(loNode, "Stress", Stress.ToString)
		' Time.ToString and Stress.ToString use the current culture, so the XML text can differ
		' between machines while the binary form stays exact.
		XMLUtil.SaveAttribute(loNode, "Time", Time.ToString)
		XMLUtil.SaveAttribute(loNode, "ID", ID)

		Return (loNode.OuterXml)
	End Function
End Class
