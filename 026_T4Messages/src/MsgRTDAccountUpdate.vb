' Carries a snapshot of one account's balances, profit and loss figures, warning levels, order
' counts and net liquidation values as an RTD message. The long constructor copies each argument
' into a private field. BuildMessageBytes writes those fields to a byte payload in a fixed order
' with fixed encodings, and ParseMessageBytes reads them back in the same order, so the two lists
' must change together. Read-only properties expose the fields, Delta combines the two delta
' values, and BuildMessageXML renders every field as an XML attribute.
Imports System.IO
Imports System.Text
Imports T4.Utils

Public Class MsgRTDAccountUpdate
    Inherits MsgRTDAccountBase

    ''' <summary>
    ''' This is the version the class writes; the payload constructor passes both it and the version
    ''' the received bytes carry to the base.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.New(MessageType.RTDAccountUpdate, MessageCategory.RTD, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.RTDAccountUpdate, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Every field of the snapshot is taken by position. Many arguments share a type (dozens of
    ''' Doubles, Integers and nullable Decimals), so swapping two of them still compiles and sends
    ''' the wrong values. Nothing is validated or derived here, and each argument is stored as
    ''' given.
    ''' </summary>
    Public Sub New(ByVal accountid As String, ByVal number As String, ByVal balance As Double, ByVal margin As Double, ByVal workingdelta As Decimal?, ByVal filleddelta As Decimal?, ByVal pl As Double, ByVal overnightupl As Double, ByVal rpl As Double, ByVal upl As Double, ByVal status As AccountStatus, ByVal cash As Double, ByVal netequity As Double, ByVal minbalance As Double, ByVal losslimitpercent As Double, ByVal losslimit As Double,
                   ByVal warningmargin As Integer, ByVal warningpl As Integer, ByVal warningll As Integer, ByVal warningsummary As String, ByVal warningworst As Integer, ByVal totalworkingorders As Integer, ByVal totalworkingquantity As Integer, ByVal totaldaybuys As Integer, ByVal totaldaysells As Integer, ByVal premium As Double, ByVal settlementpl As Double, ByVal plpercent As String, ByVal feesandcommissions As Double,
                   ByVal netsettlementpl As Double, ByVal netpl As Double, ByVal daypl As Double, ByVal netliq As Decimal, ByVal importednetliq As Decimal, ByVal importednetliqdate As Date, ByVal previmportednetliq As Decimal, ByVal previmportednetliqdate As Date, ByVal netequitysettle As Decimal?, ByVal netequitymidpoint As Decimal?, ByVal netequitytheo As Decimal?, ByVal uplprevdayheldsettlesettle As Decimal?, ByVal uplcurdayheldsettle As Decimal?, ByVal upltotalsettle As Decimal?, ByVal uplprevdaymidprice As Decimal?,
                   ByVal uplcurdaymidprice As Decimal?, ByVal upltotalmidprice As Decimal?, ByVal uplprevdaytheo As Decimal?, ByVal uplcurdaytheo As Decimal?, ByVal upltotaltheo As Decimal?)
        MyBase.New(MessageType.RTDAccountUpdate, MessageCategory.RTD, mciMessageVersion)
        ' Account ID and number are not fields of this class, so they go through the inherited
        ' SetIDandNumber.
        SetIDandNumber(accountid, number)

        mdBalance = balance
        mdMargin = margin
        ' The nullable deltas may be Nothing; the Delta property and the nullable writer both
        ' accept that case.
        mdWorkingDelta = workingdelta
        mdFilledDelta = filleddelta
        mdPL = pl
        mdOvernightUPL = overnightupl
        mdRPL = rpl
        mdUPL = upl
        meStatus = status
        mdCash = cash
        mdNetEquity = netequity
        mdMinBalance = minbalance
        mdLossLimitPercent = losslimitpercent
        mdLossLimit = losslimit
        miWarningMargin = warningmargin
        miWarningPL = warningpl
        miWarningLL = warningll
        msWarningSummary = warningsummary
        miWarningWorst = warningworst
        miTotalWorkingOrders = totalworkingorders
        miTotalWorkingQuantity = totalworkingquantity
        miTotalDayBuys = totaldaybuys
        miTotalDaySells = totaldaysells
        mdPremium = premium
        mdSettlementPL = settlementpl
        msPLPercent = plpercent
        mdFeesAndCommissions = feesandcommissions
        mdNetSettlementPL = netsettlementpl
        mdNetPL = netpl
        mdDayPL = daypl
        mdNetLiq = netliq
        mdImportedNetLiq = importednetliq
        mdtImportedNetLiqDate = importednetliqdate
        mdPrevImportedNetLiq = previmportednetliq
        mdtPrevImportedNetLiqDate = previmportednetliqdate
        mdNetEquitySettle = netequitysettle
        mdNetEquityMidPoint = netequitymidpoint
        mdNetEquityTheo = netequitytheo
        mdUPLPrevDayHeldSettleSettle = uplprevdayheldsettlesettle
        mdUPLCurDayHeldSettle = uplcurdayheldsettle
        mdUPLTotalSettle = upltotalsettle
        mdUPLPrevDayMidPrice = uplprevdaymidprice
        mdUPLCurDayMidPrice = uplcurdaymidprice
        mdUPLTotalMidPrice = upltotalmidprice
        mdUPLPrevDayTheo = uplprevdaytheo
        mdUPLCurDayTheo = uplcurdaytheo
        mdUPLTotalTheo = upltotaltheo
    End Sub

    ''' <summary>
    ''' Only the account ID and number are cleared. Every other field keeps its type default (zero,
    ''' Nothing, or enum value 0) unless the long constructor or ParseMessageBytes sets it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        SetIDandNumber("", "")
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' ToArray at the end returns everything written, in the order below. That order and each
        ' field's encoding form the wire layout, which ParseMessageBytes mirrors field for field.
        Dim ms As New MemoryStream
        Dim writer As New BinaryWriter(ms, Encoding.UTF8)

        WriteShortString(writer, AccountID)
        WriteShortString(writer, AccountNumber)

        ' BinaryWriter writes each Double as a fixed 8 bytes, and the parser reads it back with
        ' ReadDouble.
        writer.Write(mdBalance)
        writer.Write(mdMargin)
        ' Two empty nullable-decimal slots are written here so the fields after them stay where
        ' the parser expects them. ParseMessageBytes reads and discards the same two slots, and
        ' removing them from one side only would shift every later field.
        Write7BitDecimalN(writer, CType(Nothing, Decimal?))
        Write7BitDecimalN(writer, CType(Nothing, Decimal?))
        Write7BitDecimalN(writer, mdWorkingDelta)
        Write7BitDecimalN(writer, mdFilledDelta)
        writer.Write(mdPL)
        writer.Write(mdOvernightUPL)
        writer.Write(mdRPL)
        writer.Write(mdUPL)
        ' Status is written as an integer of byte size. The reader must use the same IntSize
        ' before casting back to AccountStatus.
        WriteInt(writer, Convert.ToInt32(meStatus), IntSize.Byte)
        writer.Write(mdCash)
        writer.Write(mdNetEquity)
        writer.Write(mdMinBalance)
        writer.Write(mdLossLimitPercent)
        writer.Write(mdLossLimit)
        ' Warning levels and counts use the 7-bit integer form, and the parser must call
        ' Read7BitInt for each one in this same order.
        Write7BitInt(writer, miWarningMargin)
        Write7BitInt(writer, miWarningPL)
        Write7BitInt(writer, miWarningLL)
        ' The warning summary, and PLPercent below, are written as short strings and read back
        ' with ReadShortString.
        WriteShortString(writer, msWarningSummary)
        Write7BitInt(writer, miWarningWorst)
        Write7BitInt(writer, miTotalWorkingOrders)
        Write7BitInt(writer, miTotalWorkingQuantity)
        Write7BitInt(writer, miTotalDayBuys)
        Write7BitInt(writer, miTotalDaySells)

        writer.Write(mdPremium)
        writer.Write(mdSettlementPL)
        WriteShortString(writer, msPLPercent)
        writer.Write(mdFeesAndCommissions)
        writer.Write(mdNetSettlementPL)
        writer.Write(mdNetPL)
        writer.Write(mdDayPL)
        ' mdNetLiq is a Decimal, so this picks BinaryWriter's 16-byte Decimal overload, which
        ' ReadDecimal matches in the parser.
        writer.Write(mdNetLiq)

        writer.Write(mdImportedNetLiq)
        ' Dates are written as their Int64 tick count. The parser rebuilds them with New
        ' Date(ticks), which gives a Date of unspecified Kind, so a UTC or local marker set by the
        ' caller is not carried.
        writer.Write(mdtImportedNetLiqDate.Ticks)
        writer.Write(mdPrevImportedNetLiq)
        writer.Write(mdtPrevImportedNetLiqDate.Ticks)

        ' The twelve trailing nullable decimals go last in a fixed sequence. A new field must be
        ' added to both this list and the parser's list at the same position.
        Write7BitDecimalN(writer, mdNetEquitySettle)
        Write7BitDecimalN(writer, mdNetEquityMidPoint)
        Write7BitDecimalN(writer, mdNetEquityTheo)
        Write7BitDecimalN(writer, mdUPLPrevDayHeldSettleSettle)
        Write7BitDecimalN(writer, mdUPLCurDayHeldSettle)
        Write7BitDecimalN(writer, mdUPLTotalSettle)
        Write7BitDecimalN(writer, mdUPLPrevDayMidPrice)
        Write7BitDecimalN(writer, mdUPLCurDayMidPrice)
        Write7BitDecimalN(writer, mdUPLTotalMidPrice)
        Write7BitDecimalN(writer, mdUPLPrevDayTheo)
        Write7BitDecimalN(writer, mdUPLCurDayTheo)
        Write7BitDecimalN(writer, mdUPLTotalTheo)

        BuildMessageBytes = ms.ToArray

    End Function

    ''' <summary>
    ''' The payload written by BuildMessageBytes is read in exactly the same order, and a field read
    ''' with the wrong width or out of turn shifts every value after it. Reading past the end of a
    ''' short payload raises BinaryReader's end-of-stream error.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim ms As New MemoryStream(pbData)
        Dim reader As New BinaryReader(ms, Encoding.UTF8)

        ' Arguments are evaluated left to right, so the ID is read before the number. Only the ID
        ' is upper-cased, so "ab12" comes back as "AB12" while the number keeps its case.
        SetIDandNumber(UCase(reader.ReadString), reader.ReadString)

        mdBalance = reader.ReadDouble
        mdMargin = reader.ReadDouble
        ' These two reads skip the empty slots the writer inserts after Margin, and their values
        ' are discarded.
        Read7BitDecimalN(reader)
        Read7BitDecimalN(reader)
        mdWorkingDelta = Read7BitDecimalN(reader)
        mdFilledDelta = Read7BitDecimalN(reader)
        mdPL = reader.ReadDouble
        mdOvernightUPL = reader.ReadDouble
        mdRPL = reader.ReadDouble
        mdUPL = reader.ReadDouble
        ' The byte-size integer is cast straight to AccountStatus. A value with no matching member
        ' is kept as a bare number, not rejected.
        meStatus = CType(ReadInt(reader, IntSize.Byte), AccountStatus)
        mdCash = reader.ReadDouble()
        mdNetEquity = reader.ReadDouble()
        mdMinBalance = reader.ReadDouble()
        mdLossLimitPercent = reader.ReadDouble()
        mdLossLimit = reader.ReadDouble()

        miWarningMargin = Read7BitInt(reader)
        miWarningPL = Read7BitInt(reader)
        miWarningLL = Read7BitInt(reader)
        msWarningSummary = ReadShortString(reader)
        miWarningWorst = Read7BitInt(reader)
        miTotalWorkingOrders = Read7BitInt(reader)
        miTotalWorkingQuantity = Read7BitInt(reader)
        miTotalDayBuys = Read7BitInt(reader)
        miTotalDaySells = Read7BitInt(reader)
        mdPremium = reader.ReadDouble
        mdSettlementPL = reader.ReadDouble
        msPLPercent = ReadShortString(reader)
        mdFeesAndCommissions = reader.ReadDouble
        mdNetSettlementPL = reader.ReadDouble()
        mdNetPL = reader.ReadDouble()
        mdDayPL = reader.ReadDouble()
        ' NetLiq and the two imported values below are read as 16-byte Decimals, matching the
        ' Decimal overload used when writing.
        mdNetLiq = reader.ReadDecimal()

        mdImportedNetLiq = reader.ReadDecimal
        mdtImportedNetLiqDate = New Date(reader.ReadInt64)
        mdPrevImportedNetLiq = reader.ReadDecimal
        mdtPrevImportedNetLiqDate = New Date(reader.ReadInt64)

        ' The trailing nullable decimals are read in the writer's sequence, and each may come back
        ' as Nothing.
        mdNetEquitySettle = Read7BitDecimalN(reader)
        mdNetEquityMidPoint = Read7BitDecimalN(reader)
        mdNetEquityTheo = Read7BitDecimalN(reader)
        mdUPLPrevDayHeldSettleSettle = Read7BitDecimalN(reader)
        mdUPLCurDayHeldSettle = Read7BitDecimalN(reader)
        mdUPLTotalSettle = Read7BitDecimalN(reader)
        mdUPLPrevDayMidPrice = Read7BitDecimalN(reader)
        mdUPLCurDayMidPrice = Read7BitDecimalN(reader)
        mdUPLTotalMidPrice = Read7BitDecimalN(reader)
        mdUPLPrevDayTheo = Read7BitDecimalN(reader)
        mdUPLCurDayTheo = Read7BitDecimalN(reader)
        mdUPLTotalTheo = Read7BitDecimalN(reader)
    End Sub

    ''' <summary>
    ''' These backing fields are set only by the long constructor and ParseMessageBytes, and the
    ''' properties below expose them read-only.
    ''' </summary>
    Private mdBalance As Double
    Private mdMargin As Double
    ''' <summary>
    ''' Nothing here means the value is absent; Delta treats each side separately.
    ''' </summary>
    Private mdWorkingDelta As Decimal?
    Private mdFilledDelta As Decimal?
    Private mdPL As Double
    Private mdOvernightUPL As Double
    Private mdRPL As Double
    Private mdUPL As Double
    Private meStatus As AccountStatus
    Private mdCash As Double
    Private mdNetEquity As Double
    Private mdMinBalance As Double
    Private mdLossLimitPercent As Double
    Private mdLossLimit As Double
    Private miWarningMargin As Integer
    Private miWarningPL As Integer
    Private miWarningLL As Integer
    Private msWarningSummary As String
    Private miWarningWorst As Integer
    Private miTotalWorkingOrders As Integer
    Private miTotalWorkingQuantity As Integer
    Private miTotalDayBuys As Integer
    Private miTotalDaySells As Integer
    Private mdPremium As Double
    Private mdSettlementPL As Double
    Private msPLPercent As String
    Private mdFeesAndCommissions As Double
    Private mdNetSettlementPL As Double
    Private mdNetPL As Double
    Private mdDayPL As Double
    Private mdNetLiq As Decimal
    Private mdImportedNetLiq As Decimal
    ''' <summary>
    ''' A Date that is never set defaults to tick 0, and the tick encoding then writes 0.
    ''' </summary>
    Private mdtImportedNetLiqDate As Date
    Private mdPrevImportedNetLiq As Decimal
    Private mdtPrevImportedNetLiqDate As Date

    Private mdNetEquitySettle As Decimal?
    Private mdNetEquityMidPoint As Decimal?
    Private mdNetEquityTheo As Decimal?
    Private mdUPLPrevDayHeldSettleSettle As Decimal?
    Private mdUPLCurDayHeldSettle As Decimal?
    Private mdUPLTotalSettle As Decimal?
    Private mdUPLPrevDayMidPrice As Decimal?
    Private mdUPLCurDayMidPrice As Decimal?
    Private mdUPLTotalMidPrice As Decimal?
    Private mdUPLPrevDayTheo As Decimal?
    Private mdUPLCurDayTheo As Decimal?
    Private mdUPLTotalTheo As Decimal?

    Public ReadOnly Property LossLimit() As Double
        Get
            Return mdLossLimit
        End Get
    End Property

    Public ReadOnly Property LossLimitPC() As Double
        Get
            Return mdLossLimitPercent
        End Get
    End Property

    Public ReadOnly Property Margin() As Double
        Get
            Return mdMargin
        End Get
    End Property

    ''' <summary>
    ''' Always returns Nothing and reads no field; the attribute makes the compiler warn any caller.
    ''' </summary>
    <Obsolete("No longer supported")>
    Public ReadOnly Property WorkingMargin As Decimal?
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Like WorkingMargin, this always returns Nothing.
    ''' </summary>
    <Obsolete("No longer supported")>
    Public ReadOnly Property FilledMargin As Decimal?
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property WorkingDelta As Decimal?
        Get
            Return mdWorkingDelta
        End Get
    End Property

    Public ReadOnly Property FilledDelta As Decimal?
        Get
            Return mdFilledDelta
        End Get
    End Property

    ''' <summary>
    ''' Sums the two deltas when both are present and otherwise returns whichever one is present. If
    ''' neither is present, the implicit return variable keeps its default of Nothing. Example:
    ''' filled 5 and working -2 give 3, and filled 5 with working Nothing gives 5.
    ''' </summary>
    Public ReadOnly Property Delta As Decimal?
        Get
            ' Each side is checked before adding because lifted addition with one Nothing operand
            ' yields Nothing, so 5 + Nothing would lose the 5.
            If FilledDelta IsNot Nothing AndAlso WorkingDelta IsNot Nothing Then
                Delta = FilledDelta + WorkingDelta
            ElseIf FilledDelta IsNot Nothing Then
                Delta = FilledDelta
            ElseIf WorkingDelta IsNot Nothing Then
                Delta = WorkingDelta
            End If
        End Get
    End Property

    Public ReadOnly Property MinBalance() As Double
        Get
            Return mdMinBalance
        End Get
    End Property

    Public ReadOnly Property Balance() As Double
        Get
            Return mdBalance
        End Get
    End Property

    Public ReadOnly Property Cash As Double
        Get
            Return mdCash
        End Get
    End Property

    Public ReadOnly Property NetEquity As Double
        Get
            Return mdNetEquity
        End Get
    End Property

    Public ReadOnly Property FeesAndCommissions As Double
        Get
            Return mdFeesAndCommissions
        End Get
    End Property

    Public ReadOnly Property Premium() As Double
        Get
            Return mdPremium
        End Get
    End Property

    Public ReadOnly Property OvernightUPL As Double
        Get
            Return mdOvernightUPL
        End Get
    End Property

    Public ReadOnly Property RPL() As Double
        Get
            Return mdRPL
        End Get
    End Property

    Public ReadOnly Property PL() As Double
        Get
            Return mdPL
        End Get
    End Property

    Public ReadOnly Property UPL() As Double
        Get
            Return mdUPL
        End Get
    End Property

    Public ReadOnly Property Status() As AccountStatus
        Get
            Return meStatus
        End Get
    End Property

    Public ReadOnly Property ImportedNetLiq() As Decimal
        Get
            Return mdImportedNetLiq
        End Get
    End Property

    ''' <summary>
    ''' After parsing, this Date is rebuilt from ticks, so its Kind is unspecified.
    ''' </summary>
    Public ReadOnly Property ImportedNetLiqDate() As Date
        Get
            Return mdtImportedNetLiqDate
        End Get
    End Property

    Public ReadOnly Property PrevImportedNetLiq() As Decimal
        Get
            Return mdPrevImportedNetLiq
        End Get
    End Property

    Public ReadOnly Property PrevImportedNetLiqDate() As Date
        Get
            Return mdtPrevImportedNetLiqDate
        End Get
    End Property

    Public ReadOnly Property WarningPL() As Integer
        Get
            Return miWarningPL
        End Get
    End Property

    Public ReadOnly Property WarningLL() As Integer
        Get
            Return miWarningLL
        End Get
    End Property

    Public ReadOnly Property WarningMargin() As Integer
        Get
            Return miWarningMargin
        End Get
    End Property

    Public ReadOnly Property WarningSummary() As String
        Get
            Return msWarningSummary
        End Get
    End Property

    Public ReadOnly Property WarningWorst() As Integer
        Get
            Return miWarningWorst
        End Get
    End Property

    Public ReadOnly Property TotalWorkingOrders() As Integer
        Get
            Return miTotalWorkingOrders
        End Get
    End Property

    Public ReadOnly Property TotalWorkingQuantity() As Integer
        Get
            Return miTotalWorkingQuantity
        End Get
    End Property

    Public ReadOnly Property TotalDayBuys() As Integer
        Get
            Return miTotalDayBuys
        End Get
    End Property

    Public ReadOnly Property TotalDaySells() As Integer
        Get
            Return miTotalDaySells
        End Get
    End Property

    Public ReadOnly Property SettlementPL() As Double
        Get
            Return mdSettlementPL
        End Get
    End Property

    ''' <summary>
    ''' PLPercent is text, not a number, both in the field and on the wire.
    ''' </summary>
    Public ReadOnly Property PLPercent() As String
        Get
            Return msPLPercent
        End Get
    End Property

    Public ReadOnly Property NetSettlementPL() As Double
        Get
            Return mdNetSettlementPL
        End Get
    End Property

    Public ReadOnly Property NetPL() As Double
        Get
            Return mdNetPL
        End Get
    End Property

    Public ReadOnly Property DayPL() As Double
        Get
            Return mdDayPL
        End Get
    End Property

    ''' <summary>
    ''' NetLiq is a Decimal while most money fields here are Double, and the wire encoding follows
    ''' each field's type.
    ''' </summary>
    Public ReadOnly Property NetLiq As Decimal
        Get
            Return mdNetLiq
        End Get
    End Property

    ''' <summary>
    ''' The settle, mid-point and theo values below are plain pass-throughs of nullable fields and
    ''' may each be Nothing.
    ''' </summary>
    Public ReadOnly Property NetEquitySettle As Decimal?
        Get
            Return mdNetEquitySettle
        End Get
    End Property

    Public ReadOnly Property NetEquityMidPoint As Decimal?
        Get
            Return mdNetEquityMidPoint
        End Get
    End Property

    Public ReadOnly Property NetEquityTheo As Decimal?
        Get
            Return mdNetEquityTheo
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayHeldSettleSettle As Decimal?
        Get
            Return mdUPLPrevDayHeldSettleSettle
        End Get
    End Property

    Public ReadOnly Property UPLCurDayHeldSettle As Decimal?
        Get
            Return mdUPLCurDayHeldSettle
        End Get
    End Property

    Public ReadOnly Property UPLTotalSettle As Decimal?
        Get
            Return mdUPLTotalSettle
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayMidPrice As Decimal?
        Get
            Return mdUPLPrevDayMidPrice
        End Get
    End Property

    Public ReadOnly Property UPLCurDayMidPrice As Decimal?
        Get
            Return mdUPLCurDayMidPrice
        End Get
    End Property

    Public ReadOnly Property UPLTotalMidPrice As Decimal?
        Get
            Return mdUPLTotalMidPrice
        End Get
    End Property

    Public ReadOnly Property UPLPrevDayTheo As Decimal?
        Get
            Return mdUPLPrevDayTheo
        End Get
    End Property

    Public ReadOnly Property UPLCurDayTheo As Decimal?
        Get
            Return mdUPLCurDayTheo
        End Get
    End Property

    Public ReadOnly Property UPLTotalTheo As Decimal?
        Get
            Return mdUPLTotalTheo
        End Get
    End Property

    ''' <summary>
    ''' Builds a single element named after the message type, with one attribute per field. Nothing
    ''' here is caught, so a failing SaveAttribute propagates to the caller.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New Xml.XmlDocument
        Dim oRoot As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)

        ' Attribute names are separate from the binary layout, so renaming one changes only the
        ' XML text, not the payload.
        SaveAttribute(oRoot, "AccountID", AccountID)
        SaveAttribute(oRoot, "Number", AccountNumber)

        SaveAttribute(oRoot, "Balance", mdBalance)
        SaveAttribute(oRoot, "Margin", mdMargin)
        ' Nullable values are passed to SaveAttribute as they are, Nothing included.
        SaveAttribute(oRoot, "WorkingDelta", mdWorkingDelta)
        SaveAttribute(oRoot, "FilledDelta", mdFilledDelta)
        SaveAttribute(oRoot, "PL", mdPL)
        SaveAttribute(oRoot, "OvernightUPL", mdOvernightUPL)
        SaveAttribute(oRoot, "RPL", mdRPL)
        SaveAttribute(oRoot, "UPL", mdUPL)
        SaveAttribute(oRoot, "Status", meStatus)
        SaveAttribute(oRoot, "Cash", mdCash)
        SaveAttribute(oRoot, "NetEquity", mdNetEquity)
        SaveAttribute(oRoot, "MinBalance", mdMinBalance)
        SaveAttribute(oRoot, "LossLitPercent", mdLossLimitPercent)
        SaveAttribute(oRoot, "LossLit", mdLossLimit)

        SaveAttribute(oRoot, "WarningMargin", miWarningMargin)
        SaveAttribute(oRoot, "WarningPL", miWarningPL)
        SaveAttribute(oRoot, "WarningLL", miWarningLL)
        SaveAttribute(oRoot, "WarningSummary", msWarningSummary)
        SaveAttribute(oRoot, "WarningWorst", miWarningWorst)
        SaveAttribute(oRoot, "TotalWorkingOrders", miTotalWorkingOrders)
        SaveAttribute(oRoot, "TotalWorkingQuantity", miTotalWorkingQuantity)
        SaveAttribute(oRoot, "TotalDayBuys", miTotalDayBuys)
        SaveAttribute(oRoot, "TotalDaySells", miTotalDaySells)

        SaveAttribute(oRoot, "Premium", mdPremium)
        SaveAttribute(oRoot, "SettlementPL", mdSettlementPL)
        SaveAttribute(oRoot, "PLPercent", msPLPercent)
        SaveAttribute(oRoot, "FeesAndCommissions", mdFeesAndCommissions)
        SaveAttribute(oRoot, "NetSettlementPL", mdNetSettlementPL)
        SaveAttribute(oRoot, "NetPL", mdNetPL)
        SaveAttribute(oRoot, "DayPL", mdDayPL)
        SaveAttribute(oRoot, "NetLiq", mdNetLiq)

        SaveAttribute(oRoot, "ImportedNetLiq", mdImportedNetLiq)
        ' Dates go to SaveAttribute directly, not as ticks.
        SaveAttribute(oRoot, "ImportedNetLiqDate", mdtImportedNetLiqDate)
        SaveAttribute(oRoot, "PrevImportedNetLiq", mdPrevImportedNetLiq)
        SaveAttribute(oRoot, "PrevImportedNetLiqDate", mdtPrevImportedNetLiqDate)

        SaveAttribute(oRoot, "NetEquitySettle", mdNetEquitySettle)
        SaveAttribute(oRoot, "NetEquitydPoint", mdNetEquityMidPoint)
        SaveAttribute(oRoot, "NetEquityTheo", mdNetEquityTheo)
        SaveAttribute(oRoot, "UPLPrevDayHeldSettleSettle", mdUPLPrevDayHeldSettleSettle)
        SaveAttribute(oRoot, "UPLCurDayHeldSettle", mdUPLCurDayHeldSettle)
        SaveAttribute(oRoot, "UPLTotalSettle", mdUPLTotalSettle)
        SaveAttribute(oRoot, "UPLPrevDaydPrice", mdUPLPrevDayMidPrice)
        SaveAttribute(oRoot, "UPLCurDaydPrice", mdUPLCurDayMidPrice)
        SaveAttribute(oRoot, "UPLTotaldPrice", mdUPLTotalMidPrice)
        SaveAttribute(oRoot, "UPLPrevDayTheo", mdUPLPrevDayTheo)
        SaveAttribute(oRoot, "UPLCurDayTheo", mdUPLCurDayTheo)
        SaveAttribute(oRoot, "UPLTotalTheo", mdUPLTotalTheo)

        ' Only the root element's markup is returned, without an XML declaration.
        BuildMessageXML = oRoot.OuterXml

    End Function


End Class
