''' <summary>
''' Converts contract details to and from a compact binary payload and combines many contracts into
''' one batched payload. MsgContractDetailsD wraps one MsgContractDetails2. It writes a flag map of
''' which fields differ from fixed defaults, then writes only those fields, and on parse it restores
''' the defaults for any field whose flag is absent. MsgContractDetailsMulti holds an exchange ID in
''' front of a list kept by its MessageArray base. MsgContractDetailsMultiD encodes such a list by
''' writing each contract as a length-prefixed MsgContractDetailsD payload. In every pair,
''' BuildMessageBytes and ParseMessageBytes must write and read the fields in exactly the same
''' order, because nothing in the stream marks where one field ends and the next begins.
''' </summary>
Public Class MsgContractDetailsD
    Inherits Message

    ''' <summary>
    ''' Given to the base as the version this class writes; the parsing constructor passes it along
    ''' with the version carried by the incoming bytes.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1
    Public Message As MsgContractDetails2

    ''' <summary>
    ''' These defaults are used twice: the build compares against them to decide whether to omit a
    ''' field, and the parse assigns them when the flag is absent. Changing one therefore changes
    ''' what already-encoded messages decode to. The comparison uses full DateTime equality, so the
    ''' same clock time on a different date still sets the flag.
    ''' </summary>
    Shared ReadOnly def_DayChangeTime As DateTime = New DateTime(1900, 1, 1, 18, 0, 0)
    Shared ReadOnly def_DayChangeTimeAlt As DateTime = New DateTime(1900, 1, 1, 19, 30, 0)
    ''' <summary>
    ''' Default validity window for relations; it plays the same omit-and-restore role as the day
    ''' change defaults.
    ''' </summary>
    Shared ReadOnly def_StartDate As Date = New DateTime(2010, 1, 1)
    Shared ReadOnly def_EndDate As Date = New DateTime(2100, 1, 1)

    ''' <summary>
    ''' Leaves Message unset, so a caller must assign it before the bytes are built.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.ContractDetailsD, MessageCategory.Depth, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' MsgContractDetailsMultiD.ParseMessageBytes calls this with each length-prefixed slice and
    ''' the outer message's version.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ContractDetailsD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Wraps an existing contract for encoding; MsgContractDetailsMultiD.BuildMessageBytes creates
    ''' one per contract.
    ''' </summary>
    Public Sub New(ByVal poMessage As MsgContractDetails2)
        MyBase.New(MessageType.ContractDetailsD, MessageCategory.Depth, mciMessageVersion)
        Message = poMessage
    End Sub

    ''' <summary>
    ''' Has no state to reset, because Message is supplied by a constructor or replaced on parse.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
    End Sub

    ''' <summary>
    ''' Writes the exchange ID, contract ID and description unconditionally, then the property map,
    ''' then each flagged field. The fields follow a fixed order that is not the bit order of PMAP;
    ''' ParseMessageBytes follows the same order.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objMemoryStream As New System.IO.MemoryStream
        Dim objWriter As New System.IO.BinaryWriter(objMemoryStream, System.Text.Encoding.UTF8)

        With Message
            WriteExchangeID(objWriter, .ExchangeID)
            WriteShortString(objWriter, .ContractID)
            WriteShortString(objWriter, .Description)

            'Build Property Map
            Dim oPMAP As PMAP
            ' One flag covers all seven yield fields and is keyed on YieldYears alone. If
            ' YieldYears is 0, the other yield values are not written, and after a parse they keep
            ' whatever a new MsgContractDetails2 holds.
            If .YieldYears > 0 Then oPMAP = oPMAP Or PMAP.Yield
            ' Disabled has no payload; the bit itself is the value, and the parser sets True when
            ' it sees it.
            If .Disabled Then oPMAP = oPMAP Or PMAP.Disabled
            If .ContractType <> ContractType.Spot Then oPMAP = oPMAP Or PMAP.ContractType
            If .DayChangeTime <> def_DayChangeTime Then oPMAP = oPMAP Or PMAP.DayChangeTime
            If .DayChangeTimeAlt <> def_DayChangeTimeAlt Then oPMAP = oPMAP Or PMAP.DayChangeTimeAlt
            ' VB string comparison treats Nothing as equal to "", so empty and Nothing strings in
            ' these checks are both omitted.
            If .DayChangeTimeExceptions <> "Sat=N;Sun=N" Then oPMAP = oPMAP Or PMAP.DayChangeTimeExceptions
            ' Relations must be non-null here. The flag is set only for a non-empty list, so a
            ' count of zero is never written.
            If .Relations.Count > 0 Then oPMAP = oPMAP Or PMAP.RelationsCount
            If .Currency <> "USD" Then oPMAP = oPMAP Or PMAP.Currency
            If .Category <> CategoryType.None Then oPMAP = oPMAP Or PMAP.Category
            If .MaxDecimals <> 0 Then oPMAP = oPMAP Or PMAP.MaxDecimals
            If .StrikeDetails <> "" Then oPMAP = oPMAP Or PMAP.StrikeDetails
            If .ContractRef <> "" Then oPMAP = oPMAP Or PMAP.ContractRef
            If .ClearingCode <> "" Then oPMAP = oPMAP Or PMAP.ClearingCode
            If .ProductDescription <> "" Then oPMAP = oPMAP Or PMAP.ProductDescription
            If .FloorCode <> "" Then oPMAP = oPMAP Or PMAP.FloorCode
            If .TradingSchedule <> "" Then oPMAP = oPMAP Or PMAP.TradingSchedule
            ' For the nullable margins, the flag mirrors HasValue, so an unset margin round-trips
            ' as absent rather than as zero.
            If .MarginMaintToInit.HasValue Then oPMAP = oPMAP Or PMAP.MarginMaintToInit
            If .MarginVolScan.HasValue Then oPMAP = oPMAP Or PMAP.MarginVolScan
            If .MarginSOM.HasValue Then oPMAP = oPMAP Or PMAP.MarginSOM
            If .MarginInitialSpec.HasValue Then oPMAP = oPMAP Or PMAP.MarginInitialSpec
            If .MarginMaintenanceSpec.HasValue Then oPMAP = oPMAP Or PMAP.MarginMaintenanceSpec
            If .MarginInitialHedge.HasValue Then oPMAP = oPMAP Or PMAP.MarginInitialHedge
            If .MarginMaintenanceHedge.HasValue Then oPMAP = oPMAP Or PMAP.MarginMaintenanceHedge
            If .DetailsJSON <> "" Then oPMAP = oPMAP Or PMAP.DetailsJson

            Write7BitInt(objWriter, oPMAP)
            If oPMAP.HasFlag(PMAP.ContractType)                        Then Write7BitInt(objWriter, .ContractType)
            If oPMAP.HasFlag(PMAP.DayChangeTime)                       Then Write7BitDatetime(objWriter, .DayChangeTime)
            If oPMAP.HasFlag(PMAP.DayChangeTimeAlt)                    Then Write7BitDatetime(objWriter, .DayChangeTimeAlt)
            If oPMAP.HasFlag(PMAP.DayChangeTimeExceptions)             Then WriteShortString(objWriter, .DayChangeTimeExceptions)
            If oPMAP.HasFlag(PMAP.Yield)                               Then Write7BitInt(objWriter, .YieldYears)
            ' Doubles are sent as invariant-culture text so the decimal separator does not depend
            ' on the machine's locale; the parser uses the same format info.
            If oPMAP.HasFlag(PMAP.Yield)                               Then WriteShortString(objWriter, .YieldParValue.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            If oPMAP.HasFlag(PMAP.Yield)                               Then WriteShortString(objWriter, .YieldRate.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            If oPMAP.HasFlag(PMAP.Yield)                               Then Write7BitInt(objWriter, .YieldValueDenominator)
            If oPMAP.HasFlag(PMAP.Yield)                               Then WriteShortString(objWriter, .YieldRedemption.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            If oPMAP.HasFlag(PMAP.Yield)                               Then WriteShortString(objWriter, .YieldPaymentsPerYear.ToString(Globalization.NumberFormatInfo.InvariantInfo))
            If oPMAP.HasFlag(PMAP.Yield)                               Then Write7BitInt(objWriter, .YieldBasis)
            ' Writes the count, then each relation's exchange ID and contract ID, followed by that
            ' relation's own flag map and optional fields. Priority is omitted when it equals 5.
            If oPMAP.HasFlag(PMAP.RelationsCount) Then
                Write7BitInt(objWriter, .Relations.Count)
                For Each objRelation As T4.Messages.MsgContractDetails2.Relation In .Relations
                    WriteExchangeID(objWriter, objRelation.ExchangeID)
                    WriteShortString(objWriter, objRelation.ContractID)

                    Dim oRMAP As RelationsPMAP
                    If objRelation.ContractType <> ContractType.Spot Then oRMAP = oRMAP Or RelationsPMAP.ContractType
                    If objRelation.Priority <> 5 Then oRMAP = oRMAP Or RelationsPMAP.Priority
                    If objRelation.Details <> "" Then oRMAP = oRMAP Or RelationsPMAP.Details
                    If objRelation.StartDate <> def_StartDate Then oRMAP = oRMAP Or RelationsPMAP.StartDate
                    If objRelation.EndDate <> def_EndDate Then oRMAP = oRMAP Or RelationsPMAP.EndDate

                    Write7BitInt(objWriter, oRMAP)
                    If oRMAP.HasFlag(RelationsPMAP.ContractType) Then Write7BitInt(objWriter, objRelation.ContractType)
                    If oRMAP.HasFlag(RelationsPMAP.StartDate)    Then Write7BitDatetime(objWriter, objRelation.StartDate)
                    ' The end date is encoded relative to the start date. If StartDate was
                    ' omitted, the start equals the default, which is exactly what the reader
                    ' substitutes before decoding the end, so both sides use the same base.
                    If oRMAP.HasFlag(RelationsPMAP.EndDate)      Then Write7BitDatetime(objWriter, objRelation.EndDate, objRelation.StartDate)
                    If oRMAP.HasFlag(RelationsPMAP.Priority)     Then Write7BitInt(objWriter, objRelation.Priority)
                    If oRMAP.HasFlag(RelationsPMAP.Details)      Then WriteShortString(objWriter, objRelation.Details)
                Next
            End If
            If oPMAP.HasFlag(PMAP.Currency)                            Then WriteShortString(objWriter, .Currency)
            If oPMAP.HasFlag(PMAP.Category)                            Then Write7BitInt(objWriter, .Category)
            If oPMAP.HasFlag(PMAP.MaxDecimals)                         Then Write7BitInt(objWriter, .MaxDecimals)
            If oPMAP.HasFlag(PMAP.StrikeDetails)                       Then WriteShortString(objWriter, .StrikeDetails)
            If oPMAP.HasFlag(PMAP.ContractRef)                         Then WriteShortString(objWriter, .ContractRef)
            If oPMAP.HasFlag(PMAP.ClearingCode)                        Then WriteShortString(objWriter, .ClearingCode)
            If oPMAP.HasFlag(PMAP.ProductDescription)                  Then WriteShortString(objWriter, .ProductDescription)
            If oPMAP.HasFlag(PMAP.FloorCode)                           Then WriteShortString(objWriter, .FloorCode)
            ' TradingSchedule uses BinaryWriter's own length-prefixed string rather than
            ' WriteShortString, so the reader must use ReadString for this field. The flag is set
            ' only for a non-empty value, so Nothing never reaches Write.
            If oPMAP.HasFlag(PMAP.TradingSchedule)                     Then objWriter.Write(.TradingSchedule)
            ' Margins go through WritePercentOrNumber, and ReadPercentOrNumber must decode them.
            If oPMAP.HasFlag(PMAP.MarginMaintToInit)                   Then WritePercentOrNumber(objWriter, .MarginMaintToInit)
            If oPMAP.HasFlag(PMAP.MarginVolScan)                       Then WritePercentOrNumber(objWriter, .MarginVolScan)
            If oPMAP.HasFlag(PMAP.MarginSOM)                           Then WritePercentOrNumber(objWriter, .MarginSOM)
            If oPMAP.HasFlag(PMAP.MarginInitialSpec)                   Then WritePercentOrNumber(objWriter, .MarginInitialSpec)
            If oPMAP.HasFlag(PMAP.MarginMaintenanceSpec)               Then WritePercentOrNumber(objWriter, .MarginMaintenanceSpec)
            If oPMAP.HasFlag(PMAP.MarginInitialHedge)                  Then WritePercentOrNumber(objWriter, .MarginInitialHedge)
            If oPMAP.HasFlag(PMAP.MarginMaintenanceHedge)              Then WritePercentOrNumber(objWriter, .MarginMaintenanceHedge)
            If oPMAP.HasFlag(PMAP.DetailsJson)                         Then WriteShortString(objWriter, .DetailsJSON)
        End With

        Return objMemoryStream.ToArray
    End Function

    ''' <summary>
    ''' Decodes into a brand-new MsgContractDetails2 with a fresh RelationList, replacing any
    ''' previous Message.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim objMemoryStream As New System.IO.MemoryStream(pbData)
        Dim objReader As New System.IO.BinaryReader(objMemoryStream, System.Text.Encoding.UTF8)

        Message = New MsgContractDetails2
        Message.Relations = New MsgContractDetails2.RelationList

        With Message
            .ExchangeID = ReadExchangeID(objReader)
            .ContractID = ReadShortString(objReader)
            .Description = ReadShortString(objReader)

            ' Read Property Map
            Dim oPMAP As PMAP = Read7BitInt(objReader)

            ' Each Else branch assigns the same default that the build compared against, so an
            ' omitted field comes back equal to what was sent.
            If oPMAP.HasFlag(PMAP.ContractType) Then .ContractType = CType(Read7BitInt(objReader), ContractType) Else .ContractType = ContractType.Spot
            If oPMAP.HasFlag(PMAP.DayChangeTime) Then .DayChangeTime = Read7BitDatetime(objReader) Else .DayChangeTime = def_DayChangeTime
            If oPMAP.HasFlag(PMAP.DayChangeTimeAlt) Then .DayChangeTimeAlt = Read7BitDatetime(objReader) Else .DayChangeTimeAlt = def_DayChangeTimeAlt
            If oPMAP.HasFlag(PMAP.DayChangeTimeExceptions) Then .DayChangeTimeExceptions = ReadShortString(objReader) Else .DayChangeTimeExceptions = "Sat=N;Sun=N"
            ' The seven yield reads must stay in the same order as the writes, because they share
            ' a single flag.
            If oPMAP.HasFlag(PMAP.Yield) Then .YieldYears = Read7BitInt(objReader)
            If oPMAP.HasFlag(PMAP.Yield) Then .YieldParValue = Double.Parse(ReadShortString(objReader), Globalization.NumberFormatInfo.InvariantInfo)
            If oPMAP.HasFlag(PMAP.Yield) Then .YieldRate = Double.Parse(ReadShortString(objReader), Globalization.NumberFormatInfo.InvariantInfo)
            If oPMAP.HasFlag(PMAP.Yield) Then .YieldValueDenominator = Read7BitInt(objReader)
            If oPMAP.HasFlag(PMAP.Yield) Then .YieldRedemption = Double.Parse(ReadShortString(objReader), Globalization.NumberFormatInfo.InvariantInfo)
            If oPMAP.HasFlag(PMAP.Yield) Then .YieldPaymentsPerYear = Double.Parse(ReadShortString(objReader), Globalization.NumberFormatInfo.InvariantInfo)
            If oPMAP.HasFlag(PMAP.Yield) Then .YieldBasis = Read7BitInt(objReader)

            If oPMAP.HasFlag(PMAP.RelationsCount) Then
                ' VB evaluates the For upper bound once, so the count is read from the stream
                ' before the first relation. A count of 0 would run no iterations.
                For n As Integer = 0 To Read7BitInt(objReader) - 1
                    Dim sExchangeID As String = ReadExchangeID(objReader)
                    Dim sContractID As String = ReadShortString(objReader)

                    ' Fields are decoded in wire order into locals, because the Relation
                    ' constructor takes its arguments in a different order.
                    Dim oRMAP As RelationsPMAP = Read7BitInt(objReader)
                    Dim eContractType As ContractType
                    If oRMAP.HasFlag(RelationsPMAP.ContractType) Then eContractType = CType(Read7BitInt(objReader), ContractType) Else eContractType = ContractType.Spot
                    Dim eStartDate As DateTime
                    If oRMAP.HasFlag(RelationsPMAP.StartDate) Then eStartDate = Read7BitDatetime(objReader) Else eStartDate = def_StartDate
                    Dim eEndDate As DateTime
                    ' Decodes the end date relative to eStartDate, so the start date must already
                    ' be resolved, either read or defaulted.
                    If oRMAP.HasFlag(RelationsPMAP.EndDate) Then eEndDate = Read7BitDatetime(objReader, eStartDate) Else eEndDate = def_EndDate
                    Dim iPriority As Integer
                    If oRMAP.HasFlag(RelationsPMAP.Priority) Then iPriority = Read7BitInt(objReader) Else iPriority = 5
                    Dim sDetails As String = ""
                    If oRMAP.HasFlag(RelationsPMAP.Details) Then sDetails = ReadShortString(objReader)

                    .Relations.Add(New MsgContractDetails2.Relation(sExchangeID, sContractID, eStartDate, eEndDate, eContractType, iPriority, sDetails))
                Next
            End If
            If oPMAP.HasFlag(PMAP.Currency) Then .Currency = ReadShortString(objReader) Else .Currency = "USD"
            If oPMAP.HasFlag(PMAP.Category) Then .Category = CType(Read7BitInt(objReader), CategoryType) Else .Category = CategoryType.None
            ' Fields without an Else keep the initial value of a new MsgContractDetails2 when
            ' absent, which must match what the build treats as its default (0 or "").
            If oPMAP.HasFlag(PMAP.MaxDecimals) Then .MaxDecimals = Read7BitInt(objReader)
            If oPMAP.HasFlag(PMAP.StrikeDetails) Then .StrikeDetails = ReadShortString(objReader)
            If oPMAP.HasFlag(PMAP.ContractRef) Then .ContractRef = ReadShortString(objReader)
            If oPMAP.HasFlag(PMAP.ClearingCode) Then .ClearingCode = ReadShortString(objReader)
            If oPMAP.HasFlag(PMAP.ProductDescription) Then .ProductDescription = ReadShortString(objReader)
            If oPMAP.HasFlag(PMAP.FloorCode) Then .FloorCode = ReadShortString(objReader)
            ' Pairs with objWriter.Write in the build; WriteShortString and ReadShortString would
            ' misread this field.
            If oPMAP.HasFlag(PMAP.TradingSchedule) Then .TradingSchedule = objReader.ReadString()
            If oPMAP.HasFlag(PMAP.MarginMaintToInit) Then .MarginMaintToInit = ReadPercentOrNumber(objReader)
            If oPMAP.HasFlag(PMAP.MarginVolScan) Then .MarginVolScan = ReadPercentOrNumber(objReader)
            If oPMAP.HasFlag(PMAP.MarginSOM) Then .MarginSOM = ReadPercentOrNumber(objReader)
            If oPMAP.HasFlag(PMAP.MarginInitialSpec) Then .MarginInitialSpec = ReadPercentOrNumber(objReader)
            If oPMAP.HasFlag(PMAP.MarginMaintenanceSpec) Then .MarginMaintenanceSpec = ReadPercentOrNumber(objReader)
            If oPMAP.HasFlag(PMAP.MarginInitialHedge) Then .MarginInitialHedge = ReadPercentOrNumber(objReader)
            If oPMAP.HasFlag(PMAP.MarginMaintenanceHedge) Then .MarginMaintenanceHedge = ReadPercentOrNumber(objReader)
            If oPMAP.HasFlag(PMAP.DetailsJson) Then .DetailsJSON = ReadShortString(objReader)
            ' Reads no bytes, because Disabled is carried only by its bit.
            If oPMAP.HasFlag(PMAP.Disabled) Then .Disabled = True

        End With
    End Sub

    ''' <summary>
    ''' Delegates XML output to the wrapped contract.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Return Message.ToXML
    End Function

    ''' <summary>
    ''' These bit values are part of the wire format. Renumbering or reusing a bit changes how
    ''' existing payloads decode, and new fields need both a new bit and a matching read and write
    ''' at the same point in the order.
    ''' </summary>
    <Flags>
    Private Enum PMAP
        None                             = 0
        DayChangeTime                    = 1 << 0
        DayChangeTimeAlt                 = 1 << 1
        DayChangeTimeExceptions          = 1 << 2
        RelationsCount                   = 1 << 3
        Currency                         = 1 << 4
        Category                         = 1 << 5
        MaxDecimals                      = 1 << 6
        ContractType                     = 1 << 7
        StrikeDetails                    = 1 << 8
        ContractRef                      = 1 << 9
        ClearingCode                     = 1 << 10
        ProductDescription               = 1 << 11
        FloorCode                        = 1 << 12
        TradingSchedule                  = 1 << 13
        MarginMaintToInit                = 1 << 14
        MarginVolScan                    = 1 << 15
        MarginSOM                        = 1 << 16
        MarginInitialSpec                = 1 << 17
        MarginMaintenanceSpec            = 1 << 18
        MarginInitialHedge               = 1 << 19
        MarginMaintenanceHedge           = 1 << 20
        Yield                            = 1 << 21
        Disabled                         = 1 << 22
        DetailsJson                      = 1 << 23
    End Enum

    ''' <summary>
    ''' RelationsPMAP is a per-relation flag map whose first member, None, is implicitly 0. Its bits
    ''' are wire format in the same way as PMAP.
    ''' </summary>
    <Flags>
    Private Enum RelationsPMAP
        None

        Priority = 1 << 0
        StartDate = 1 << 1
        EndDate = 1 << 2
        Details = 1 << 3
        ContractType = 1 << 4

    End Enum

End Class

''' <summary>
''' Holds a list of contracts through MessageArray, plus an exchange ID that is written before the
''' list.
''' </summary>
Public Class MsgContractDetailsMulti
    Inherits MessageArray

    Public ExchangeID As String

    Public Sub New()
        MyBase.New(MessageType.ContractDetailsMulti, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ContractDetailsMulti, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.BaseInitMessageData()

        ' BaseInitMessageData resets the list, then the exchange ID is cleared.
        ExchangeID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objMemoryStream As New System.IO.MemoryStream
        Dim objWriter As New System.IO.BinaryWriter(objMemoryStream, System.Text.Encoding.UTF8)

        ' IfNull substitutes "" so BinaryWriter.Write never receives Nothing. This class uses a
        ' plain length-prefixed string rather than WriteExchangeID, and ParseMessageBytes mirrors
        ' that with ReadString.
        objWriter.Write(IfNull(ExchangeID, ""))
        MyBase.BaseBuildMessageBytes(objWriter)

        Return objMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim objMemoryStream As New System.IO.MemoryStream(pbData)
        Dim objReader As New System.IO.BinaryReader(objMemoryStream, System.Text.Encoding.UTF8)

        ExchangeID = objReader.ReadString
        ' The exchange ID must be read before handing the rest of the stream to the base.
        MyBase.BaseParseMessageBytes(objReader)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim omXMLDoc As New System.Xml.XmlDocument
        ' The root element is named after the message type, with the exchange ID as an attribute
        ' and the list items added by ListToXML.
        Dim omRootNode As System.Xml.XmlNode = omXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        omXMLDoc.AppendChild(omRootNode)

        XMLUtil.SaveAttribute(omRootNode, "ExchangeID", ExchangeID)
        ListToXML(omRootNode)

        Return omRootNode.OuterXml
    End Function

End Class

''' <summary>
''' Carries a MsgContractDetailsMulti as a count followed by length-prefixed MsgContractDetailsD
''' payloads, so each contract reuses the single-contract encoding.
''' </summary>
Public Class MsgContractDetailsMultiD
    Inherits Message

    Private Const mciMessageVersion As Short = 1
    Public Message As MsgContractDetailsMulti

    Public Sub New()
        MyBase.New(MessageType.ContractDetailsMultiD, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.ContractDetailsMultiD, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Wraps an existing list for encoding; Message must be set before BuildMessageBytes runs.
    ''' </summary>
    Public Sub New(ByVal poMessage As MsgContractDetailsMulti)
        MyBase.New(MessageType.ContractDetailsMultiD, MessageCategory.Depth, mciMessageVersion)
        Message = poMessage
    End Sub

    Protected Overrides Sub InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objMemoryStream As New System.IO.MemoryStream
        Dim objWriter As New System.IO.BinaryWriter(objMemoryStream, System.Text.Encoding.UTF8)

        WriteExchangeID(objWriter, Message.ExchangeID)
        ' The count comes first so the reader knows how many slices follow. For example, two
        ' contracts encoding to 40 and 55 bytes produce 2, then 40 and those 40 bytes, then 55 and
        ' those 55 bytes.
        Write7BitInt(objWriter, Message.Count)
        For Each objContract As MsgContractDetails2 In Message
            Dim omMsg As New MsgContractDetailsD(objContract)
            ' The length prefix lets the reader cut out each inner payload exactly, without
            ' needing to understand the inner fields.
            Write7BitInt(objWriter, omMsg.Bytes.Length)
            objWriter.Write(omMsg.Bytes)
        Next
        Return objMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim objMemoryStream As New System.IO.MemoryStream(pbData)
        Dim objReader As New System.IO.BinaryReader(objMemoryStream, System.Text.Encoding.UTF8)

        ' Builds a new list each time, replacing any previous Message.
        Message = New MsgContractDetailsMulti

        Message.ExchangeID = ReadExchangeID(objReader)

        ' The upper bound is evaluated once, so the contract count is read before the first length
        ' prefix.
        For i As Integer = 0 To Read7BitInt(objReader) - 1
            Dim iBytes As Integer = Read7BitInt(objReader)
            ' ReadBytes returns fewer bytes than requested if the stream ends early. The inner
            ' parse then works on that shorter slice.
            Dim bBytes As Byte() = objReader.ReadBytes(iBytes)
            ' The inner message is parsed with the outer message's version, so both levels share
            ' one version number.
            Dim omMsg As New MsgContractDetailsD(MessageVersion, bBytes)
            Message.Add(omMsg.Message)
        Next
    End Sub

    ''' <summary>
    ''' The XML comes from the wrapped list, including its exchange ID attribute.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Return Message.ToXML
    End Function

End Class
