''' <summary>
''' Holds one outright standing-data record as a set of string fields plus a list of EMM values, and
''' converts it between a tagged text form, raw bytes and XML. InitMessageData resets every field to
''' sEmptyField and recreates the EMM list, which ParseTag then fills one tag at a time by matching
''' the tag name, with each eMM tag appending one entry. BuildMessageBytes writes the inherited
''' header from BaseBuildMessage, then each field under its tag name, then a count tag and the EMM
''' entries, and returns the text as ASCII bytes. BuildMessageXML writes the same fields as
''' attributes on a root element named after the message type, with one child element per EMM value.
''' </summary>
Public Class MsgOptiqMDGOutrightStandingData
    Inherits T4.Messages.MsgOptiqMDGApplicationBase

    ''' <summary>
    ''' Every field keeps the text of its tag exactly as received or to be sent, so numbers and
    ''' dates stay unparsed strings.
    ''' </summary>
    Public RebroadcastIndicator As String
    Public SymbolIndex As String
    Public ContractSymbolIndex As String
    Public InstrumentEventDate As String
    Public ISINCode As String
    Public CFI As String
    Public MaturityDate As String
    Public OptionType As String
    Public InstrumentTradingCode As String
    Public LotSize As String
    Public StrikePrice As String
    Public LastTradingDate As String
    Public UnderlyingInstrumentTradingCode As String
    Public DaysToExpiry As String
    Public DerivativesInstrumentTradingCode As String
    Public DerivativesInstrumentType As String
    Public ExpiryCycleType As String
    Public UnderlyingDerivativesInstrumentTradingCode As String
    Public UnderlyingSymbolIndex As String
    Public TradingUnit As String
    ''' <summary>
    ''' One entry per eMM tag, in the order received; its count is written as the OutrightRep tag
    ''' when building bytes.
    ''' </summary>
    Public EMMs As List(Of String)

    ''' <summary>
    ''' Builds an empty message to be filled in field by field; the type and category are fixed here
    ''' for both constructors.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.OptiqMDGOutRightStandingData, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Passes the received bytes and their message version to the base constructor along with the
    ''' fixed type and category.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.OptiqMDGOutRightStandingData, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Gives every field the sEmptyField marker, so any tag that is never set keeps that marker
    ''' rather than Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' MarketDataSequenceNumber is not declared in this class, but it is reset here together
        ' with this class's own fields.
        MarketDataSequenceNumber = sEmptyField
        RebroadcastIndicator = sEmptyField
        SymbolIndex = sEmptyField
        ContractSymbolIndex = sEmptyField
        InstrumentEventDate = sEmptyField
        ISINCode = sEmptyField
        CFI = sEmptyField
        MaturityDate = sEmptyField
        OptionType = sEmptyField
        InstrumentTradingCode = sEmptyField
        LotSize = sEmptyField
        StrikePrice = sEmptyField
        LastTradingDate = sEmptyField
        UnderlyingInstrumentTradingCode = sEmptyField
        DaysToExpiry = sEmptyField
        DerivativesInstrumentTradingCode = sEmptyField
        DerivativesInstrumentType = sEmptyField
        ExpiryCycleType = sEmptyField
        UnderlyingDerivativesInstrumentTradingCode = sEmptyField
        UnderlyingSymbolIndex = sEmptyField
        TradingUnit = sEmptyField
        ' ParseTag appends to this list, so it must be created before any eMM tag is parsed.
        EMMs = New List(Of String)
    End Sub

    ''' <summary>
    ''' The output order is the header, then the single fields, then the repeated EMM group.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim msg As New Text.StringBuilder
        msg.Append(Me.BaseBuildMessage())
        ' The fourth argument is False for the first six tags, maturityDate, instrumentTradingCode
        ' and lotSize, and True for cFI, optionType and every tag from strikePrice to tradingUnit;
        ' its effect is decided inside AddTag.
        Me.AddTag(msg, "mDSeqNum", MarketDataSequenceNumber, False)
        Me.AddTag(msg, "rebroadcastIndicator", RebroadcastIndicator, False)
        Me.AddTag(msg, "symbolIndex", SymbolIndex, False)
        Me.AddTag(msg, "contractSymbolIndex", ContractSymbolIndex, False)
        Me.AddTag(msg, "instrumentEventDate", InstrumentEventDate, False)
        Me.AddTag(msg, "iSINCode", ISINCode, False)
        Me.AddTag(msg, "cFI", CFI, True)
        Me.AddTag(msg, "maturityDate", MaturityDate, False)
        Me.AddTag(msg, "optionType", OptionType, True)
        Me.AddTag(msg, "instrumentTradingCode", InstrumentTradingCode, False)
        Me.AddTag(msg, "lotSize", LotSize, False)
        Me.AddTag(msg, "strikePrice", StrikePrice, True)
        Me.AddTag(msg, "lastTradingDate", LastTradingDate, True)
        Me.AddTag(msg, "underlyingInstrumentTradingCode", UnderlyingInstrumentTradingCode, True)
        Me.AddTag(msg, "daysToExpiry", DaysToExpiry, True)
        Me.AddTag(msg, "derivativesInstrumentTradingCode", DerivativesInstrumentTradingCode, True)
        Me.AddTag(msg, "derivativesInstrumentType", DerivativesInstrumentType, True)
        Me.AddTag(msg, "expiryCycleType", ExpiryCycleType, True)
        Me.AddTag(msg, "underlyingDerivativesInstrumentTradingCode", UnderlyingDerivativesInstrumentTradingCode, True)
        Me.AddTag(msg, "underlyingSymbolIndex", UnderlyingSymbolIndex, True)
        Me.AddTag(msg, "tradingUnit", TradingUnit, True)
        ' The count tag and group are skipped when the list is empty; with three entries the
        ' output carries an OutrightRep tag with value 3 followed by three eMM tags.
        If Me.EMMs.Count > 0 Then
            AddTag(msg, "OutrightRep", CStr(Me.EMMs.Count), False)
            For Each eMM In Me.EMMs
                AddTag(msg, "eMM", eMM, False)
            Next
        End If
        ' ASCII encoding turns any non-ASCII character in a field into a question mark.
        Return Text.Encoding.ASCII.GetBytes(msg.ToString())
    End Function

    ''' <summary>
    ''' Called once per incoming tag; each known name overwrites its field, so a repeated
    ''' single-valued tag keeps its last value.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, psValue As String) As Boolean
        Select Case psTagName
            Case "mDSeqNum"
                MarketDataSequenceNumber = psValue
            Case "rebroadcastIndicator"
                RebroadcastIndicator = psValue
            Case "symbolIndex"
                SymbolIndex = psValue
            Case "contractSymbolIndex"
                ContractSymbolIndex = psValue
            Case "instrumentEventDate"
                InstrumentEventDate = psValue
            Case "iSINCode"
                ISINCode = psValue
            Case "cFI"
                CFI = psValue
            Case "maturityDate"
                MaturityDate = psValue
            Case "optionType"
                OptionType = psValue
            Case "instrumentTradingCode"
                InstrumentTradingCode = psValue
            Case "lotSize"
                LotSize = psValue
            Case "strikePrice"
                StrikePrice = psValue
            Case "lastTradingDate"
                LastTradingDate = psValue
            Case "underlyingInstrumentTradingCode"
                UnderlyingInstrumentTradingCode = psValue
            Case "daysToExpiry"
                DaysToExpiry = psValue
            Case "derivativesInstrumentTradingCode"
                DerivativesInstrumentTradingCode = psValue
            Case "derivativesInstrumentType"
                DerivativesInstrumentType = psValue
            Case "expiryCycleType"
                ExpiryCycleType = psValue
            Case "underlyingDerivativesInstrumentTradingCode"
                UnderlyingDerivativesInstrumentTradingCode = psValue
            Case "underlyingSymbolIndex"
                UnderlyingSymbolIndex = psValue
            Case "tradingUnit"
                TradingUnit = psValue
            ' The count value is not checked; the EMM list length comes only from how many eMM
            ' tags arrive.
            Case "OutrightRep"
                ' Nothing to do
            Case "eMM"
                EMMs.Add(psValue)
            ' Unknown tags with empty values are dropped silently; others raise a trace whose key
            ' holds the tag number and name but not the value, so different values for one tag
            ' share one trace under Per.Day. Every path returns True.
            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Tracing.EmailTraceOnce(Per.Day, $"MsgOptiqMDGOutrightStandingData.ParseTag(), Tag={piTag}, TagName={psTagName}", "MsgOptiqMDGOutrightStandingData.ParseTag(), Tag={0}, TagName={1}, Value={2} not expected for this message.", piTag, psTagName, psValue)
                End If
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Attributes are named with NameOf, so renaming a field also renames its XML attribute;
    ''' InstrumentTradingCode comes before OptionType here, unlike the byte form.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc = New Xml.XmlDocument()
        Dim root As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(root)
        SaveBaseAttributes(root)
        XMLUtil.SaveAttribute(root, NameOf(MarketDataSequenceNumber), MarketDataSequenceNumber)
        XMLUtil.SaveAttribute(root, NameOf(RebroadcastIndicator), RebroadcastIndicator)
        XMLUtil.SaveAttribute(root, NameOf(SymbolIndex), SymbolIndex)
        XMLUtil.SaveAttribute(root, NameOf(ContractSymbolIndex), ContractSymbolIndex)
        XMLUtil.SaveAttribute(root, NameOf(InstrumentEventDate), InstrumentEventDate)
        XMLUtil.SaveAttribute(root, NameOf(ISINCode), ISINCode)
        XMLUtil.SaveAttribute(root, NameOf(CFI), CFI)
        XMLUtil.SaveAttribute(root, NameOf(MaturityDate), MaturityDate)
        XMLUtil.SaveAttribute(root, NameOf(InstrumentTradingCode), InstrumentTradingCode)
        XMLUtil.SaveAttribute(root, NameOf(OptionType), OptionType)
        XMLUtil.SaveAttribute(root, NameOf(LotSize), LotSize)
        XMLUtil.SaveAttribute(root, NameOf(StrikePrice), StrikePrice)
        XMLUtil.SaveAttribute(root, NameOf(LastTradingDate), LastTradingDate)
        XMLUtil.SaveAttribute(root, NameOf(UnderlyingInstrumentTradingCode), UnderlyingInstrumentTradingCode)
        XMLUtil.SaveAttribute(root, NameOf(DaysToExpiry), DaysToExpiry)
        XMLUtil.SaveAttribute(root, NameOf(DerivativesInstrumentTradingCode), DerivativesInstrumentTradingCode)
        XMLUtil.SaveAttribute(root, NameOf(DerivativesInstrumentType), DerivativesInstrumentType)
        XMLUtil.SaveAttribute(root, NameOf(ExpiryCycleType), ExpiryCycleType)
        XMLUtil.SaveAttribute(root, NameOf(UnderlyingDerivativesInstrumentTradingCode), UnderlyingDerivativesInstrumentTradingCode)
        XMLUtil.SaveAttribute(root, NameOf(UnderlyingSymbolIndex), UnderlyingSymbolIndex)
        XMLUtil.SaveAttribute(root, NameOf(TradingUnit), TradingUnit)

        ' Each EMM value becomes its own child element with the value in an MM attribute; an empty
        ' list adds no children.
        For Each eMM In EMMs
            Dim node As Xml.XmlNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, "EMM", "")
            root.AppendChild(node)
            XMLUtil.SaveAttribute(node, "MM", eMM)
        Next
        ' Only the root element's markup is returned, with no XML declaration.
        Return root.OuterXml
    End Function
End Class
