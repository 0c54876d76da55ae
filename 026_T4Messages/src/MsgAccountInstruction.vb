' Carries one account's trading instruction (identifiers, allocations, fee and clearing codes, and
' a free-form key/value map) and converts it to and from a versioned binary layout and an XML
' view. BuildMessageBytes always writes the full current layout, and ParseMessageBytes must read
' the same fields in the same order. Fields added in later layout versions sit at the end of the
' byte stream. When older data is parsed they are read only if the sender's MessageVersion is high
' enough, and otherwise they get fixed defaults.
Option Explicit On 

Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Account instruction for trading
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgAccountInstruction

	Inherits Message

	''' <summary>
	''' Layout version written by BuildMessageBytes; each version bump that appends fields needs a
	''' matching "MessageVersion &gt; n" branch at the end of ParseMessageBytes so older senders
	''' still parse.
	''' </summary>
	Private Const mciMessageVersion As Short = 6
	Public AccountID As String
	Public ExchangeID As String
	Public CTI As CTI
	Public Origin As Origin
	Public AccountCode As AccountCode
	Public MemberAllocation As String
	Public TraderAllocation As String
	Public CustomerReference As String
	Public BillingFee As BillingFee
	Public OmnibusAccount As String
	Public ExecutingGroupID As String
	Public AlternateAccount As String
	Public AvgPriceIndicator As AvgPriceIndicatorType
	Public AvgPriceGroupID As String
	Public ClearingTradePriceType As ClearingTradePriceType
	Public PrimaryUsers As String
	Public SecondaryCTI As CTI
	Public SecondaryOrigin As Origin
	Public SecondaryAccountCode As AccountCode
	Public SecondaryBillingFee As BillingFee
	Public OpenClose As OpenClose
	Public SMPID As String
	Public AuthorizedTraderID As String
	''' <summary>
	''' Free-form extra key/value pairs; they are present in the byte layout only from version 5 on.
	''' </summary>
	Public ExtraDetail As Dictionary(Of String, String)

	''' <summary>
	''' Outgoing message, stamped with the current layout version 6.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.AccountInstruction, MessageCategory.Account, mciMessageVersion)
	End Sub					' New

	''' <summary>
	''' Incoming message; piMessageVersion is the sender's layout version, which ParseMessageBytes
	''' tests through MessageVersion to decide which trailing fields exist in pbData.
	''' </summary>
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.AccountInstruction, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub					' New

	''' <summary>
	''' Gives every string an empty value and ExtraDetail a fresh dictionary, so BuildMessageBytes
	''' and BuildMessageXML have values to write even if the caller sets nothing.
	''' </summary>
	Protected Overrides Sub InitMessageData()

		AccountID = ""
		ExchangeID = ""
		MemberAllocation = ""
		TraderAllocation = ""
		CustomerReference = ""
		OmnibusAccount = ""
		ExecutingGroupID = ""
		AlternateAccount = ""
		PrimaryUsers = ""
		SMPID = ""
		AuthorizedTraderID = ""
		ExtraDetail = New Dictionary(Of String, String)()
		AvgPriceIndicator = 0
		AvgPriceGroupID = ""
		ClearingTradePriceType = 0
	End Sub					' InitMessageData

	Protected Overrides Function BuildMessageBytes() As Byte()

		' BinaryWriter.Write(String) emits a 7-bit-encoded length prefix followed by UTF-8 bytes,
		' and each Convert.ToInt32 enum is written as a 4-byte little-endian Int32;
		' ParseMessageBytes reads back in exactly this sequence.
		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)


		oWriter.Write(Message.IfNull(AccountID, ""))

		oWriter.Write(Message.IfNull(ExchangeID, ""))

		oWriter.Write(Convert.ToInt32(CTI))

		oWriter.Write(Convert.ToInt32(Origin))

		oWriter.Write(Convert.ToInt32(AccountCode))

		oWriter.Write(Message.IfNull(MemberAllocation, ""))

		oWriter.Write(Message.IfNull(TraderAllocation, ""))

		oWriter.Write(Message.IfNull(CustomerReference, ""))

		oWriter.Write(Convert.ToInt32(BillingFee))

		oWriter.Write(Message.IfNull(OmnibusAccount, ""))

		oWriter.Write(Message.IfNull(ExecutingGroupID, ""))

		oWriter.Write(Message.IfNull(AlternateAccount, ""))

		oWriter.Write(Message.IfNull(PrimaryUsers, ""))

		oWriter.Write(Convert.ToInt32(SecondaryCTI))

		oWriter.Write(Convert.ToInt32(SecondaryOrigin))

		oWriter.Write(Convert.ToInt32(SecondaryAccountCode))

		oWriter.Write(Convert.ToInt32(SecondaryBillingFee))

		' OpenClose
		oWriter.Write(Convert.ToInt32(OpenClose))

		WriteShortString(oWriter, SMPID)


		WriteShortString(oWriter, AuthorizedTraderID)


		WriteStringDictionary(oWriter, ExtraDetail)

		' The two average-price enums go out as variable-length 7-bit integers rather than fixed
		' Int32s, so they must be read back with Read7BitInt.
		Write7BitInt(oWriter, CInt(AvgPriceIndicator))

		Message.WriteShortString(oWriter, AvgPriceGroupID)

		Write7BitInt(oWriter, CInt(ClearingTradePriceType))

		Return oStream.ToArray

	End Function					' BuildMessageBytes

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)
		' The AccountID is upper-cased on read but written as stored, so an ID built as "abc"
		' arrives as "ABC"; ExecutingGroupID below is treated the same way.
		AccountID = UCase(oReader.ReadString)

		ExchangeID = oReader.ReadString

		CTI = oReader.ReadInt32

		Origin = oReader.ReadInt32

		AccountCode = oReader.ReadInt32

		MemberAllocation = oReader.ReadString

		TraderAllocation = oReader.ReadString

		CustomerReference = oReader.ReadString

		BillingFee = oReader.ReadInt32

		OmnibusAccount = oReader.ReadString

		ExecutingGroupID = UCase(oReader.ReadString)

		AlternateAccount = oReader.ReadString

		PrimaryUsers = oReader.ReadString

		SecondaryCTI = oReader.ReadInt32

		SecondaryOrigin = oReader.ReadInt32

		SecondaryAccountCode = oReader.ReadInt32

		SecondaryBillingFee = oReader.ReadInt32
		' Each "> n" test reads a field first added in version n+1. For example, a version 3
		' sender yields OpenClose and SMPID from the bytes, while AuthorizedTraderID is "",
		' ExtraDetail is empty and the average-price fields are 0 and "".
		If Me.MessageVersion > 1 Then
			OpenClose = oReader.ReadInt32
		Else
			' Version 1 data carries no OpenClose, and it defaults to 1 rather than 0.
			OpenClose = 1
		End If
		If Me.MessageVersion > 2 Then
			SMPID = ReadShortString(oReader)
		Else
			SMPID = ""
		End If
		If Me.MessageVersion > 3 Then
			AuthorizedTraderID = ReadShortString(oReader)
		Else
			AuthorizedTraderID = ""
		End If
		If Me.MessageVersion > 4 Then
			ExtraDetail = ReadStringDictionary(oReader)
		Else
			ExtraDetail = New Dictionary(Of String, String)()
		End If
		' Version 6 added three fields together, and they are read in the order BuildMessageBytes
		' writes them.
		If Me.MessageVersion > 5 Then
			AvgPriceIndicator = Read7BitInt(oReader)
			AvgPriceGroupID = Message.ReadShortString(oReader)
			ClearingTradePriceType = Read7BitInt(oReader)
		Else
			AvgPriceIndicator = 0
			AvgPriceGroupID = ""
			ClearingTradePriceType = 0
		End If
	End Sub					' ParseMessageBytes

	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As New XmlDocument
		Dim oRootNode As XmlNode

		' The root element is named after the MessageType value, and every scalar field becomes an
		' attribute of it.
		oRootNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

		oDoc.AppendChild(oRootNode)

		XMLUtil.SaveAttribute(oRootNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(oRootNode, "ExchangeID", ExchangeID)
		XMLUtil.SaveAttribute(oRootNode, "CTI", CTI.ToString)
		XMLUtil.SaveAttribute(oRootNode, "Origin", Origin.ToString)
		XMLUtil.SaveAttribute(oRootNode, "AccountCode", AccountCode.ToString)
		XMLUtil.SaveAttribute(oRootNode, "MemberAllocation", MemberAllocation)
		XMLUtil.SaveAttribute(oRootNode, "TraderAllocation", TraderAllocation)
		XMLUtil.SaveAttribute(oRootNode, "CustomerReference", CustomerReference)
		XMLUtil.SaveAttribute(oRootNode, "BillingFee", BillingFee.ToString)
		XMLUtil.SaveAttribute(oRootNode, "OmnibusAccount", OmnibusAccount)
		XMLUtil.SaveAttribute(oRootNode, "ExecutingGroupID", ExecutingGroupID)
		XMLUtil.SaveAttribute(oRootNode, "AlternateAccount", AlternateAccount)
		XMLUtil.SaveAttribute(oRootNode, "PrimaryUsers", PrimaryUsers)
		XMLUtil.SaveAttribute(oRootNode, "SecondaryCTI", SecondaryCTI.ToString)
		XMLUtil.SaveAttribute(oRootNode, "SecondaryOrigin", SecondaryOrigin.ToString)
		XMLUtil.SaveAttribute(oRootNode, "SecondaryAccountCode", SecondaryAccountCode.ToString)
		XMLUtil.SaveAttribute(oRootNode, "SecondaryBillingFee", SecondaryBillingFee.ToString)
		XMLUtil.SaveAttribute(oRootNode, "OpenClose", OpenClose.ToString)
		XMLUtil.SaveAttribute(oRootNode, "SMPID", SMPID)
		XMLUtil.SaveAttribute(oRootNode, "AuthorizedTraderID", AuthorizedTraderID)

		' These two enums are saved as their integer values via CInt, unlike the other enums
		' above, which are saved by name.
		XMLUtil.SaveAttribute(oRootNode, "AvgPriceIndicator", CInt(AvgPriceIndicator))
		XMLUtil.SaveAttribute(oRootNode, "AvgPriceGroupID", AvgPriceGroupID)
		XMLUtil.SaveAttribute(oRootNode, "ClearingTradePriceType", CInt(ClearingTradePriceType))


		' The ExtraDetail element is always added, even when empty, with one Detail child holding
		' Key and Value attributes per dictionary entry.
		Dim oListNode = oDoc.CreateNode(XmlNodeType.Element, "ExtraDetail", "")
		oRootNode.AppendChild(oListNode)
		For Each oKeyValue As KeyValuePair(Of String, String) In ExtraDetail
			Dim oNode = oDoc.CreateNode(XmlNodeType.Element, "Detail", "")
			oListNode.AppendChild(oNode)

			XMLUtil.SaveAttribute(oNode, "Key", oKeyValue.Key)
			XMLUtil.SaveAttribute(oNode, "Value", oKeyValue.Value)

		Next

		' Only the root element's markup is returned, with no XML declaration.
		Return oRootNode.OuterXml

	End Function					' BuildMessageXML

End Class					' MsgAccountInstruction
