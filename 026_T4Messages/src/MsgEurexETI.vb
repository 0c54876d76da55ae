' Encodes, decodes and traces three cancel-order messages: a response reporting a cancelled
' order's state and two requests asking for a cancel. Each class inherits MsgEurexETIBase and
' keeps its wire fields as public members. Each overrides InitMessageData, BuildMessageBytes,
' ParseMessageBytes and BuildMessageXML, which clear, write, read and trace those fields.
' MessageVersion selects the byte layout, so writer and reader must use the same field order and
' pad counts for each version or later offsets drift. The response uses the ME response header and
' the requests use the request header, with the matching trace method in the XML.
Imports T4

Imports System.IO
Imports System.Xml
Imports System.Text

#Region " Enumerations "


#End Region


#Region " Messsage Structures "



#End Region


#Region " Request Messages "


''' <summary>
''' Message Class MsgEurexETICancelOrderResponse - Implements a MsgEurexETI message.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETICancelOrderResponse
	Inherits MsgEurexETIBase

#Region " Constructors "

	''' <summary>
	''' Parameterless form for a message whose fields are set by the caller and then encoded; type
	''' and category are fixed for this class.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.EurexETICancelOrderResponse, MessageCategory.Order)
	End Sub


	'constructor used when message will be parsed
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		' Hands the wire version and raw body to the base constructor; that version later selects
		' the Case used by ParseMessageBytes and BuildMessageBytes.
		MyBase.New(MessageType.EurexETICancelOrderResponse, MessageCategory.Order, piMessageVersion, pbData)
	End Sub


#End Region


#Region " Loop Counters "



#End Region


#Region " Property variables "


	''' <summary>
	''' Every field is nullable, so a member that the active version's layout does not carry can
	''' stay Nothing rather than hold a zero that looks real.
	''' </summary>
	Public OrderID As Nullable(Of ULong)
	Public ClOrdID As Nullable(Of ULong)
	Public OrigClOrdID As Nullable(Of ULong)
	Public SecurityID As Nullable(Of Long)
	''' <summary>
	''' Held as a DateTime and moved through the UTC timestamp helpers in both directions, so
	''' changing its type means changing both helper calls together.
	''' </summary>
	Public ExecID As Nullable(Of DateTime)
	''' <summary>
	''' CumQty and CxlQty go through the quantity helpers as Double values, not through the integer
	''' helpers.
	''' </summary>
	Public CumQty As Nullable(Of Double)
	Public CxlQty As Nullable(Of Double)
	Public OrdStatus As Nullable(Of Char)
	Public ExecType As Nullable(Of Char)
	Public ExecRestatementReason As Nullable(Of UShort)
	Public ProductComplex As Nullable(Of Byte)
	''' <summary>
	''' Carried only by versions 70 through 140; parsing any older version leaves it unassigned.
	''' </summary>
	Public TransactionDelayIndicator As Nullable(Of Byte)


#End Region


#Region " Overrides "


	Protected Overrides Sub InitMessageData()

		' The base resets its own state first, then this class clears its body fields.
		MyBase.InitMessageData()

		' Parsing assigns only the fields in the current version's layout, so this reset is what
		' leaves the others Nothing instead of holding older values.
		OrderID = Nothing
		ClOrdID = Nothing
		OrigClOrdID = Nothing
		SecurityID = Nothing
		ExecID = Nothing
		CumQty = Nothing
		CxlQty = Nothing
		OrdStatus = Nothing
		ExecType = Nothing
		ExecRestatementReason = Nothing
		ProductComplex = Nothing
		TransactionDelayIndicator = Nothing

	End Sub


	Protected Overrides Function BuildMessageBytes() As Byte()

		' The stream grows as fields are written, and its whole contents become the returned body.
		Dim objMemStream As New MemoryStream()
		Dim objBinaryWriter As New BinaryWriter(objMemStream, Encoding.UTF8)

		' Each Case is one wire layout shared exactly by every version it lists; ParseMessageBytes
		' must group the same versions the same way.
		Select Case MessageVersion

		  Case 1

			' The header is written first so the body starts at the offset the reader expects
			' after ReadResponseHeaderME.
			WriteResponseHeaderME(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			ETIWriteInt64(objBinaryWriter, SecurityID)
			ETIWriteUTCTimestamp(objBinaryWriter, ExecID)
			ETIWriteQty(objBinaryWriter, CumQty)
			ETIWriteQty(objBinaryWriter, CxlQty)
			ETIWriteChar(objBinaryWriter, OrdStatus)
			ETIWriteChar(objBinaryWriter, ExecType)
			ETIWriteUInt16(objBinaryWriter, ExecRestatementReason)
			ETIWriteUInt8(objBinaryWriter, ProductComplex)
			ETIWritePad(objBinaryWriter, 3)


		  ' Field order and pad count here are identical to version 1.
		  Case 2, 25, 30, 40, 50, 60, 61

			WriteResponseHeaderME(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			ETIWriteInt64(objBinaryWriter, SecurityID)
			ETIWriteUTCTimestamp(objBinaryWriter, ExecID)
			ETIWriteQty(objBinaryWriter, CumQty)
			ETIWriteQty(objBinaryWriter, CxlQty)
			ETIWriteChar(objBinaryWriter, OrdStatus)
			ETIWriteChar(objBinaryWriter, ExecType)
			ETIWriteUInt16(objBinaryWriter, ExecRestatementReason)
			ETIWriteUInt8(objBinaryWriter, ProductComplex)
			ETIWritePad(objBinaryWriter, 3)


		  ' Versions 70 to 140 add one field at the end of the body.
		  Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140

			WriteResponseHeaderME(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			ETIWriteInt64(objBinaryWriter, SecurityID)
			ETIWriteUTCTimestamp(objBinaryWriter, ExecID)
			ETIWriteQty(objBinaryWriter, CumQty)
			ETIWriteQty(objBinaryWriter, CxlQty)
			ETIWriteChar(objBinaryWriter, OrdStatus)
			ETIWriteChar(objBinaryWriter, ExecType)
			ETIWriteUInt16(objBinaryWriter, ExecRestatementReason)
			ETIWriteUInt8(objBinaryWriter, ProductComplex)
			' TransactionDelayIndicator takes one of the three pad slots used by older versions,
			' so the pad below drops from 3 to 2 and the body keeps the same length.
			ETIWriteUInt8(objBinaryWriter, TransactionDelayIndicator)
			ETIWritePad(objBinaryWriter, 2)

		End Select

		' A version that matches no Case writes nothing, not even the header, so the array
		' returned is empty.
		Return objMemStream.ToArray()

	End Function


	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		' Reads sequentially from the start of pbData; each helper advances the position, so the
		' statement order below is the layout.
		Dim objMemStream As New MemoryStream(pbData)
		Dim objBinaryReader As New BinaryReader(objMemStream, Encoding.UTF8)

		Select Case MessageVersion

		  Case 1

			' Must consume exactly what WriteResponseHeaderME wrote, or every body field is read
			' from the wrong offset.
			ReadResponseHeaderME(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			SecurityID = ETIReadInt64(objBinaryReader)
			ExecID = ETIReadUTCTimestamp(objBinaryReader)
			CumQty = ETIReadQty(objBinaryReader)
			CxlQty = ETIReadQty(objBinaryReader)
			OrdStatus = ETIReadChar(objBinaryReader)
			ExecType = ETIReadChar(objBinaryReader)
			ExecRestatementReason = ETIReadUInt16(objBinaryReader)
			ProductComplex = ETIReadUInt8(objBinaryReader)
			' Skips the 3 pad bytes written after ProductComplex.
			ETIReadPad(objBinaryReader, 3)


		  Case 2, 25, 30, 40, 50, 60, 61

			ReadResponseHeaderME(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			SecurityID = ETIReadInt64(objBinaryReader)
			ExecID = ETIReadUTCTimestamp(objBinaryReader)
			CumQty = ETIReadQty(objBinaryReader)
			CxlQty = ETIReadQty(objBinaryReader)
			OrdStatus = ETIReadChar(objBinaryReader)
			ExecType = ETIReadChar(objBinaryReader)
			ExecRestatementReason = ETIReadUInt16(objBinaryReader)
			ProductComplex = ETIReadUInt8(objBinaryReader)
			' Same layout as version 1; TransactionDelayIndicator is not assigned for these
			' versions.
			ETIReadPad(objBinaryReader, 3)


		  Case 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140

			ReadResponseHeaderME(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			SecurityID = ETIReadInt64(objBinaryReader)
			ExecID = ETIReadUTCTimestamp(objBinaryReader)
			CumQty = ETIReadQty(objBinaryReader)
			CxlQty = ETIReadQty(objBinaryReader)
			OrdStatus = ETIReadChar(objBinaryReader)
			ExecType = ETIReadChar(objBinaryReader)
			ExecRestatementReason = ETIReadUInt16(objBinaryReader)
			ProductComplex = ETIReadUInt8(objBinaryReader)
			' Read before the 2-byte pad, matching the order BuildMessageBytes uses for this
			' group.
			TransactionDelayIndicator = ETIReadUInt8(objBinaryReader)
			ETIReadPad(objBinaryReader, 2)

		End Select

	End Sub


	Protected Overrides Function BuildMessageXML() As String

		Dim objDoc As New Xml.XmlDocument()

		' The root element is named after the message type's enum name and has no namespace.
		Dim objRoot As Xml.XmlNode = objDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		objDoc.AppendChild(objRoot)

		' Header attributes are added before body attributes, so they appear first on the element.
		TraceResponseHeaderME(objRoot)


		' All body fields are saved whatever the version, including TransactionDelayIndicator for
		' versions that never carry it; how a Nothing value is rendered is decided by
		' XMLUtil.SaveAttribute.
		XMLUtil.SaveAttribute(objRoot, "OrderID", OrderID)
		XMLUtil.SaveAttribute(objRoot, "ClOrdID", ClOrdID)
		XMLUtil.SaveAttribute(objRoot, "OrigClOrdID", OrigClOrdID)
		XMLUtil.SaveAttribute(objRoot, "SecurityID", SecurityID)
		XMLUtil.SaveAttribute(objRoot, "ExecID", ExecID)
		XMLUtil.SaveAttribute(objRoot, "CumQty", CumQty)
		XMLUtil.SaveAttribute(objRoot, "CxlQty", CxlQty)
		XMLUtil.SaveAttribute(objRoot, "OrdStatus", OrdStatus)
		XMLUtil.SaveAttribute(objRoot, "ExecType", ExecType)
		XMLUtil.SaveAttribute(objRoot, "ExecRestatementReason", ExecRestatementReason)
		XMLUtil.SaveAttribute(objRoot, "ProductComplex", ProductComplex)
		XMLUtil.SaveAttribute(objRoot, "TransactionDelayIndicator", TransactionDelayIndicator)

		' Returns only the root element's markup, with no XML declaration.
		Return objRoot.OuterXml

	End Function

	''' <summary>
	''' Returns True, so any base logic keyed on UsesMsgSeqNum treats this message as sequenced.
	''' </summary>
	Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
		Get
			Return True
		End Get
	End Property


#End Region

End Class


''' <summary>
''' Message Class MsgEurexETICancelOrderSingle - Implements a MsgEurexETI message.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETICancelOrderSingle
	Inherits MsgEurexETIBase

#Region " Constructors "

	''' <summary>
	''' Parameterless form for building a request that is filled in and then encoded.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.EurexETICancelOrderSingle, MessageCategory.Order)
	End Sub


	'constructor used when message will be parsed
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		' Version and raw bytes go to the base for the parse path; the version picks one of the
		' Case groups below.
		MyBase.New(MessageType.EurexETICancelOrderSingle, MessageCategory.Order, piMessageVersion, pbData)
	End Sub


#End Region


#Region " Loop Counters "



#End Region


#Region " Property variables "


	''' <summary>
	''' Which fields reach the wire depends on the version: RegulatoryID only in 2, ComplianceID
	''' only in 25 to 50, SimpleSecurityID up to 111, SecurityID from 120, OrderOrigination from 80.
	''' </summary>
	Public OrderID As Nullable(Of ULong)
	Public ClOrdID As Nullable(Of ULong)
	Public OrigClOrdID As Nullable(Of ULong)
	Public MarketSegmentID As Nullable(Of Integer)
	Public SimpleSecurityID As Nullable(Of UInteger)
	Public SecurityID As Nullable(Of Long)
	Public TargetPartyIDSessionID As Nullable(Of UInteger)
	Public OrderOrigination As Nullable(Of Byte)
	Public RegulatoryID As Nullable(Of UInteger)
	Public ComplianceID As Nullable(Of ULong)
	''' <summary>
	''' PartyIDInvestmentDecisionMaker, ExecutingTrader and their qualifiers appear only from
	''' version 60 on.
	''' </summary>
	Public PartyIDInvestmentDecisionMaker As Nullable(Of ULong)
	Public ExecutingTrader As Nullable(Of ULong)
	Public PartyIDInvestmentDecisionMakerQualifier As Nullable(Of Byte)
	Public ExecutingTraderQualifier As Nullable(Of Byte)
	''' <summary>
	''' FIXClOrdID and ComplianceText are plain Strings, so Nothing is their empty state; on the
	''' wire each fills a slot of width 20 given to the string helpers.
	''' </summary>
	Public FIXClOrdID As String
	Public ComplianceText As String


#End Region


#Region " Overrides "


	Protected Overrides Sub InitMessageData()

		' The base clears its state first; the body fields are cleared after it.
		MyBase.InitMessageData()

		' Fields that a version's parse skips keep whatever this reset left them, normally
		' Nothing.
		OrderID = Nothing
		ClOrdID = Nothing
		OrigClOrdID = Nothing
		MarketSegmentID = Nothing
		SimpleSecurityID = Nothing
		SecurityID = Nothing
		TargetPartyIDSessionID = Nothing
		OrderOrigination = Nothing
		RegulatoryID = Nothing
		ComplianceID = Nothing
		PartyIDInvestmentDecisionMaker = Nothing
		ExecutingTrader = Nothing
		PartyIDInvestmentDecisionMakerQualifier = Nothing
		ExecutingTraderQualifier = Nothing
		FIXClOrdID = Nothing
		ComplianceText = Nothing

	End Sub


	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim objMemStream As New MemoryStream()
		Dim objBinaryWriter As New BinaryWriter(objMemStream, Encoding.UTF8)

		' Versions listed in one Case share that layout exactly, and ParseMessageBytes groups the
		' same versions the same way.
		Select Case MessageVersion

		  Case 1

			WriteRequestHeader(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			ETIWriteInt32(objBinaryWriter, MarketSegmentID)
			ETIWriteUInt32(objBinaryWriter, SimpleSecurityID)
			ETIWriteUInt32(objBinaryWriter, TargetPartyIDSessionID)
			' Version 1 ends with a pad of 4 after TargetPartyIDSessionID.
			ETIWritePad(objBinaryWriter, 4)


		  Case 2

			WriteRequestHeader(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			ETIWriteInt32(objBinaryWriter, MarketSegmentID)
			ETIWriteUInt32(objBinaryWriter, SimpleSecurityID)
			ETIWriteUInt32(objBinaryWriter, TargetPartyIDSessionID)
			' Version 2 puts RegulatoryID where version 1 has its 4 pad bytes and has no trailing
			' pad.
			ETIWriteUInt32(objBinaryWriter, RegulatoryID)


		  Case 25, 30, 40, 50

			WriteRequestHeader(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			' ComplianceID is inserted after OrigClOrdID, ahead of MarketSegmentID, not at the end
			' of the body.
			ETIWriteUInt64(objBinaryWriter, ComplianceID)
			ETIWriteInt32(objBinaryWriter, MarketSegmentID)
			ETIWriteUInt32(objBinaryWriter, SimpleSecurityID)
			ETIWriteUInt32(objBinaryWriter, TargetPartyIDSessionID)
			ETIWritePad(objBinaryWriter, 4)


		  Case 60, 61, 70, 71

			WriteRequestHeader(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			' From version 60 the two party fields follow the identifiers, while their one-byte
			' qualifiers come after TargetPartyIDSessionID.
			ETIWriteUInt64(objBinaryWriter, PartyIDInvestmentDecisionMaker)
			ETIWriteUInt64(objBinaryWriter, ExecutingTrader)
			ETIWriteInt32(objBinaryWriter, MarketSegmentID)
			ETIWriteUInt32(objBinaryWriter, SimpleSecurityID)
			ETIWriteUInt32(objBinaryWriter, TargetPartyIDSessionID)
			ETIWriteUInt8(objBinaryWriter, PartyIDInvestmentDecisionMakerQualifier)
			ETIWriteUInt8(objBinaryWriter, ExecutingTraderQualifier)
			' The trailing block here is two qualifier bytes, FIXClOrdID of width 20 and a pad of
			' 6.
			ETIWriteString(objBinaryWriter, FIXClOrdID, 20)
			ETIWritePad(objBinaryWriter, 6)


		  Case 80, 81, 90, 91

			WriteRequestHeader(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			ETIWriteUInt64(objBinaryWriter, PartyIDInvestmentDecisionMaker)
			ETIWriteUInt64(objBinaryWriter, ExecutingTrader)
			ETIWriteInt32(objBinaryWriter, MarketSegmentID)
			ETIWriteUInt32(objBinaryWriter, SimpleSecurityID)
			ETIWriteUInt32(objBinaryWriter, TargetPartyIDSessionID)
			' OrderOrigination is the one new byte in versions 80 to 91, and the pad below drops
			' from 6 to 5 to make room for it.
			ETIWriteUInt8(objBinaryWriter, OrderOrigination)
			ETIWriteUInt8(objBinaryWriter, PartyIDInvestmentDecisionMakerQualifier)
			ETIWriteUInt8(objBinaryWriter, ExecutingTraderQualifier)
			ETIWriteString(objBinaryWriter, FIXClOrdID, 20)
			ETIWritePad(objBinaryWriter, 5)


		  Case 100, 101, 110, 111

			WriteRequestHeader(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			ETIWriteUInt64(objBinaryWriter, PartyIDInvestmentDecisionMaker)
			ETIWriteUInt64(objBinaryWriter, ExecutingTrader)
			ETIWriteInt32(objBinaryWriter, MarketSegmentID)
			ETIWriteUInt32(objBinaryWriter, SimpleSecurityID)
			ETIWriteUInt32(objBinaryWriter, TargetPartyIDSessionID)
			ETIWriteUInt8(objBinaryWriter, OrderOrigination)
			ETIWriteUInt8(objBinaryWriter, PartyIDInvestmentDecisionMakerQualifier)
			ETIWriteUInt8(objBinaryWriter, ExecutingTraderQualifier)
			ETIWriteString(objBinaryWriter, FIXClOrdID, 20)
			' ComplianceText follows FIXClOrdID, and the pad drops from 5 to 1.
			ETIWriteString(objBinaryWriter, ComplianceText, 20)
			ETIWritePad(objBinaryWriter, 1)


		  Case 120, 121, 130, 140

			WriteRequestHeader(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			' From version 120 SecurityID is the fourth field and SimpleSecurityID is no longer
			' written, so parsing these versions leaves SimpleSecurityID unassigned.
			ETIWriteInt64(objBinaryWriter, SecurityID)
			ETIWriteUInt64(objBinaryWriter, PartyIDInvestmentDecisionMaker)
			ETIWriteUInt64(objBinaryWriter, ExecutingTrader)
			ETIWriteInt32(objBinaryWriter, MarketSegmentID)
			ETIWriteUInt32(objBinaryWriter, TargetPartyIDSessionID)
			ETIWriteUInt8(objBinaryWriter, OrderOrigination)
			ETIWriteUInt8(objBinaryWriter, PartyIDInvestmentDecisionMakerQualifier)
			ETIWriteUInt8(objBinaryWriter, ExecutingTraderQualifier)
			ETIWriteString(objBinaryWriter, FIXClOrdID, 20)
			ETIWriteString(objBinaryWriter, ComplianceText, 20)
			' The pad returns to 5 in this layout.
			ETIWritePad(objBinaryWriter, 5)


		  ' Version 131 uses its own layout that differs from 130 and 140.
		  Case 131

			WriteRequestHeader(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			ETIWriteInt64(objBinaryWriter, SecurityID)
			ETIWriteUInt64(objBinaryWriter, PartyIDInvestmentDecisionMaker)
			ETIWriteUInt64(objBinaryWriter, ExecutingTrader)
			ETIWriteInt32(objBinaryWriter, MarketSegmentID)
			ETIWriteUInt32(objBinaryWriter, TargetPartyIDSessionID)
			ETIWriteUInt8(objBinaryWriter, OrderOrigination)
			ETIWriteUInt8(objBinaryWriter, PartyIDInvestmentDecisionMakerQualifier)
			ETIWriteUInt8(objBinaryWriter, ExecutingTraderQualifier)
			' FIXClOrdID is not written in version 131, so ComplianceText follows the qualifiers
			' directly and the pad is 1.
			ETIWriteString(objBinaryWriter, ComplianceText, 20)
			ETIWritePad(objBinaryWriter, 1)

		End Select

		' A version matching no Case returns an empty array, with no header.
		Return objMemStream.ToArray()

	End Function


	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		' Reads pbData from its first byte; the header read below must consume exactly what
		' WriteRequestHeader wrote.
		Dim objMemStream As New MemoryStream(pbData)
		Dim objBinaryReader As New BinaryReader(objMemStream, Encoding.UTF8)

		Select Case MessageVersion

		  Case 1

			ReadRequestHeader(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			MarketSegmentID = ETIReadInt32(objBinaryReader)
			SimpleSecurityID = ETIReadUInt32(objBinaryReader)
			TargetPartyIDSessionID = ETIReadUInt32(objBinaryReader)
			ETIReadPad(objBinaryReader, 4)


		  Case 2

			ReadRequestHeader(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			MarketSegmentID = ETIReadInt32(objBinaryReader)
			SimpleSecurityID = ETIReadUInt32(objBinaryReader)
			TargetPartyIDSessionID = ETIReadUInt32(objBinaryReader)
			' No pad read follows, matching the writer's version 2 layout.
			RegulatoryID = ETIReadUInt32(objBinaryReader)


		  Case 25, 30, 40, 50

			ReadRequestHeader(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			' Read fourth, as the writer places it, before MarketSegmentID.
			ComplianceID = ETIReadUInt64(objBinaryReader)
			MarketSegmentID = ETIReadInt32(objBinaryReader)
			SimpleSecurityID = ETIReadUInt32(objBinaryReader)
			TargetPartyIDSessionID = ETIReadUInt32(objBinaryReader)
			ETIReadPad(objBinaryReader, 4)


		  Case 60, 61, 70, 71

			ReadRequestHeader(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			PartyIDInvestmentDecisionMaker = ETIReadUInt64(objBinaryReader)
			ExecutingTrader = ETIReadUInt64(objBinaryReader)
			MarketSegmentID = ETIReadInt32(objBinaryReader)
			SimpleSecurityID = ETIReadUInt32(objBinaryReader)
			TargetPartyIDSessionID = ETIReadUInt32(objBinaryReader)
			PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(objBinaryReader)
			ExecutingTraderQualifier = ETIReadUInt8(objBinaryReader)
			' The width must match the 20 used by the writer, or every later field shifts.
			FIXClOrdID = ETIReadString(objBinaryReader, 20)
			ETIReadPad(objBinaryReader, 6)


		  Case 80, 81, 90, 91

			ReadRequestHeader(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			PartyIDInvestmentDecisionMaker = ETIReadUInt64(objBinaryReader)
			ExecutingTrader = ETIReadUInt64(objBinaryReader)
			MarketSegmentID = ETIReadInt32(objBinaryReader)
			SimpleSecurityID = ETIReadUInt32(objBinaryReader)
			TargetPartyIDSessionID = ETIReadUInt32(objBinaryReader)
			OrderOrigination = ETIReadUInt8(objBinaryReader)
			PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(objBinaryReader)
			ExecutingTraderQualifier = ETIReadUInt8(objBinaryReader)
			FIXClOrdID = ETIReadString(objBinaryReader, 20)
			' Skips the 5 pad bytes that follow OrderOrigination and the qualifiers.
			ETIReadPad(objBinaryReader, 5)


		  Case 100, 101, 110, 111

			ReadRequestHeader(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			PartyIDInvestmentDecisionMaker = ETIReadUInt64(objBinaryReader)
			ExecutingTrader = ETIReadUInt64(objBinaryReader)
			MarketSegmentID = ETIReadInt32(objBinaryReader)
			SimpleSecurityID = ETIReadUInt32(objBinaryReader)
			TargetPartyIDSessionID = ETIReadUInt32(objBinaryReader)
			OrderOrigination = ETIReadUInt8(objBinaryReader)
			PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(objBinaryReader)
			ExecutingTraderQualifier = ETIReadUInt8(objBinaryReader)
			FIXClOrdID = ETIReadString(objBinaryReader, 20)
			ComplianceText = ETIReadString(objBinaryReader, 20)
			' One pad byte follows the two 20-wide strings, mirroring BuildMessageBytes.
			ETIReadPad(objBinaryReader, 1)


		  Case 120, 121, 130, 140

			ReadRequestHeader(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			' SecurityID is read here, and SimpleSecurityID is not read for versions 120 to 140.
			SecurityID = ETIReadInt64(objBinaryReader)
			PartyIDInvestmentDecisionMaker = ETIReadUInt64(objBinaryReader)
			ExecutingTrader = ETIReadUInt64(objBinaryReader)
			MarketSegmentID = ETIReadInt32(objBinaryReader)
			TargetPartyIDSessionID = ETIReadUInt32(objBinaryReader)
			OrderOrigination = ETIReadUInt8(objBinaryReader)
			PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(objBinaryReader)
			ExecutingTraderQualifier = ETIReadUInt8(objBinaryReader)
			FIXClOrdID = ETIReadString(objBinaryReader, 20)
			ComplianceText = ETIReadString(objBinaryReader, 20)
			ETIReadPad(objBinaryReader, 5)


		  Case 131

			ReadRequestHeader(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			SecurityID = ETIReadInt64(objBinaryReader)
			PartyIDInvestmentDecisionMaker = ETIReadUInt64(objBinaryReader)
			ExecutingTrader = ETIReadUInt64(objBinaryReader)
			MarketSegmentID = ETIReadInt32(objBinaryReader)
			TargetPartyIDSessionID = ETIReadUInt32(objBinaryReader)
			OrderOrigination = ETIReadUInt8(objBinaryReader)
			PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(objBinaryReader)
			ExecutingTraderQualifier = ETIReadUInt8(objBinaryReader)
			' No FIXClOrdID is read in version 131; ComplianceText comes straight after the
			' qualifiers.
			ComplianceText = ETIReadString(objBinaryReader, 20)
			ETIReadPad(objBinaryReader, 1)

		End Select

	End Sub


	Protected Overrides Function BuildMessageXML() As String

		Dim objDoc As New Xml.XmlDocument()

		Dim objRoot As Xml.XmlNode = objDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		objDoc.AppendChild(objRoot)

		' Uses the request header trace, matching the request header written in BuildMessageBytes.
		TraceRequestHeader(objRoot)


		' Every field is traced regardless of version, so fields absent from the current layout
		' are saved with whatever value they hold.
		XMLUtil.SaveAttribute(objRoot, "OrderID", OrderID)
		XMLUtil.SaveAttribute(objRoot, "ClOrdID", ClOrdID)
		XMLUtil.SaveAttribute(objRoot, "OrigClOrdID", OrigClOrdID)
		XMLUtil.SaveAttribute(objRoot, "SecurityID", SecurityID)
		XMLUtil.SaveAttribute(objRoot, "MarketSegmentID", MarketSegmentID)
		XMLUtil.SaveAttribute(objRoot, "SimpleSecurityID", SimpleSecurityID)
		XMLUtil.SaveAttribute(objRoot, "TargetPartyIDSessionID", TargetPartyIDSessionID)
		XMLUtil.SaveAttribute(objRoot, "OrderOrigination", OrderOrigination)
		XMLUtil.SaveAttribute(objRoot, "RegulatoryID", RegulatoryID)
		XMLUtil.SaveAttribute(objRoot, "ComplianceID", ComplianceID)
		XMLUtil.SaveAttribute(objRoot, "PartyIDInvestmentDecisionMaker", PartyIDInvestmentDecisionMaker)
		XMLUtil.SaveAttribute(objRoot, "ExecutingTrader", ExecutingTrader)
		XMLUtil.SaveAttribute(objRoot, "PartyIDInvestmentDecisionMakerQualifier", PartyIDInvestmentDecisionMakerQualifier)
		XMLUtil.SaveAttribute(objRoot, "ExecutingTraderQualifier", ExecutingTraderQualifier)
		XMLUtil.SaveAttribute(objRoot, "FIXClOrdID", FIXClOrdID)
		XMLUtil.SaveAttribute(objRoot, "ComplianceText", ComplianceText)

		Return objRoot.OuterXml

	End Function

	Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
		Get
			Return True
		End Get
	End Property


#End Region

End Class


''' <summary>
''' Message Class MsgEurexETICancelOrderSingleOrMultileg - Implements a MsgEurexETI message.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETICancelOrderSingleOrMultileg
	Inherits MsgEurexETIBase

#Region " Constructors "

	''' <summary>
	''' Parameterless form for building a request; MessageType.EurexETICancelOrderSingleorMultiLeg
	''' is fixed for this class.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.EurexETICancelOrderSingleorMultiLeg, MessageCategory.Order)
	End Sub


	'constructor used when message will be parsed
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		' Version and raw bytes go to the base; any version other than 140 is later forced to 140
		' by the parse method.
		MyBase.New(MessageType.EurexETICancelOrderSingleorMultiLeg, MessageCategory.Order, piMessageVersion, pbData)
	End Sub


#End Region


#Region " Loop Counters "



#End Region


#Region " Property variables "


	''' <summary>
	''' The field set and byte order match the version 120 to 140 layout of
	''' MsgEurexETICancelOrderSingle.
	''' </summary>
	Public OrderID As Nullable(Of ULong)
	Public ClOrdID As Nullable(Of ULong)
	Public OrigClOrdID As Nullable(Of ULong)
	Public SecurityID As Nullable(Of Long)
	Public PartyIDInvestmentDecisionMaker As Nullable(Of ULong)
	Public ExecutingTrader As Nullable(Of ULong)
	Public MarketSegmentID As Nullable(Of Integer)
	Public TargetPartyIDSessionID As Nullable(Of UInteger)
	Public OrderOrigination As Nullable(Of Byte)
	Public PartyIDInvestmentDecisionMakerQualifier As Nullable(Of Byte)
	Public ExecutingTraderQualifier As Nullable(Of Byte)
	Public FIXClOrdID As String
	Public ComplianceText As String


#End Region


#Region " Overrides "


	Protected Overrides Sub InitMessageData()

		' The base clears its state first; the body fields are cleared after it.
		MyBase.InitMessageData()

		OrderID = Nothing
		ClOrdID = Nothing
		OrigClOrdID = Nothing
		SecurityID = Nothing
		PartyIDInvestmentDecisionMaker = Nothing
		ExecutingTrader = Nothing
		MarketSegmentID = Nothing
		TargetPartyIDSessionID = Nothing
		OrderOrigination = Nothing
		PartyIDInvestmentDecisionMakerQualifier = Nothing
		ExecutingTraderQualifier = Nothing
		FIXClOrdID = Nothing
		ComplianceText = Nothing

	End Sub


	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim objMemStream As New MemoryStream()
		Dim objBinaryWriter As New BinaryWriter(objMemStream, Encoding.UTF8)

		' Only version 140 has a layout here; every other version goes through Case Else.
		Select Case MessageVersion


		  Case 140

			' The request header comes first, as in the single-order cancel.
			WriteRequestHeader(objBinaryWriter)


			ETIWriteUInt64(objBinaryWriter, OrderID)
			ETIWriteUInt64(objBinaryWriter, ClOrdID)
			ETIWriteUInt64(objBinaryWriter, OrigClOrdID)
			ETIWriteInt64(objBinaryWriter, SecurityID)
			ETIWriteUInt64(objBinaryWriter, PartyIDInvestmentDecisionMaker)
			ETIWriteUInt64(objBinaryWriter, ExecutingTrader)
			ETIWriteInt32(objBinaryWriter, MarketSegmentID)
			ETIWriteUInt32(objBinaryWriter, TargetPartyIDSessionID)
			ETIWriteUInt8(objBinaryWriter, OrderOrigination)
			ETIWriteUInt8(objBinaryWriter, PartyIDInvestmentDecisionMakerQualifier)
			ETIWriteUInt8(objBinaryWriter, ExecutingTraderQualifier)
			ETIWriteString(objBinaryWriter, FIXClOrdID, 20)
			ETIWriteString(objBinaryWriter, ComplianceText, 20)
			' The pad of 5 follows the two 20-wide strings, as in versions 120 to 140 of the
			' single-order cancel.
			ETIWritePad(objBinaryWriter, 5)

		  Case Else

			' The version is rewritten on the instance itself, so after a build MessageVersion
			' reports 140; for example a message created as version 130 is encoded with the 140
			' layout.
			MessageVersion = 140

			' The retry matches Case 140 on its first step, so the recursion ends at one level;
			' the stream and writer made in this call go unused.
			Return BuildMessageBytes()

		End Select

		Return objMemStream.ToArray()

	End Function


	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		' A fresh stream over pbData, positioned at its first byte.
		Dim objMemStream As New MemoryStream(pbData)
		Dim objBinaryReader As New BinaryReader(objMemStream, Encoding.UTF8)

		Select Case MessageVersion


		  Case 140

			' Must consume exactly what WriteRequestHeader wrote before the body fields start.
			ReadRequestHeader(objBinaryReader)


			OrderID = ETIReadUInt64(objBinaryReader)
			ClOrdID = ETIReadUInt64(objBinaryReader)
			OrigClOrdID = ETIReadUInt64(objBinaryReader)
			SecurityID = ETIReadInt64(objBinaryReader)
			PartyIDInvestmentDecisionMaker = ETIReadUInt64(objBinaryReader)
			ExecutingTrader = ETIReadUInt64(objBinaryReader)
			MarketSegmentID = ETIReadInt32(objBinaryReader)
			TargetPartyIDSessionID = ETIReadUInt32(objBinaryReader)
			OrderOrigination = ETIReadUInt8(objBinaryReader)
			PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(objBinaryReader)
			ExecutingTraderQualifier = ETIReadUInt8(objBinaryReader)
			FIXClOrdID = ETIReadString(objBinaryReader, 20)
			ComplianceText = ETIReadString(objBinaryReader, 20)
			ETIReadPad(objBinaryReader, 5)

		  Case Else

			' Forces version 140 on the instance, as the build path does.
			MessageVersion = 140
			' Re-parses the same pbData through a new stream from offset 0; the stream above was
			' never read from, so nothing is skipped.
			ParseMessageBytes(pbData)

		End Select

	End Sub


	Protected Overrides Function BuildMessageXML() As String

		Dim objDoc As New Xml.XmlDocument()

		Dim objRoot As Xml.XmlNode = objDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		objDoc.AppendChild(objRoot)

		' Request header trace, matching the header this class writes and reads.
		TraceRequestHeader(objRoot)


		' All fields are traced; since only the 140 layout exists, each is carried by that layout.
		XMLUtil.SaveAttribute(objRoot, "OrderID", OrderID)
		XMLUtil.SaveAttribute(objRoot, "ClOrdID", ClOrdID)
		XMLUtil.SaveAttribute(objRoot, "OrigClOrdID", OrigClOrdID)
		XMLUtil.SaveAttribute(objRoot, "SecurityID", SecurityID)
		XMLUtil.SaveAttribute(objRoot, "PartyIDInvestmentDecisionMaker", PartyIDInvestmentDecisionMaker)
		XMLUtil.SaveAttribute(objRoot, "ExecutingTrader", ExecutingTrader)
		XMLUtil.SaveAttribute(objRoot, "MarketSegmentID", MarketSegmentID)
		XMLUtil.SaveAttribute(objRoot, "TargetPartyIDSessionID", TargetPartyIDSessionID)
		XMLUtil.SaveAttribute(objRoot, "OrderOrigination", OrderOrigination)
		XMLUtil.SaveAttribute(objRoot, "PartyIDInvestmentDecisionMakerQualifier", PartyIDInvestmentDecisionMakerQualifier)
		XMLUtil.SaveAttribute(objRoot, "ExecutingTraderQualifier", ExecutingTraderQualifier)
		XMLUtil.SaveAttribute(objRoot, "FIXClOrdID", FIXClOrdID)
		XMLUtil.SaveAttribute(objRoot, "ComplianceText", ComplianceText)

		Return objRoot.OuterXml

	End Function

	''' <summary>
	''' Returns True, as the other two message classes here do.
	''' </summary>
	Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
		Get
			Return True
		End Get
	End Property


#End Region

End Class




#End Region
