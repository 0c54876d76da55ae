' Holds the fields of a Eurex ETI new order (single or multi-leg) and converts them between object
' fields, a fixed binary layout for message version 140, and an XML trace element. InitMessageData
' resets the fields and gives the one non-nullable byte its default. BuildMessageBytes writes the
' request header, the fixed body and the LegOrds repeating group in a set order. ParseMessageBytes
' reads them back in that same order, so a field, width or pad changed in one must be changed in
' the other. Any message version other than 140 is rewritten to 140 and the build or parse is run
' again.
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Eurex ETI New Order Single or Multi Leg message
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETINewOrderSingleOrMultileg
    Inherits MsgEurexETIBase

#Region "Member Variables"

    ''' <summary>
    ''' Most numeric fields are Nullable so an unset value is held as Nothing; how Nothing reaches
    ''' the wire is left to the ETIWrite helpers.
    ''' </summary>
    Public ClOrdID As UInt64?
    Public StopPx As Double?
    Public PartyIDClientID As UInt64?
    Public ExecutingTrader As UInt64?
    Public MatchInstCrossID As UInt32?
    Public ExpireDate As UInt32?
    Public TradingSessionSubID As Byte?
    ''' <summary>
    ''' This is the only plain Byte among the numeric fields, so it can never be Nothing; it
    ''' defaults to 100, and parsing keeps the current value when the read yields Nothing.
    ''' </summary>
    Public SelfMatchPreventionInstruction As Byte
    Public CrossMatchInstruction As Byte?
    Public ApplSeqIndicator As Byte?
    Public OrdType As Byte?
    Public PriceValidityCheckType As Byte?
    Public ValueCheckTypeValue As Byte?
    Public OrderOrigination As Byte?
    ''' <summary>
    ''' String fields have fixed widths on the wire, set by the width arguments in BuildMessageBytes
    ''' and ParseMessageBytes (5 characters here); both methods must use the same width.
    ''' </summary>
    Public PartyIDTakeUpTradingFirm As String
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    Public Account As String
    Public PartyIDPositionAccount As String
    Public PositionEffect As Char?
    Public PartyIDLocationID As String
    Public CustOrderHandlingInst As String
    Public ComplianceText As String
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    Public FIXClOrdID As String
    Public PartyEndClientIdentification As String
    Public ExecutingTraderQualifier As Byte?
    Public PartyIDInvestmentDecisionMakerQualifier As Byte?
    Public OrderAttributeRiskReduction As Byte?
    Public PartyIDInvestmentDecisionMaker As UInt64?
    Public OrderAttributeLiquidityProvision As Byte?
    Public TradingCapacity As Byte?
    Public ProductComplex As Byte?
    Public MarketSegmentID As Int32?
    Public SecurityID As Int64?
    Public OrderQty As Double?
    Public Price As Double?
    Public Side As Byte?
    Public ExecInst As Byte?
    Public TimeInForce As Byte?
    Public CheckSumCorrection As UInt16?
    ''' <summary>
    ''' Repeating leg group. Its count is sent as one byte through Convert.ToByte, so more than 255
    ''' legs raises an OverflowException while building.
    ''' </summary>
    Public LegOrds As List(Of ETILegOrd)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates an empty message of this type in the Order category, for filling in and sending.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETINewOrderSingleorMultiLeg, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Creates the message from received bytes for the given version; the version chooses the
    ''' layout in ParseMessageBytes.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETINewOrderSingleorMultiLeg, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Initialize member variables
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub InitMessageData()
        ' The base fields are reset before this class's own fields.
        MyBase.InitMessageData()
        ClOrdID = Nothing
        StopPx = Nothing
        PartyIDClientID = Nothing
        ExecutingTrader = Nothing
        MatchInstCrossID = Nothing
        ExpireDate = Nothing
        TradingSessionSubID = Nothing
        ' Unlike its nullable neighbours, this field starts at the fixed value 100, so it is
        ' written as 100 unless a caller sets another value.
        SelfMatchPreventionInstruction = 100
        ' CrossMatchInstruction starts at 0 rather than Nothing, unlike the other nullable bytes.
        CrossMatchInstruction = 0
        ApplSeqIndicator = Nothing
        OrdType = Nothing
        PriceValidityCheckType = Nothing
        ValueCheckTypeValue = Nothing
        OrderOrigination = Nothing
        PartyIDTakeUpTradingFirm = Nothing
        PartyIDOrderOriginationFirm = Nothing
        PartyIDBeneficiary = Nothing
        Account = Nothing
        PartyIDPositionAccount = Nothing
        PositionEffect = Nothing
        PartyIDLocationID = Nothing
        CustOrderHandlingInst = Nothing
        ComplianceText = Nothing
        FreeText1 = Nothing
        FreeText2 = Nothing
        FreeText3 = Nothing
        FIXClOrdID = Nothing
        PartyEndClientIdentification = Nothing
        ExecutingTraderQualifier = Nothing
        PartyIDInvestmentDecisionMakerQualifier = Nothing
        OrderAttributeRiskReduction = Nothing
        PartyIDInvestmentDecisionMaker = Nothing
        OrderAttributeLiquidityProvision = Nothing
        TradingCapacity = Nothing
        ProductComplex = Nothing
        MarketSegmentID = Nothing
        SecurityID = Nothing
        OrderQty = Nothing
        Price = Nothing
        Side = Nothing
        ExecInst = Nothing
        TimeInForce = Nothing
        CheckSumCorrection = Nothing
        ' A fresh empty list lets BuildMessageXML and BuildMessageBytes iterate without a null
        ' check. ParseMessageBytes only appends, so legs from an earlier parse stay in the list
        ' unless this reset runs first.
        LegOrds = New List(Of ETILegOrd)
    End Sub

    ''' <summary>
    ''' Build Message Data
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function BuildMessageBytes() As Byte()

        ' Output goes to an in-memory buffer; the writer encodes text as UTF8.
        Dim oMemStream As New MemoryStream()
        Dim oWriter As New BinaryWriter(oMemStream, System.Text.Encoding.UTF8)

        ' Version 140 is the only layout handled; other versions fall through to the Case Else
        ' branch.
        Select Case MessageVersion
            Case 140
                ' The header comes first, then the body in exact wire order. Each call here has a
                ' matching read at the same position in ParseMessageBytes.
                WriteRequestHeader(oWriter)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWritePriceType(oWriter, StopPx)
                ETIWriteUInt64(oWriter, PartyIDClientID)
                ETIWriteUInt64(oWriter, ExecutingTrader)
                ETIWriteUInt32(oWriter, MatchInstCrossID)
                ETIWriteLocalMktDate(oWriter, ExpireDate)
                ETIWriteUInt8(oWriter, TradingSessionSubID)
                ' Passed as a plain Byte, so a value is always present here, 100 by default.
                ETIWriteUInt8(oWriter, SelfMatchPreventionInstruction)
                ETIWriteUInt8(oWriter, CrossMatchInstruction)
                ETIWriteUInt8(oWriter, ApplSeqIndicator)
                ETIWriteUInt8(oWriter, OrdType)
                ETIWriteUInt8(oWriter, PriceValidityCheckType)
                ETIWriteUInt8(oWriter, ValueCheckTypeValue)
                ETIWriteUInt8(oWriter, OrderOrigination)
                ETIWriteString(oWriter, PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(oWriter, PartyIDOrderOriginationFirm, 7)
                ETIWriteString(oWriter, PartyIDBeneficiary, 9)
                ETIWriteString(oWriter, Account, 2)
                ETIWriteString(oWriter, PartyIDPositionAccount, 32)
                ETIWriteChar(oWriter, PositionEffect)
                ETIWriteString(oWriter, PartyIDLocationID, 2)
                ETIWriteString(oWriter, CustOrderHandlingInst, 1)
                ETIWriteString(oWriter, ComplianceText, 20)
                ETIWriteString(oWriter, FreeText1, 12)
                ETIWriteString(oWriter, FreeText2, 12)
                ETIWriteString(oWriter, FreeText3, 12)
                ETIWriteString(oWriter, FIXClOrdID, 20)
                ETIWriteString(oWriter, PartyEndClientIdentification, 20)
                ETIWriteUInt8(oWriter, ExecutingTraderQualifier)
                ETIWriteUInt8(oWriter, PartyIDInvestmentDecisionMakerQualifier)
                ETIWriteUInt8(oWriter, OrderAttributeRiskReduction)
                ' These pad bytes are part of the fixed layout; dropping or resizing them shifts
                ' every later field and breaks parsing on the other side.
                ETIWritePad(oWriter, 2)
                ETIWriteUInt64(oWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt8(oWriter, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(oWriter, TradingCapacity)
                ETIWriteUInt8(oWriter, ProductComplex)
                ' The leg count goes in the middle of the body, but the leg entries themselves
                ' follow after the final pad. For example, 2 legs write the byte 2 here and two
                ' leg entries at the end.
                ETIWriteCounter8(oWriter, Convert.ToByte(LegOrds.Count))
                ETIWriteInt32(oWriter, MarketSegmentID)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteQty(oWriter, OrderQty)
                ETIWritePriceType(oWriter, Price)
                ETIWriteUInt8(oWriter, Side)
                ETIWriteUInt8(oWriter, ExecInst)
                ETIWriteUInt8(oWriter, TimeInForce)
                ' A single pad byte, mirrored by ETIReadPad(oReader, 1) during parsing.
                ETIWritePad(oWriter, 1)
                ETIWriteUInt16(oWriter, CheckSumCorrection)
                ETIWritePad(oWriter, 2)
                ' Each leg is a fixed-size entry: a 2-character account, a position effect
                ' character, then 5 pad bytes.
                For Each oLegOrd As ETILegOrd In LegOrds
                    ETIWriteString(oWriter, oLegOrd.LegAccount, 2)
                    ETIWriteChar(oWriter, oLegOrd.LegPositionEffect)
                    ETIWritePad(oWriter, 5)
                Next
            ' Forces version 140 and builds again; the recursive call matches Case 140, so it
            ' recurses only once. The change to MessageVersion persists on the object.
            Case Else
                MessageVersion = 140
                Return BuildMessageBytes()
        End Select

        ' Returns everything written to the buffer as a new byte array.
        Return oMemStream.ToArray()

    End Function

    ''' <summary>
    ''' Parse Message Data
    ''' </summary>
    ''' <param name="pbData">Message data to parse</param>
    ''' <remarks></remarks>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())

        ' Reads the received bytes in order through a UTF8 reader; every read advances the stream
        ' position.
        Dim oMemStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 140
                ' The header must be consumed first so the body reads start at the correct offset.
                ReadRequestHeader(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                StopPx = ETIReadPriceType(oReader)
                PartyIDClientID = ETIReadUInt64(oReader)
                ExecutingTrader = ETIReadUInt64(oReader)
                MatchInstCrossID = ETIReadUInt32(oReader)
                ExpireDate = ETIReadLocalMktDate(oReader)
                TradingSessionSubID = ETIReadUInt8(oReader)
                ' When the read yields Nothing, GetValueOrDefault keeps the value already in the
                ' field, normally 100 after InitMessageData.
                SelfMatchPreventionInstruction = ETIReadUInt8(oReader).GetValueOrDefault(SelfMatchPreventionInstruction)
                CrossMatchInstruction = ETIReadUInt8(oReader)
                ApplSeqIndicator = ETIReadUInt8(oReader)
                OrdType = ETIReadUInt8(oReader)
                PriceValidityCheckType = ETIReadUInt8(oReader)
                ValueCheckTypeValue = ETIReadUInt8(oReader)
                OrderOrigination = ETIReadUInt8(oReader)
                PartyIDTakeUpTradingFirm = ETIReadString(oReader, 5)
                PartyIDOrderOriginationFirm = ETIReadString(oReader, 7)
                PartyIDBeneficiary = ETIReadString(oReader, 9)
                Account = ETIReadString(oReader, 2)
                PartyIDPositionAccount = ETIReadString(oReader, 32)
                PositionEffect = ETIReadChar(oReader)
                PartyIDLocationID = ETIReadString(oReader, 2)
                CustOrderHandlingInst = ETIReadString(oReader, 1)
                ComplianceText = ETIReadString(oReader, 20)
                FreeText1 = ETIReadString(oReader, 12)
                FreeText2 = ETIReadString(oReader, 12)
                FreeText3 = ETIReadString(oReader, 12)
                FIXClOrdID = ETIReadString(oReader, 20)
                PartyEndClientIdentification = ETIReadString(oReader, 20)
                ExecutingTraderQualifier = ETIReadUInt8(oReader)
                PartyIDInvestmentDecisionMakerQualifier = ETIReadUInt8(oReader)
                OrderAttributeRiskReduction = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 2)
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(oReader)
                OrderAttributeLiquidityProvision = ETIReadUInt8(oReader)
                TradingCapacity = ETIReadUInt8(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                ' The count is kept in a local variable because the leg entries appear only after
                ' the remaining body fields and padding.
                Dim bCounterNumInGrp As Byte? = ETIReadCounter8(oReader)
                MarketSegmentID = ETIReadInt32(oReader)
                SecurityID = ETIReadInt64(oReader)
                OrderQty = ETIReadQty(oReader)
                Price = ETIReadPriceType(oReader)
                Side = ETIReadUInt8(oReader)
                ExecInst = ETIReadUInt8(oReader)
                TimeInForce = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 1)
                ' CheckSumCorrection sits between a 1-byte pad and a 2-byte pad, matching
                ' BuildMessageBytes.
                CheckSumCorrection = ETIReadUInt16(oReader)
                ETIReadPad(oReader, 2)
                ' Loops once per leg. A count of 3 gives i from 0 to 2; a count of 0 gives 0 To
                ' -1, so no legs are read.
                For i As Integer = 0 To Convert.ToInt32(bCounterNumInGrp) - 1
                    Dim oLegOrd As New ETILegOrd
                    ' The leg is added to the list before its fields are filled; it is the same
                    ' object, so the values set next appear in the list.
                    LegOrds.Add(oLegOrd)
                    oLegOrd.LegAccount = ETIReadString(oReader, 2)
                    oLegOrd.LegPositionEffect = ETIReadChar(oReader)
                    ' Skips the 5 pad bytes after each leg, so the next leg starts at its own
                    ' fixed offset.
                    ETIReadPad(oReader, 5)
                Next
            ' Same fallback as in building: forces version 140 and parses the same bytes again,
            ' which recurses only once.
            Case Else
                MessageVersion = 140
                ParseMessageBytes(pbData)
        End Select

    End Sub

    ''' <summary>
    ''' Build XML Data
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function BuildMessageXML() As String

        ' Builds a one-element XML document for tracing; fields become attributes on that element.
        Dim oXMLDocument As New System.Xml.XmlDocument
        ' The root element is named after the MessageType value, with no namespace.
        Dim oXMLNode As System.Xml.XmlNode = oXMLDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oXMLDocument.AppendChild(oXMLNode)

        ' Header attributes come first, followed by the body fields in wire order.
        TraceRequestHeader(oXMLNode)
        XMLUtil.SaveAttribute(oXMLNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(oXMLNode, "StopPx", StopPx)
        XMLUtil.SaveAttribute(oXMLNode, "PartyIDClientID", PartyIDClientID)
        XMLUtil.SaveAttribute(oXMLNode, "ExecutingTrader", ExecutingTrader)
        XMLUtil.SaveAttribute(oXMLNode, "MatchInstCrossID", MatchInstCrossID)
        XMLUtil.SaveAttribute(oXMLNode, "ExpireDate", ExpireDate)
        XMLUtil.SaveAttribute(oXMLNode, "TradingSessionSubID", TradingSessionSubID)
        XMLUtil.SaveAttribute(oXMLNode, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction)
        XMLUtil.SaveAttribute(oXMLNode, "CrossMatchInstruction", CrossMatchInstruction)
        XMLUtil.SaveAttribute(oXMLNode, "ApplSeqIndicator", ApplSeqIndicator)
        XMLUtil.SaveAttribute(oXMLNode, "OrdType", OrdType)
        XMLUtil.SaveAttribute(oXMLNode, "PriceValidityCheckType", PriceValidityCheckType)
        XMLUtil.SaveAttribute(oXMLNode, "ValueCheckTypeValue", ValueCheckTypeValue)
        XMLUtil.SaveAttribute(oXMLNode, "OrderOrigination", OrderOrigination)
        XMLUtil.SaveAttribute(oXMLNode, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(oXMLNode, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(oXMLNode, "PartyIDBeneficiary", PartyIDBeneficiary)
        XMLUtil.SaveAttribute(oXMLNode, "Account", Account)
        XMLUtil.SaveAttribute(oXMLNode, "PartyIDPositionAccount", PartyIDPositionAccount)
        XMLUtil.SaveAttribute(oXMLNode, "PositionEffect", PositionEffect)
        XMLUtil.SaveAttribute(oXMLNode, "PartyIDLocationID", PartyIDLocationID)
        XMLUtil.SaveAttribute(oXMLNode, "CustOrderHandlingInst", CustOrderHandlingInst)
        XMLUtil.SaveAttribute(oXMLNode, "ComplianceText", ComplianceText)
        XMLUtil.SaveAttribute(oXMLNode, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute(oXMLNode, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute(oXMLNode, "FreeText3", FreeText3)
        XMLUtil.SaveAttribute(oXMLNode, "FIXClOrdID", FIXClOrdID)
        XMLUtil.SaveAttribute(oXMLNode, "PartyEndClientIdentification", PartyEndClientIdentification)
        XMLUtil.SaveAttribute(oXMLNode, "ExecutingTraderQualifier", ExecutingTraderQualifier)
        XMLUtil.SaveAttribute(oXMLNode, "PartyIDInvestmentDecisionMakerQualifier", PartyIDInvestmentDecisionMakerQualifier)
        XMLUtil.SaveAttribute(oXMLNode, "OrderAttributeRiskReduction", OrderAttributeRiskReduction)
        XMLUtil.SaveAttribute(oXMLNode, "PartyIDInvestmentDecisionMaker", PartyIDInvestmentDecisionMaker)
        XMLUtil.SaveAttribute(oXMLNode, "OrderAttributeLiquidityProvision", OrderAttributeLiquidityProvision)
        XMLUtil.SaveAttribute(oXMLNode, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute(oXMLNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(oXMLNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(oXMLNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oXMLNode, "OrderQty", OrderQty)
        XMLUtil.SaveAttribute(oXMLNode, "Price", Price)
        XMLUtil.SaveAttribute(oXMLNode, "Side", Side)
        XMLUtil.SaveAttribute(oXMLNode, "ExecInst", ExecInst)
        XMLUtil.SaveAttribute(oXMLNode, "TimeInForce", TimeInForce)
        XMLUtil.SaveAttribute(oXMLNode, "CheckSumCorrection", CheckSumCorrection)
        ' Each leg becomes a LegOrd child element, in list order, with its account and position
        ' effect as attributes.
        For Each oLegOrd As ETILegOrd In LegOrds
            Dim oNodeLegOrd As System.Xml.XmlNode = oXMLDocument.CreateNode(System.Xml.XmlNodeType.Element, "LegOrd", "")
            oXMLNode.AppendChild(oNodeLegOrd)
            XMLUtil.SaveAttribute(oNodeLegOrd, "LegAccount", oLegOrd.LegAccount)
            XMLUtil.SaveAttribute(oNodeLegOrd, "LegPositionEffect", oLegOrd.LegPositionEffect)
        Next
        ' Returns the markup of the root element alone as a string.
        Return oXMLNode.OuterXml

    End Function

#End Region

    ''' <summary>
    ''' Property if message can use MsgSeqNum
    ''' </summary>
    ''' <value>True if message uses MsgSeqNum</value>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Always True for this message type: it always uses MsgSeqNum.
            Return True
        End Get
    End Property

End Class
