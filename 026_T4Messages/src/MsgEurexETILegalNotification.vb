' Holds a legal notification as typed fields and converts it three ways: to a versioned binary
' layout, back from that layout, and to an XML trace. BuildMessageBytes and ParseMessageBytes walk
' the same field sequence: header, timestamp, text length, UserStatus, five pad bytes, then the
' text. A change to one must be mirrored in the other for every version case. InitMessageData
' clears the fields that parsing fills.
Imports System.IO
Imports System.Text
Imports System.Xml

Imports T4.Core

<CLSCompliant(False)> _
Public Class MsgEurexETILegalNotification
	Inherits MsgEurexETIBase

	Public Sub New()
		MyBase.New(MessageType.EurexETILegalNotification, MessageCategory.Misc)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.EurexETILegalNotification, MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

#Region "Message attributes"
	Public TransactTime As Nullable(Of DateTime)
	Public UserStatus As Nullable(Of Byte)
	Public VarText As String
#End Region

#Region "Init message data"
	Protected Overrides Sub InitMessageData()
		MyBase.InitMessageData()
		TransactTime = Nothing
		UserStatus = Nothing
		VarText = Nothing
	End Sub
#End Region

#Region "Build message bytes"
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim stream As New MemoryStream
		Dim writer As New BinaryWriter(stream, Encoding.UTF8)

		' Version 1 and the listed later versions use an identical layout. A MessageVersion not
		' listed matches no case, so the returned array is empty.
		Select Case MessageVersion
			Case 1
#Region "Version 1"
				WriteRBCHeader(writer)
				ETIWriteUTCTimestamp(writer, TransactTime)
				' VarTextLen
				Dim pVarTextLen As UInt16 = 0
				If VarText IsNot Nothing Then
					pVarTextLen = Convert.ToUInt16(VarText.Length)
					' Rounds the length up to the next multiple of 8. A 13-character text gives 13
					' Mod 8 = 5, then (8 - 5) Mod 8 = 3, so 16. A 16-character text adds (8 - 0)
					' Mod 8 = 0 and stays 16. The result is then capped at 2000.
					pVarTextLen += Convert.ToUInt16((8 - pVarTextLen Mod 8) Mod 8)
					pVarTextLen = Math.Min(pVarTextLen, Convert.ToUInt16(2000))
				End If
				' The length goes ahead of UserStatus and the pad, while the text itself goes
				' last, so a reader knows how many bytes to take at the end. A Nothing VarText
				' writes 0 here.
				ETIWriteCounter16(writer, pVarTextLen)
				ETIWriteUInt8(writer, UserStatus)
				ETIWritePad(writer, 5)
				' The padded and capped length is passed in rather than VarText.Length, so the
				' bytes written here agree with the counter above.
				ETIWriteString(writer, VarText, pVarTextLen)
#End Region

			Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
#Region "Version 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140"
				WriteRBCHeader(writer)
				ETIWriteUTCTimestamp(writer, TransactTime)
				' VarTextLen
				Dim pVarTextLen As UInt16 = 0
				If VarText IsNot Nothing Then
					pVarTextLen = Convert.ToUInt16(VarText.Length)
					pVarTextLen += Convert.ToUInt16((8 - pVarTextLen Mod 8) Mod 8)
					pVarTextLen = Math.Min(pVarTextLen, Convert.ToUInt16(2000))
				End If
				ETIWriteCounter16(writer, pVarTextLen)
				ETIWriteUInt8(writer, UserStatus)
				ETIWritePad(writer, 5)
				ETIWriteString(writer, VarText, pVarTextLen)
#End Region

		End Select

		Return stream.ToArray()
	End Function
#End Region

#Region "Parse message bytes"
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim stream As New MemoryStream(pbData)
		Dim reader As New BinaryReader(stream, Encoding.UTF8)

		' An unlisted version matches no case, reads nothing and leaves the fields as they were.
		Select Case MessageVersion
			Case 1
#Region "Version 1"
				ReadRBCHeader(reader)
				TransactTime = ETIReadUTCTimestamp(reader)
				Dim VarTextLen As Nullable(Of UInt16) = ETIReadCounter16(reader)
				UserStatus = ETIReadUInt8(reader)
				ETIReadPad(reader, 5)
				' If the counter is Nothing, the lifted comparison yields Nothing, which If treats
				' as False. VarText then ends up Nothing, just as for a zero length.
				If VarTextLen > 0 Then
					VarText = ETIReadString(reader, Convert.ToInt32(VarTextLen))
				Else
					VarText = Nothing
				End If
#End Region

			Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
#Region "Version 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140"
				ReadRBCHeader(reader)
				TransactTime = ETIReadUTCTimestamp(reader)
				Dim VarTextLen As Nullable(Of UInt16) = ETIReadCounter16(reader)
				UserStatus = ETIReadUInt8(reader)
				ETIReadPad(reader, 5)
				If VarTextLen > 0 Then
					VarText = ETIReadString(reader, Convert.ToInt32(VarTextLen))
				Else
					VarText = Nothing
				End If
#End Region

		End Select
	End Sub
#End Region

#Region "Build XML message"
	Protected Overrides Function BuildMessageXML() As String
		Dim xdoc As XmlDocument = New XmlDocument
		' The root element is named after MessageType and carries the header trace followed by one
		' attribute per field.
		Dim xnode As XmlNode = xdoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
		xdoc.AppendChild(xnode)

		TraceRBCHeader(xnode)
		XMLUtil.SaveAttribute(xnode, "TransactTime", TransactTime)
		XMLUtil.SaveAttribute(xnode, "UserStatus", UserStatus)
		XMLUtil.SaveAttribute(xnode, "VarText", VarText)

		Return xnode.OuterXml
	End Function
#End Region

End Class
