' Holds one contract's definition as a versioned binary message. It can also produce an XML
' rendering and merge an updated copy into an existing instance. The property setters record
' whether any value actually changed. BuildMessageBytes writes every field in the current layout,
' and ParseMessageBytes reads it back, defaulting each group that a lower MessageVersion does not
' carry. Related contracts live in a RelationList keyed by priority, whose own change flag feeds
' the outer Changed property. ApplyChanges copies another instance through the same setters and
' calls Unprepared when Changed is set afterwards.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgContractDetails2
    Inherits Message

    ''' <summary>
    ''' Version stamped by the parameterless constructor and the highest layout handled here.
    ''' ParseMessageBytes tests MessageVersion against 2 through 13, so a new field must be appended
    ''' in both BuildMessageBytes and ParseMessageBytes behind a new test, and this number raised to
    ''' match.
    ''' </summary>
    Private Const mciMessageVersion As Short = 14

    ''' <summary>
    ''' Dirty flag for the scalar fields only; the Changed property combines it with
    ''' Relations.Changed.
    ''' </summary>
    Private mbChanged As Boolean
    Private msExchangeID As String
    Private msContractID As String
    Private menContractType As ContractType
    Private msDescription As String
    Private mdDayChangeTime As Date
    Private msDayChangeTimeExceptions As String
    Private mdDayChangeTimeAlt As Date
    Private mbDisabled As Boolean
    Private miYieldYears As Integer
    Private mdblYieldParValue As Double
    Private mdblYieldRate As Double
    Private miYieldValueDenominator As Integer
    Private mdblYieldRedemption As Double
    Private mdblYieldPaymentsPerYear As Double
    Private miYieldBasis As Integer
    Private msCurrency As String
    Private menCategory As CategoryType
    Private msStrikeDetails As String
    Private msDetailsJSON As String
    Private msContractRef As String
    Private msTradingSchedule As String
    Private msClearingCode As String
    Private msFloorCode As String
    Private msProductDescription As String
    Private mMarginMaintToInit As PercentOrNumber
    Private mMarginVolScan As PercentOrNumber
    Private mMarginSOM As PercentOrNumber
    Private mMarginInitialSpec As PercentOrNumber
    Private mMarginMaintenanceSpec As PercentOrNumber
    Private mMarginInitialHedge As PercentOrNumber
    Private mMarginMaintenanceHedge As PercentOrNumber
    Private mMaxDecimals As Integer
    ''' <summary>
    ''' Related contracts, at most one per priority. ParseMessageBytes replaces this list outright,
    ''' and ApplyChanges merges into it.
    ''' </summary>
    Public Relations As RelationList
    ''' <summary>
    ''' None of BuildMessageBytes, ParseMessageBytes, BuildMessageXML or ApplyChanges touches this,
    ''' so its contents stay with this instance and are never sent or merged.
    ''' </summary>
    Public WorkingData As Data

    Public Property Changed() As Boolean
        Get
            ' True when either the scalar fields or the relation list have changed since the flag
            ' was last cleared.
            Return mbChanged OrElse Relations.Changed
        End Get
        Set(value As Boolean)
            ' Writes both flags at once, so assigning False also clears relation changes; neither
            ' flag can be reset alone through this property.
            mbChanged = value
            Relations.Changed = value
        End Set
    End Property

    Public Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
        Set(ByVal Value As String)
            ' VB string <> treats Nothing and an empty string as equal, so switching between them
            ' does not mark the message changed. Every setter in this class sets the flag only on
            ' a real difference and never clears it.
            If msExchangeID <> Value Then
                msExchangeID = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property ContractID() As String
        Get
            Return msContractID
        End Get
        Set(ByVal Value As String)
            If msContractID <> Value Then
                msContractID = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property ContractType() As ContractType
        Get
            Return menContractType
        End Get
        Set(ByVal Value As ContractType)
            If menContractType <> Value Then
                menContractType = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property Description() As String
        Get
            Return msDescription
        End Get
        Set(ByVal Value As String)
            If msDescription <> Value Then
                msDescription = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property DayChangeTime() As Date
        Get
            Return mdDayChangeTime
        End Get
        Set(value As Date)
            ' Compares the full Date value, so the same clock time on a different date still
            ' counts as a change.
            If mdDayChangeTime <> value Then
                mdDayChangeTime = value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property DayChangeTimeExceptions() As String
        Get
            Return msDayChangeTimeExceptions
        End Get
        Set(ByVal Value As String)
            If msDayChangeTimeExceptions <> Value Then
                msDayChangeTimeExceptions = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property DayChangeTimeAlt() As Date
        Get
            Return mdDayChangeTimeAlt
        End Get
        Set(value As Date)
            If mdDayChangeTimeAlt <> value Then
                mdDayChangeTimeAlt = value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property Disabled() As Boolean
        Get
            Return mbDisabled
        End Get
        Set(ByVal Value As Boolean)
            If mbDisabled <> Value Then
                mbDisabled = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property YieldYears() As Integer
        Get
            Return miYieldYears
        End Get
        Set(ByVal Value As Integer)
            If miYieldYears <> Value Then
                miYieldYears = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property YieldParValue() As Double
        Get
            Return mdblYieldParValue
        End Get
        Set(ByVal Value As Double)
            ' Exact floating-point comparison: any difference, however small, marks a change. NaN
            ' never equals itself, so assigning NaN sets the flag every time.
            If mdblYieldParValue <> Value Then
                mdblYieldParValue = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property YieldRate() As Double
        Get
            Return mdblYieldRate
        End Get
        Set(ByVal Value As Double)
            If mdblYieldRate <> Value Then
                mdblYieldRate = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property YieldValueDenominator() As Integer
        Get
            Return miYieldValueDenominator
        End Get
        Set(ByVal Value As Integer)
            If miYieldValueDenominator <> Value Then
                miYieldValueDenominator = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property YieldRedemption() As Double
        Get
            Return mdblYieldRedemption
        End Get
        Set(ByVal Value As Double)
            If mdblYieldRedemption <> Value Then
                mdblYieldRedemption = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property YieldPaymentsPerYear() As Double
        Get
            Return mdblYieldPaymentsPerYear
        End Get
        Set(ByVal Value As Double)
            If mdblYieldPaymentsPerYear <> Value Then
                mdblYieldPaymentsPerYear = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property YieldBasis() As Integer
        Get
            Return miYieldBasis
        End Get
        Set(ByVal Value As Integer)
            If miYieldBasis <> Value Then
                miYieldBasis = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property Currency() As String
        Get
            Return msCurrency
        End Get
        Set(ByVal Value As String)
            If msCurrency <> Value Then
                msCurrency = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property Category() As CategoryType
        Get
            Return menCategory
        End Get
        Set(ByVal Value As CategoryType)
            If menCategory <> Value Then
                menCategory = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property StrikeDetails() As String
        Get
            Return msStrikeDetails
        End Get
        Set(ByVal Value As String)
            If msStrikeDetails <> Value Then
                msStrikeDetails = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property DetailsJSON() As String
        Get
            Return msDetailsJSON
        End Get
        Set(ByVal Value As String)
            If msDetailsJSON <> Value Then
                msDetailsJSON = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property ContractRef() As String
        Get
            Return msContractRef
        End Get
        Set(ByVal Value As String)
            If msContractRef <> Value Then
                msContractRef = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property TradingSchedule() As String
        Get
            Return msTradingSchedule
        End Get
        Set(ByVal Value As String)
            If msTradingSchedule <> Value Then
                msTradingSchedule = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property ClearingCode() As String
        Get
            Return msClearingCode
        End Get
        Set(ByVal Value As String)
            If msClearingCode <> Value Then
                msClearingCode = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property FloorCode() As String
        Get
            Return msFloorCode
        End Get
        Set(ByVal Value As String)
            If msFloorCode <> Value Then
                msFloorCode = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property ProductDescription() As String
        Get
            Return msProductDescription
        End Get
        Set(ByVal Value As String)
            If msProductDescription <> Value Then
                msProductDescription = Value
                mbChanged = True
            End If
        End Set
    End Property

    Public Property MarginMaintToInit() As PercentOrNumber
        Get
            Return mMarginMaintToInit
        End Get
        Set(ByVal Value As PercentOrNumber)
            ' A value whose Value is zero or negative is ignored, leaving the old margin and the
            ' flag as they were. Through this setter a margin can be replaced but not cleared;
            ' ParseMessageBytes writes the field directly when it needs Nothing.
            If mMarginMaintToInit <> Value Then
                If Value.Value > 0 Then
                    mMarginMaintToInit = Value
                    mbChanged = True
                End If
            End If
        End Set
    End Property

    Public Property MarginVolScan() As PercentOrNumber
        Get
            Return mMarginVolScan
        End Get
        Set(ByVal Value As PercentOrNumber)
            If mMarginVolScan <> Value Then
                If Value.Value > 0 Then
                    mMarginVolScan = Value
                    mbChanged = True
                End If
            End If
        End Set
    End Property

    Public Property MarginSOM() As PercentOrNumber
        Get
            Return mMarginSOM
        End Get
        Set(ByVal Value As PercentOrNumber)
            If mMarginSOM <> Value Then
                If Value.Value > 0 Then
                    mMarginSOM = Value
                    mbChanged = True
                End If
            End If
        End Set
    End Property

    Public Property MarginInitialSpec() As PercentOrNumber
        Get
            Return mMarginInitialSpec
        End Get
        Set(ByVal Value As PercentOrNumber)
            If mMarginInitialSpec <> Value Then
                If Value.Value > 0 Then
                    mMarginInitialSpec = Value
                    mbChanged = True
                End If
            End If
        End Set
    End Property

    Public Property MarginMaintenanceSpec() As PercentOrNumber
        Get
            Return mMarginMaintenanceSpec
        End Get
        Set(ByVal Value As PercentOrNumber)
            If mMarginMaintenanceSpec <> Value Then
                If Value.Value > 0 Then
                    mMarginMaintenanceSpec = Value
                    mbChanged = True
                End If
            End If
        End Set
    End Property

    Public Property MarginInitialHedge() As PercentOrNumber
        Get
            Return mMarginInitialHedge
        End Get
        Set(ByVal Value As PercentOrNumber)
            If mMarginInitialHedge <> Value Then
                If Value.Value > 0 Then
                    mMarginInitialHedge = Value
                    mbChanged = True
                End If
            End If
        End Set
    End Property

    Public Property MarginMaintenanceHedge() As PercentOrNumber
        Get
            Return mMarginMaintenanceHedge
        End Get
        Set(ByVal Value As PercentOrNumber)
            If mMarginMaintenanceHedge <> Value Then
                If Value.Value > 0 Then
                    mMarginMaintenanceHedge = Value
                    mbChanged = True
                End If
            End If
        End Set
    End Property

    Public Property MaxDecimals() As Integer
        Get
            Return mMaxDecimals
        End Get
        Set(ByVal Value As Integer)
            If mMaxDecimals <> Value Then
                mMaxDecimals = Value
                mbChanged = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Joins the two IDs with an underscore, e.g. "X" and "Y1" give "X_Y1". Nothing is escaped, so
    ''' IDs that themselves contain underscores can give the same key from different pairs
    ''' ("A_B"+"C" and "A"+"B_C" both give "A_B_C").
    ''' </summary>
    Public Shared Function Key(psExchangeID As String, psContractID As String) As String
        Return $"{psExchangeID}_{psContractID}"
    End Function

    Public Function Key() As String
        ' Uses the current IDs, so assigning ExchangeID or ContractID, including via ApplyChanges,
        ' changes the key this instance reports.
        Return MsgContractDetails2.Key(msExchangeID, msContractID)
    End Function

    Public Sub New()
        ' Creates an empty message stamped with the current version, for filling in through the
        ' properties.
        MyBase.New(T4.Messages.MessageType.ContractDetails2, T4.Messages.MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        ' Wraps received bytes together with the version they were written in. ParseMessageBytes
        ' decides which trailing groups exist by testing MessageVersion.
        MyBase.New(T4.Messages.MessageType.ContractDetails2, T4.Messages.MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Starting values before any assignment or parse. Fields not set here, such as contract type,
    ''' category, Disabled, the yield numbers, margins and MaxDecimals, keep their type defaults.
    ''' Relations starts as an empty list with Changed False.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        msExchangeID = ""
        msContractID = ""
        msDescription = ""
        msDayChangeTimeExceptions = "Sat=N;Sun=N"
        msCurrency = ""
        Relations = New RelationList
        mdDayChangeTime = CDate("1 jan 1900 18:00:00")
        ' ParseMessageBytes restores this same 19:30 value for versions up to 10, so the two
        ' defaults must be changed together.
        mdDayChangeTimeAlt = CDate("1 jan 1900 19:30:00")
        miYieldYears = 0
        msStrikeDetails = ""
        msContractRef = ""
        msTradingSchedule = ""
        msClearingCode = ""
        msFloorCode = ""
        msProductDescription = ""
        msDetailsJSON = ""
    End Sub

    ''' <summary>
    ''' Writes fields in a fixed order that ParseMessageBytes mirrors exactly. Everything after
    ''' mbDisabled corresponds, group by group, to one MessageVersion test there, in the same
    ''' sequence. Any reordering or insertion here misaligns every later read.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New MemoryStream
        Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)

        WriteShortString(loWriter, msExchangeID)
        WriteShortString(loWriter, msContractID)
        WriteInt(loWriter, Convert.ToInt32(menContractType), IntSize.Byte)
        WriteShortString(loWriter, msDescription)
        ' Dates are written as raw Int64 ticks. DateTimeKind is not stored, so values read back
        ' have Kind Unspecified.
        loWriter.Write(mdDayChangeTime.Ticks)
        WriteShortString(loWriter, msDayChangeTimeExceptions)
        WriteBoolean(loWriter, mbDisabled)
        WriteInt(loWriter, miYieldYears, IntSize.Byte)
        ' The six yield values are written only when YieldYears is positive, and the reader
        ' applies the same test to the byte it has just read, so the two conditions must stay
        ' identical. When YieldYears is zero, any yield values still held on this object are not
        ' sent.
        If miYieldYears > 0 Then
            loWriter.Write(mdblYieldParValue)
            loWriter.Write(mdblYieldRate)
            loWriter.Write(miYieldValueDenominator)
            loWriter.Write(mdblYieldRedemption)
            loWriter.Write(mdblYieldPaymentsPerYear)
            loWriter.Write(miYieldBasis)
        End If

        ' The relation count goes out as one byte. The relations follow in SortedList order,
        ' lowest priority first.
        WriteInt(loWriter, Relations.Count, IntSize.Byte)
        Dim loRelation As Relation
        For Each loRelation In Relations
            WriteShortString(loWriter, loRelation.ExchangeID)
            WriteShortString(loWriter, loRelation.ContractID)
            loWriter.Write(loRelation.StartDate.Ticks)
            loWriter.Write(loRelation.EndDate.Ticks)
            WriteInt(loWriter, Convert.ToInt32(loRelation.ContractType), IntSize.Byte)
            WriteInt(loWriter, loRelation.Priority, IntSize.Byte)
        Next

        WriteShortString(loWriter, msCurrency)
        WriteInt(loWriter, Convert.ToInt32(menCategory), IntSize.Byte)
        WriteShortString(loWriter, msStrikeDetails)
        WriteShortString(loWriter, msContractRef)

        ' Details are written in a second pass after ContractRef instead of with each relation,
        ' matching the later version test in ParseMessageBytes. Both passes walk the same sorted
        ' list, so the nth detail pairs with the nth relation.
        For Each loRelation In Relations
            WriteShortString(loWriter, loRelation.Details)
        Next

        ' TradingSchedule here, and DetailsJSON at the end, use BinaryWriter's own length-prefixed
        ' string format rather than WriteShortString. The reader must use ReadString for them.
        loWriter.Write(msTradingSchedule)
        WriteShortString(loWriter, msClearingCode)
        WriteShortString(loWriter, msProductDescription)
        WritePercentOrNumber(loWriter, mMarginMaintToInit)
        WritePercentOrNumber(loWriter, mMarginVolScan)
        WritePercentOrNumber(loWriter, mMarginSOM)
        WritePercentOrNumber(loWriter, mMarginInitialSpec)
        WritePercentOrNumber(loWriter, mMarginMaintenanceSpec)
        WritePercentOrNumber(loWriter, mMarginInitialHedge)
        WritePercentOrNumber(loWriter, mMarginMaintenanceHedge)
        loWriter.Write(mdDayChangeTimeAlt.Ticks)
        WriteShortString(loWriter, msFloorCode)
        ' MaxDecimals is written in variable-length 7-bit form and read back with Read7BitInt.
        Write7BitInt(loWriter, mMaxDecimals)
        loWriter.Write(msDetailsJSON)

        Return loStream.ToArray()
    End Function

    ''' <summary>
    ''' Reads the fixed head unconditionally, then each later group only if MessageVersion is above
    ''' its threshold, otherwise assigning a default. For a version-9 message, reading stops after
    ''' the first three margins. The four spec/hedge margins then become Nothing, DayChangeTimeAlt
    ''' 19:30, FloorCode empty, MaxDecimals 0 and DetailsJSON empty.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData As Byte())
        Dim loStream As New MemoryStream(pbData)
        Dim loReader As New BinaryReader(loStream, Encoding.UTF8)

        ' Replaces rather than merges, so relations from any earlier parse are discarded.
        Relations = New RelationList

        msExchangeID = ReadShortString(loReader)
        msContractID = ReadShortString(loReader)
        menContractType = CType(ReadInt(loReader, IntSize.Byte), ContractType)
        msDescription = ReadShortString(loReader)
        mdDayChangeTime = New Date(loReader.ReadInt64())
        msDayChangeTimeExceptions = ReadShortString(loReader)
        mbDisabled = ReadBoolean(loReader)

        ' Relations are gathered here first because their details come later in the stream and
        ' Relation's fields are read-only. Each one is rebuilt once its details are known.
        Dim loRelations As New List(Of Relation)

        ' Versions 1 and 2 carry no yield, relation, currency or category data. For them only
        ' YieldYears is reset; currency and category are left as they were.
        If MessageVersion > 2 Then
            miYieldYears = ReadInt(loReader, IntSize.Byte)
            If miYieldYears > 0 Then
                mdblYieldParValue = loReader.ReadDouble()
                mdblYieldRate = loReader.ReadDouble()
                miYieldValueDenominator = loReader.ReadInt32()
                mdblYieldRedemption = loReader.ReadDouble()
                mdblYieldPaymentsPerYear = loReader.ReadDouble()
                miYieldBasis = loReader.ReadInt32()
            End If

            ' A VB For loop evaluates its upper bound once, so the count byte is read a single
            ' time, before the first relation.
            For liIndex As Integer = 0 To ReadInt(loReader, IntSize.Byte) - 1
                Dim lsExchangeID As String = ReadShortString(loReader)
                Dim lsContractID As String = ReadShortString(loReader)
                Dim ldStartDate As New Date(loReader.ReadInt64())
                Dim ldEndDate As New Date(loReader.ReadInt64())
                Dim lenContractType As ContractType = CType(ReadInt(loReader, IntSize.Byte), ContractType)
                Dim liPriority As Integer = ReadInt(loReader, IntSize.Byte)
                ' Details start empty and are filled in below when the version carries them.
                loRelations.Add(New Relation(lsExchangeID, lsContractID, ldStartDate, ldEndDate, lenContractType, liPriority, ""))
            Next

            msCurrency = ReadShortString(loReader)
            menCategory = CType(ReadInt(loReader, IntSize.Byte), CategoryType)
        Else
            miYieldYears = 0
        End If

        If MessageVersion > 3 Then
            msStrikeDetails = ReadShortString(loReader)
        Else
            msStrikeDetails = ""
        End If

        If MessageVersion > 4 Then
            msContractRef = ReadShortString(loReader)
        Else
            msContractRef = ""
        End If

        ' One detail string per relation, in the order the relations were read. Going through Add
        ' sets Relations.Changed, so a freshly parsed message with relations reports Changed True
        ' until the flag is reset.
        If MessageVersion > 5 Then
            For Each loRelation As Relation In loRelations
                Dim lsDetails As String = ReadShortString(loReader)
                Relations.Add(New Relation(loRelation.ExchangeID, loRelation.ContractID, loRelation.StartDate, loRelation.EndDate, loRelation.ContractType, loRelation.Priority, lsDetails))
            Next
        Else
            ' Older layouts have no details, so relations are kept with the empty Details set
            ' above.
            For Each loRelation As Relation In loRelations
                Relations.Add(loRelation)
            Next
        End If

        If MessageVersion > 6 Then
            msTradingSchedule = loReader.ReadString()
        Else
            msTradingSchedule = ""
        End If

        If MessageVersion > 7 Then
            msClearingCode = ReadShortString(loReader)
            msProductDescription = ReadShortString(loReader)
        Else
            msClearingCode = ""
            msProductDescription = ""
        End If

        ' Margins absent from older layouts are set to Nothing directly on the fields, since the
        ' property setters would ignore non-positive values.
        If MessageVersion > 8 Then
            mMarginMaintToInit = ReadPercentOrNumber(loReader)
            mMarginVolScan = ReadPercentOrNumber(loReader)
            mMarginSOM = ReadPercentOrNumber(loReader)
        Else
            mMarginMaintToInit = Nothing
            mMarginVolScan = Nothing
            mMarginSOM = Nothing
        End If

        If MessageVersion > 9 Then
            mMarginInitialSpec = ReadPercentOrNumber(loReader)
            mMarginMaintenanceSpec = ReadPercentOrNumber(loReader)
            mMarginInitialHedge = ReadPercentOrNumber(loReader)
            mMarginMaintenanceHedge = ReadPercentOrNumber(loReader)
        Else
            mMarginInitialSpec = Nothing
            mMarginMaintenanceSpec = Nothing
            mMarginInitialHedge = Nothing
            mMarginMaintenanceHedge = Nothing
        End If

        If MessageVersion > 10 Then
            ' Ticks are read as written, so Kind comes back Unspecified, as with DayChangeTime.
            mdDayChangeTimeAlt = New Date(loReader.ReadInt64())
        Else
            ' Must match the default in InitMessageData, so that old and new instances agree.
            mdDayChangeTimeAlt = CDate("1 jan 1900 19:30:00")
        End If

        If MessageVersion > 11 Then
            msFloorCode = ReadShortString(loReader)
        Else
            msFloorCode = ""
        End If

        If MessageVersion > 12 Then
            mMaxDecimals = Read7BitInt(loReader)
        Else
            mMaxDecimals = 0
        End If

        If MessageVersion > 13 Then
            ' Last group in the layout; any field added later must be read after this one.
            msDetailsJSON = loReader.ReadString()
        Else
            msDetailsJSON = ""
        End If
    End Sub

    ''' <summary>
    ''' Builds one element named after MessageType, with an attribute per property and a Relation
    ''' child per entry in ascending priority. Enum values are written by name. Yield attributes
    ''' appear only when YieldYears is positive, as in the binary form.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New XmlDocument
        Dim loNode As XmlNode

        loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loDoc.AppendChild(loNode)

        XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loNode, "ContractType", Me.ContractType.ToString())
        XMLUtil.SaveAttribute(loNode, "Description", Description)
        XMLUtil.SaveAttribute(loNode, "DayChangeTime", DayChangeTime)
        XMLUtil.SaveAttribute(loNode, "DayChangeTimeExceptions", DayChangeTimeExceptions)
        XMLUtil.SaveAttribute(loNode, "DayChangeTimeAlt", DayChangeTimeAlt)
        XMLUtil.SaveAttribute(loNode, "Disabled", Disabled)
        XMLUtil.SaveAttribute(loNode, "Currency", Currency)
        XMLUtil.SaveAttribute(loNode, "Category", Category.ToString())
        XMLUtil.SaveAttribute(loNode, "StrikeDetails", StrikeDetails)
        XMLUtil.SaveAttribute(loNode, "ContractRef", ContractRef)
        XMLUtil.SaveAttribute(loNode, "TradingSchedule", TradingSchedule)
        XMLUtil.SaveAttribute(loNode, "ClearingCode", ClearingCode)
        XMLUtil.SaveAttribute(loNode, "FloorCode", FloorCode)
        XMLUtil.SaveAttribute(loNode, "ProductDescription", ProductDescription)
        XMLUtil.SaveAttribute(loNode, "MarginMaintToInit", MarginMaintToInit)
        XMLUtil.SaveAttribute(loNode, "MarginVolScan", MarginVolScan)
        XMLUtil.SaveAttribute(loNode, "MarginSOM", MarginSOM)
        XMLUtil.SaveAttribute(loNode, "MarginInitialSpec", MarginInitialSpec)
        XMLUtil.SaveAttribute(loNode, "MarginMaintenanceSpec", MarginMaintenanceSpec)
        XMLUtil.SaveAttribute(loNode, "MarginInitialHedge", MarginInitialHedge)
        XMLUtil.SaveAttribute(loNode, "MarginMaintenanceHedge", MarginMaintenanceHedge)
        XMLUtil.SaveAttribute(loNode, "MaxDecimals", MaxDecimals)
        XMLUtil.SaveAttribute(loNode, "DetailsJSON", DetailsJSON)

        If miYieldYears > 0 Then
            XMLUtil.SaveAttribute(loNode, "YieldYears", YieldYears)
            XMLUtil.SaveAttribute(loNode, "YieldParValue", YieldParValue)
            XMLUtil.SaveAttribute(loNode, "YieldRate", YieldRate)
            XMLUtil.SaveAttribute(loNode, "YieldValueDenominator", YieldValueDenominator)
            XMLUtil.SaveAttribute(loNode, "YieldRedemption", YieldRedemption)
            XMLUtil.SaveAttribute(loNode, "YieldPaymentsPerYear", YieldPaymentsPerYear)
            XMLUtil.SaveAttribute(loNode, "YieldBasis", YieldBasis)
        End If

        For Each loRelation As Relation In Relations
            Dim loRelationNode As XmlNode = loDoc.CreateNode(XmlNodeType.Element, "Relation", "")
            loNode.AppendChild(loRelationNode)
            XMLUtil.SaveAttribute(loRelationNode, "ExchangeID", loRelation.ExchangeID)
            XMLUtil.SaveAttribute(loRelationNode, "ContractID", loRelation.ContractID)
            XMLUtil.SaveAttribute(loRelationNode, "StartDate", loRelation.StartDate)
            XMLUtil.SaveAttribute(loRelationNode, "EndDate", loRelation.EndDate)
            XMLUtil.SaveAttribute(loRelationNode, "ContractType", loRelation.ContractType.ToString())
            XMLUtil.SaveAttribute(loRelationNode, "Priority", loRelation.Priority)
            XMLUtil.SaveAttribute(loRelationNode, "Details", loRelation.Details)
        Next

        ' Returns only the root element's markup, without an XML declaration.
        Return loNode.OuterXml
    End Function

    ''' <summary>
    ''' Merges poNew into this instance through the public setters, so the flag rises only for
    ''' values that differ. Margins that are zero or negative in poNew leave the current ones in
    ''' place. Relations merge by priority: a matching priority is replaced if any field differs, a
    ''' new priority is added, and priorities absent from poNew remain. A Nothing argument does
    ''' nothing.
    ''' </summary>
    Public Sub ApplyChanges(poNew As MsgContractDetails2)
        If poNew IsNot Nothing Then
            Category = poNew.Category
            ClearingCode = poNew.ClearingCode
            FloorCode = poNew.FloorCode
            ContractID = poNew.ContractID
            ContractRef = poNew.ContractRef
            Me.ContractType = poNew.ContractType
            Currency = poNew.Currency
            DayChangeTime = poNew.DayChangeTime
            DayChangeTimeExceptions = poNew.DayChangeTimeExceptions
            DayChangeTimeAlt = poNew.DayChangeTimeAlt
            Description = poNew.Description
            Disabled = poNew.Disabled
            ExchangeID = poNew.ExchangeID
            MarginInitialHedge = poNew.MarginInitialHedge
            MarginInitialSpec = poNew.MarginInitialSpec
            MarginMaintenanceHedge = poNew.MarginMaintenanceHedge
            MarginMaintenanceSpec = poNew.MarginMaintenanceSpec
            MarginMaintToInit = poNew.MarginMaintToInit
            MarginSOM = poNew.MarginSOM
            MarginVolScan = poNew.MarginVolScan
            ProductDescription = poNew.ProductDescription
            StrikeDetails = poNew.StrikeDetails
            TradingSchedule = poNew.TradingSchedule
            YieldBasis = poNew.YieldBasis
            YieldParValue = poNew.YieldParValue
            YieldPaymentsPerYear = poNew.YieldPaymentsPerYear
            YieldRate = poNew.YieldRate
            YieldRedemption = poNew.YieldRedemption
            YieldValueDenominator = poNew.YieldValueDenominator
            YieldYears = poNew.YieldYears
            MaxDecimals = poNew.MaxDecimals
            DetailsJSON = poNew.DetailsJSON

            TagDataCopyFrom(poNew)

            For Each loRelation As Relation In poNew.Relations
                Relations.Add(loRelation)
            Next

            ' Changed also reports earlier changes that were never reset, so Unprepared runs if
            ' the object was already dirty before this call, even when poNew matched it.
            If Changed Then
                Unprepared()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Immutable record of a related contract. Changing any field, including Details, means
    ''' building a new instance, as ParseMessageBytes does.
    ''' </summary>
    Public Class Relation
        Public ReadOnly ExchangeID As String
        Public ReadOnly ContractID As String
        Public ReadOnly StartDate As Date
        Public ReadOnly EndDate As Date
        Public ReadOnly ContractType As ContractType
        Public ReadOnly Priority As Integer
        Public ReadOnly Details As String

        Public Sub New(psExchangeID As String, psContractID As String, pdStartDate As Date, pdEndDate As Date, penContractType As ContractType, piPriority As Integer, psDetails As String)
            ExchangeID = psExchangeID
            ContractID = psContractID
            StartDate = pdStartDate
            EndDate = pdEndDate
            ContractType = penContractType
            Priority = piPriority
            Details = psDetails
        End Sub

    End Class

    ''' <summary>
    ''' Keeps relations in a SortedList keyed by Priority, so each priority holds at most one
    ''' relation and enumeration runs in ascending priority.
    ''' </summary>
    Public Class RelationList

        Private moCol As SortedList
        ''' <summary>
        ''' Set only by Add when something is inserted or replaced. Clear leaves it alone, and the
        ''' outer Changed setter assigns it directly.
        ''' </summary>
        Public Changed As Boolean

        Friend Sub New()
            moCol = New SortedList
            Changed = False
        End Sub

        Public Sub Add(poRelation As Relation)
            ' SortedList's indexer returns Nothing for a missing key, so a new priority falls
            ' through to a plain insert. If Relation is ever replaced by a non-reference type,
            ' this cast and test need revisiting.
            Dim loExisting As Relation = CType(moCol.Item(poRelation.Priority), Relation)

            If loExisting Is Nothing Then
                moCol(poRelation.Priority) = poRelation
                Changed = True
            Else
                ' Replaces only when some field differs, so re-adding an identical relation leaves
                ' Changed as it was. Example: priority 1 holds contract A; adding priority 1 for
                ' contract B overwrites A, because the priority is the key.
                If loExisting.ExchangeID <> poRelation.ExchangeID OrElse
                    loExisting.ContractID <> poRelation.ContractID OrElse
                    loExisting.StartDate <> poRelation.StartDate OrElse
                    loExisting.EndDate <> poRelation.EndDate OrElse
                    loExisting.ContractType <> poRelation.ContractType OrElse
                    loExisting.Priority <> poRelation.Priority OrElse
                    loExisting.Details <> poRelation.Details Then

                    moCol(poRelation.Priority) = poRelation
                    Changed = True

                End If
            End If
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As Relation
            Get
                ' The index is a position in priority order, not a priority. With priorities 5 and
                ' 2 stored, Item(0) is the priority-2 relation; an index at or beyond Count
                ' throws.
                Return CType(moCol.GetByIndex(index), Relation)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        ''' <summary>
        ''' A public GetEnumerator lets VB's For Each iterate this class even though it declares no
        ''' interface. Values come out in ascending priority.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator
            Dim loEnum As IEnumerator
            loEnum = moCol.Values.GetEnumerator
            Return loEnum
        End Function

        Public Sub Clear()
            ' Does not set Changed, so emptying the list by itself is not reported through the
            ' outer Changed property.
            moCol.Clear()
        End Sub

    End Class

    ''' <summary>
    ''' Plain holder of extra per-contract values. None of its fields take part in this message's
    ''' bytes, XML or ApplyChanges.
    ''' </summary>
    Public Class Data

        Public PriceCode As String
        Public TickValue As Double
        Public RTSPriceCode As String
        Public RTSNumerator As Integer
        Public RTSDenominator As Integer
        Public AutoGenerateStrategies As StrategyType
        Public RealDecimals As Integer
        Public DisplayDecimals As Integer
        Public ClearingDecimals As Integer
        ''' <summary>
        ''' Obsolete with False produces compiler warnings, not errors, at each use, so existing
        ''' code that reads these fields still builds.
        ''' </summary>
        <Obsolete("Denominator supported for backward compatibility only", False)>
        Public Denominator As Integer
        <Obsolete("Numerator supported for backward compatibility only", False)>
        Public Numerator As Integer
        ''' <summary>
        ''' Nullable, so an unset value stays distinct from zero until something assigns it.
        ''' </summary>
        Public MinPriceIncrement As Price? = Nothing
        Public Decimals? As Integer = Nothing
        Public SubscribeDepth As Boolean
        Public ImpliedPricing As ImpliedPricingType
        ''' <summary>
        ''' Both volume fields default to 1 rather than 0, so a Data built without them still holds
        ''' non-zero values.
        ''' </summary>
        Public VolumeDenominator As Integer = 1
        Public VolumeIncrement As Integer = 1
        Public MCQuoteGroup As String = ""
        Public Group As String = ""
        Public Mode As MarketMode = 0
        Public OrderTypes As Integer = 0
        Public ExchangeDetailsJSON As String = ""
        Public ExchangeCurrency As String = ""

    End Class

End Class
