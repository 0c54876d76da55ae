' Encodes, decodes and traces an order message made of a fixed block of identifiers, parties,
' prices and flags, followed by a variable list of leg records. BuildMessageBytes writes the
' request header, then every scalar field in a fixed order with explicit string widths and pad
' bytes, then one record per leg. ParseMessageBytes reads the same sequence back into the fields,
' so the two methods must change together. BuildMessageXML renders the same values as attributes,
' with one LegOrd child per leg. Only layout 140 exists, and any other MessageVersion is rewritten
' to 140 before building or parsing.
Imports System.IO
Imports System.Text
Imports System.Xml

<System.CLSCompliant(False)> Public Class MsgEurexETIReplaceOrderSingleOrMultileg
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Creates a message for filling in and sending; both constructors pass the same message type
    ''' and the order category.
    ''' </summary>
    Sub New()
        MyBase.New(MessageType.EurexETIReplaceOrderSingleorMultiLeg, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Wraps received bytes together with the version they were sent under; ParseMessageBytes uses
    ''' that version to pick its layout, and an unknown version falls back to 140.
    ''' </summary>
    Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIReplaceOrderSingleorMultiLeg, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets every field to Nothing after the base reset, except LegOrds, which gets a fresh empty
    ''' list so that BuildMessageBytes can take its Count and ParseMessageBytes can append to it
    ''' without a null check.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        StopPx = Nothing
        PartyIDClientID = Nothing
        ExecutingTrader = Nothing
        MatchInstCrossID = Nothing
        ExpireDate = Nothing
        TargetPartyIDSessionID = Nothing
        TradingSessionSubID = Nothing
        OwnershipIndicator = Nothing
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
        PartyIDInvestmentDecisionMaker = Nothing
        OrderAttributeLiquidityProvision = Nothing
        TradingCapacity = Nothing
        ProductComplex = Nothing
        SelfMatchPreventionInstruction = Nothing
        CrossMatchInstruction = Nothing
        MarketSegmentID = Nothing
        SecurityID = Nothing
        OrderQty = Nothing
        Price = Nothing
        Side = Nothing
        ExecInst = Nothing
        TimeInForce = Nothing
        CheckSumCorrection = Nothing
        LegOrds = New List(Of ETILegOrd)
    End Sub

    ''' <summary>
    ''' Serialises the fields in wire order into a new memory stream and returns the stream's
    ''' contents. Each value goes through a helper that matches its field type, and each string
    ''' passes an explicit width argument that ParseMessageBytes must repeat exactly.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As MemoryStream = New MemoryStream
        Dim oWriter As BinaryWriter = New BinaryWriter(oMemoryStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 140
                ' From here on, the field order mirrors ParseMessageBytes one for one. Inserting,
                ' removing or reordering a write here without the matching read shifts every later
                ' field.
                WriteRequestHeader(oWriter)
                ETIWriteUInt64(oWriter, OrderID)
                ETIWriteUInt64(oWriter, ClOrdID)
                ETIWriteUInt64(oWriter, OrigClOrdID)
                ETIWritePriceType(oWriter, StopPx)
                ETIWriteUInt64(oWriter, PartyIDClientID)
                ETIWriteUInt64(oWriter, ExecutingTrader)
                ETIWriteUInt32(oWriter, MatchInstCrossID)
                ETIWriteLocalMktDate(oWriter, ExpireDate)
                ETIWriteUInt32(oWriter, TargetPartyIDSessionID)
                ETIWriteUInt8(oWriter, TradingSessionSubID)
                ETIWriteUInt8(oWriter, OwnershipIndicator)
                ETIWriteUInt8(oWriter, ApplSeqIndicator)
                ETIWriteUInt8(oWriter, OrdType)
                ETIWriteUInt8(oWriter, PriceValidityCheckType)
                ETIWriteUInt8(oWriter, ValueCheckTypeValue)
                ETIWriteUInt8(oWriter, OrderOrigination)
                ' The width arguments 5, 7, 9, 2 and 32 here, and 1, 20 and 12 below, are the same
                ' numbers the reads use.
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
                ETIWriteUInt64(oWriter, PartyIDInvestmentDecisionMaker)
                ETIWriteUInt8(oWriter, OrderAttributeLiquidityProvision)
                ETIWriteUInt8(oWriter, TradingCapacity)
                ETIWriteUInt8(oWriter, ProductComplex)
                ETIWriteUInt8(oWriter, SelfMatchPreventionInstruction)
                ETIWriteUInt8(oWriter, CrossMatchInstruction)
                ' The leg count is written here, among the fixed fields, although the leg records
                ' themselves come after CheckSumCorrection. Convert.ToByte throws an
                ' OverflowException when LegOrds holds more than 255 entries, so the message
                ' carries 0 to 255 legs; with three legs this byte is 3.
                ETIWriteCounter8(oWriter, Convert.ToByte(LegOrds.Count))
                ' The pad counts here and below (2, 4, 1 and 2) carry no field values.
                ' ParseMessageBytes skips the same counts at the same positions, and changing one
                ' on this side alone would misalign every later field.
                ETIWritePad(oWriter, 2)
                ETIWriteInt32(oWriter, MarketSegmentID)
                ETIWritePad(oWriter, 4)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteQty(oWriter, OrderQty)
                ETIWritePriceType(oWriter, Price)
                ETIWriteUInt8(oWriter, Side)
                ETIWriteUInt8(oWriter, ExecInst)
                ETIWriteUInt8(oWriter, TimeInForce)
                ETIWritePad(oWriter, 1)
                ETIWriteUInt16(oWriter, CheckSumCorrection)
                ETIWritePad(oWriter, 2)

                ' Each leg adds one record in list order: a two-character account width, a
                ' position effect character and five pad bytes. An empty list writes nothing here.
                For Each loopLegOrds As ETILegOrd In LegOrds
                    ETIWriteString(oWriter, loopLegOrds.LegAccount, 2)
                    ETIWriteChar(oWriter, loopLegOrds.LegPositionEffect)
                    ETIWritePad(oWriter, 5)
                Next

            ' Any version other than 140 is overwritten with 140 on this object, and the method
            ' then calls itself once. The second call matches Case 140, so the recursion stops,
            ' but the caller sees MessageVersion changed as a side effect.
            Case Else
                MessageVersion = 140
                BuildMessageBytes = BuildMessageBytes()
                Exit Function
        End Select

        ' Reached only from Case 140; the Case Else branch has already returned the bytes from its
        ' recursive call.
        BuildMessageBytes = oMemoryStream.ToArray()
    End Function

    ''' <summary>
    ''' Reads the fields from pbData in exactly the order BuildMessageBytes writes them and assigns
    ''' each one into this object; string reads use the same widths as the writes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As MemoryStream = New MemoryStream(pbData)
        Dim oReader As BinaryReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 140
                ReadRequestHeader(oReader)
                OrderID = ETIReadUInt64(oReader)
                ClOrdID = ETIReadUInt64(oReader)
                OrigClOrdID = ETIReadUInt64(oReader)
                StopPx = ETIReadPriceType(oReader)
                PartyIDClientID = ETIReadUInt64(oReader)
                ExecutingTrader = ETIReadUInt64(oReader)
                MatchInstCrossID = ETIReadUInt32(oReader)
                ExpireDate = ETIReadLocalMktDate(oReader)
                TargetPartyIDSessionID = ETIReadUInt32(oReader)
                TradingSessionSubID = ETIReadUInt8(oReader)
                OwnershipIndicator = ETIReadUInt8(oReader)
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
                PartyIDInvestmentDecisionMaker = ETIReadUInt64(oReader)
                OrderAttributeLiquidityProvision = ETIReadUInt8(oReader)
                TradingCapacity = ETIReadUInt8(oReader)
                ProductComplex = ETIReadUInt8(oReader)
                SelfMatchPreventionInstruction = ETIReadUInt8(oReader)
                CrossMatchInstruction = ETIReadUInt8(oReader)
                ' The leg count sits before MarketSegmentID but is only used after the fixed
                ' fields, so it is held in a local until the loop below.
                Dim pNumInGrp1 As Byte? = ETIReadCounter8(oReader)
                ETIReadPad(oReader, 2)
                MarketSegmentID = ETIReadInt32(oReader)
                ETIReadPad(oReader, 4)
                SecurityID = ETIReadInt64(oReader)
                OrderQty = ETIReadQty(oReader)
                Price = ETIReadPriceType(oReader)
                Side = ETIReadUInt8(oReader)
                ExecInst = ETIReadUInt8(oReader)
                TimeInForce = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 1)
                CheckSumCorrection = ETIReadUInt16(oReader)
                ETIReadPad(oReader, 2)

                ' Runs from 0 to count minus 1, so a count of 0 runs no iterations and a count of
                ' 2 reads two leg records. Convert.ToInt32 on a Nothing count returns 0, which
                ' gives no legs. Legs are appended to the existing LegOrds, so parsing into a list
                ' that already holds entries keeps the old ones ahead of the new.
                For x As Int32 = 0 To Convert.ToInt32(pNumInGrp1) - 1
                    Dim loopLegOrds As New ETILegOrd
                    ' The leg is added before its fields are read, so if a read fails, the list
                    ' still ends with a partly filled leg.
                    LegOrds.Add(loopLegOrds)
                    loopLegOrds.LegAccount = ETIReadString(oReader, 2)
                    loopLegOrds.LegPositionEffect = ETIReadChar(oReader)
                    ETIReadPad(oReader, 5)
                Next

            ' As in BuildMessageBytes, an unknown version is rewritten to 140 on this object and
            ' the same bytes are parsed again under that layout.
            Case Else
                MessageVersion = 140
                ParseMessageBytes(pbData)
                Return
        End Select


    End Sub

    ''' <summary>
    ''' Builds one XML element named after the message type, traces the header first, and then adds
    ''' one attribute per field in wire order. The leg counter and pad bytes get no attribute; the
    ''' count shows instead as the number of LegOrd children, so two legs give two children. Only
    ''' the element's OuterXml is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        BuildMessageXML = ""
        Dim oXMLDoc As XmlDocument = New XmlDocument
        Dim oXMLElem As XmlNode
        oXMLElem = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oXMLElem)
        TraceRequestHeader(oXMLElem)
        XMLUtil.SaveAttribute(oXMLElem, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oXMLElem, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(oXMLElem, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(oXMLElem, "StopPx", StopPx)
        XMLUtil.SaveAttribute(oXMLElem, "PartyIDClientID", PartyIDClientID)
        XMLUtil.SaveAttribute(oXMLElem, "ExecutingTrader", ExecutingTrader)
        XMLUtil.SaveAttribute(oXMLElem, "MatchInstCrossID", MatchInstCrossID)
        XMLUtil.SaveAttribute(oXMLElem, "ExpireDate", ExpireDate)
        XMLUtil.SaveAttribute(oXMLElem, "TargetPartyIDSessionID", TargetPartyIDSessionID)
        XMLUtil.SaveAttribute(oXMLElem, "TradingSessionSubID", TradingSessionSubID)
        XMLUtil.SaveAttribute(oXMLElem, "OwnershipIndicator", OwnershipIndicator)
        XMLUtil.SaveAttribute(oXMLElem, "ApplSeqIndicator", ApplSeqIndicator)
        XMLUtil.SaveAttribute(oXMLElem, "OrdType", OrdType)
        XMLUtil.SaveAttribute(oXMLElem, "PriceValidityCheckType", PriceValidityCheckType)
        XMLUtil.SaveAttribute(oXMLElem, "ValueCheckTypeValue", ValueCheckTypeValue)
        XMLUtil.SaveAttribute(oXMLElem, "OrderOrigination", OrderOrigination)
        XMLUtil.SaveAttribute(oXMLElem, "PartyIDTakeUpTradingFirm", PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(oXMLElem, "PartyIDOrderOriginationFirm", PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(oXMLElem, "PartyIDBeneficiary", PartyIDBeneficiary)
        XMLUtil.SaveAttribute(oXMLElem, "Account", Account)
        XMLUtil.SaveAttribute(oXMLElem, "PartyIDPositionAccount", PartyIDPositionAccount)
        XMLUtil.SaveAttribute(oXMLElem, "PositionEffect", PositionEffect)
        XMLUtil.SaveAttribute(oXMLElem, "PartyIDLocationID", PartyIDLocationID)
        XMLUtil.SaveAttribute(oXMLElem, "CustOrderHandlingInst", CustOrderHandlingInst)
        XMLUtil.SaveAttribute(oXMLElem, "ComplianceText", ComplianceText)
        XMLUtil.SaveAttribute(oXMLElem, "FreeText1", FreeText1)
        XMLUtil.SaveAttribute(oXMLElem, "FreeText2", FreeText2)
        XMLUtil.SaveAttribute(oXMLElem, "FreeText3", FreeText3)
        XMLUtil.SaveAttribute(oXMLElem, "FIXClOrdID", FIXClOrdID)
        XMLUtil.SaveAttribute(oXMLElem, "PartyEndClientIdentification", PartyEndClientIdentification)
        XMLUtil.SaveAttribute(oXMLElem, "ExecutingTraderQualifier", ExecutingTraderQualifier)
        XMLUtil.SaveAttribute(oXMLElem, "PartyIDInvestmentDecisionMakerQualifier", PartyIDInvestmentDecisionMakerQualifier)
        XMLUtil.SaveAttribute(oXMLElem, "PartyIDInvestmentDecisionMaker", PartyIDInvestmentDecisionMaker)
        XMLUtil.SaveAttribute(oXMLElem, "OrderAttributeLiquidityProvision", OrderAttributeLiquidityProvision)
        XMLUtil.SaveAttribute(oXMLElem, "TradingCapacity", TradingCapacity)
        XMLUtil.SaveAttribute(oXMLElem, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(oXMLElem, "SelfMatchPreventionInstruction", SelfMatchPreventionInstruction)
        XMLUtil.SaveAttribute(oXMLElem, "CrossMatchInstruction", CrossMatchInstruction)
        XMLUtil.SaveAttribute(oXMLElem, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(oXMLElem, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oXMLElem, "OrderQty", OrderQty)
        XMLUtil.SaveAttribute(oXMLElem, "Price", Price)
        XMLUtil.SaveAttribute(oXMLElem, "Side", Side)
        XMLUtil.SaveAttribute(oXMLElem, "ExecInst", ExecInst)
        XMLUtil.SaveAttribute(oXMLElem, "TimeInForce", TimeInForce)
        XMLUtil.SaveAttribute(oXMLElem, "CheckSumCorrection", CheckSumCorrection)

        For Each loopLegOrds As ETILegOrd In LegOrds
            Dim oChild As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, "LegOrd", "")
            XMLUtil.SaveAttribute(oChild, "LegAccount", loopLegOrds.LegAccount)
            XMLUtil.SaveAttribute(oChild, "LegPositionEffect", loopLegOrds.LegPositionEffect)
            oXMLElem.AppendChild(oChild)
        Next

        BuildMessageXML = oXMLElem.OuterXml
    End Function

    ''' <summary>
    ''' Returns True for every instance of this message.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum As Boolean
        Get
            UsesMsgSeqNum = True
        End Get
    End Property


End Class
