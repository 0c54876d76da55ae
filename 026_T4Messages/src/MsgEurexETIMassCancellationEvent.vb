' Holds a mass cancellation event as typed fields and converts it to and from a versioned binary
' layout and to an XML trace. The write order in BuildMessageBytes, the read order in
' ParseMessageBytes and the attribute order in BuildMessageXML follow the same sequence: header,
' report ID, security, market segment, reason, ExecInst. Each version case must be kept in step
' with its counterpart. InitMessageData resets all five fields to Nothing before parsing refills
' them.
Imports System.IO
Imports System.Text
Imports System.Xml

Imports T4.Core

<CLSCompliant(False)> _
Public Class MsgEurexETIMassCancellationEvent
	Inherits MsgEurexETIBase

	Public Sub New()
		MyBase.New(MessageType.EurexETIMassCancellationEvent, MessageCategory.Order)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.EurexETIMassCancellationEvent, MessageCategory.Order, piMessageVersion, pbData)
	End Sub

#Region "Message attributes"
	''' <summary>
	''' Typed as a DateTime, it is written and read with the UTC timestamp helpers rather than as an
	''' integer identifier.
	''' </summary>
	Public MassActionReportID As Nullable(Of DateTime)
	Public SecurityID As Nullable(Of Long)
	Public MarketSegmentID As Nullable(Of Integer)
	Public MassActionReason As Nullable(Of Byte)
	Public ExecInst As Nullable(Of Byte)
#End Region

#Region "Init message data"
	Protected Overrides Sub InitMessageData()
		MyBase.InitMessageData()
		MassActionReportID = Nothing
		SecurityID = Nothing
		MarketSegmentID = Nothing
		MassActionReason = Nothing
		ExecInst = Nothing
	End Sub
#End Region

#Region "Build message bytes"
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim stream As New MemoryStream
		Dim writer As New BinaryWriter(stream, Encoding.UTF8)

		' Version 1 and the listed later ones share one layout. Any other MessageVersion writes
		' nothing and returns an empty array.
		Select Case MessageVersion
			Case 1
#Region "Version 1"
				' Uses the ME variants of the header helpers. The parse and XML paths call
				' ReadRBCHeaderME and TraceRBCHeaderME to match, and mixing variants would
				' misalign every field that follows.
				WriteRBCHeaderME(writer)
				ETIWriteUTCTimestamp(writer, MassActionReportID)
				ETIWriteInt64(writer, SecurityID)
				ETIWriteInt32(writer, MarketSegmentID)
				ETIWriteUInt8(writer, MassActionReason)
				ETIWriteUInt8(writer, ExecInst)
				' Two pad bytes follow the two one-byte fields. ParseMessageBytes skips the same
				' two, so both sides stay aligned.
				ETIWritePad(writer, 2)
#End Region

			Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
#Region "Version 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140"
				WriteRBCHeaderME(writer)
				ETIWriteUTCTimestamp(writer, MassActionReportID)
				ETIWriteInt64(writer, SecurityID)
				ETIWriteInt32(writer, MarketSegmentID)
				ETIWriteUInt8(writer, MassActionReason)
				ETIWriteUInt8(writer, ExecInst)
				ETIWritePad(writer, 2)
#End Region

		End Select

		Return stream.ToArray()
	End Function
#End Region

#Region "Parse message bytes"
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim stream As New MemoryStream(pbData)
		Dim reader As New BinaryReader(stream, Encoding.UTF8)

		' An unlisted version reads nothing and leaves the fields as they were.
		Select Case MessageVersion
			Case 1
#Region "Version 1"
				ReadRBCHeaderME(reader)
				MassActionReportID = ETIReadUTCTimestamp(reader)
				SecurityID = ETIReadInt64(reader)
				MarketSegmentID = ETIReadInt32(reader)
				MassActionReason = ETIReadUInt8(reader)
				ExecInst = ETIReadUInt8(reader)
				ETIReadPad(reader, 2)
#End Region

			Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
#Region "Version 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140"
				ReadRBCHeaderME(reader)
				MassActionReportID = ETIReadUTCTimestamp(reader)
				SecurityID = ETIReadInt64(reader)
				MarketSegmentID = ETIReadInt32(reader)
				MassActionReason = ETIReadUInt8(reader)
				ExecInst = ETIReadUInt8(reader)
				ETIReadPad(reader, 2)
#End Region

		End Select
	End Sub
#End Region

#Region "Build XML message"
	Protected Overrides Function BuildMessageXML() As String
		Dim xdoc As XmlDocument = New XmlDocument
		Dim xnode As XmlNode = xdoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
		xdoc.AppendChild(xnode)

		' The header trace comes first, then one attribute per field in the same order as the
		' binary layout.
		TraceRBCHeaderME(xnode)
		XMLUtil.SaveAttribute(xnode, "MassActionReportID", MassActionReportID)
		XMLUtil.SaveAttribute(xnode, "SecurityID", SecurityID)
		XMLUtil.SaveAttribute(xnode, "MarketSegmentID", MarketSegmentID)
		XMLUtil.SaveAttribute(xnode, "MassActionReason", MassActionReason)
		XMLUtil.SaveAttribute(xnode, "ExecInst", ExecInst)

		Return xnode.OuterXml
	End Function
#End Region

End Class
