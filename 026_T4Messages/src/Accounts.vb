'V3 AccountUpdate message.
'This version of the AccountUPdate message should be used as an InternalChange Message.
'Note 2 : ReadOnly "Delta" property added to return both the Fillled and Working Deltas.
Public Class MsgAccountUpdate3
    Inherits Message
    Private Const mciMessageVersion As Short = 3

    ''' <summary>
    ''' Public field rather than a property, so assigning it never sets Changed. It is the first
    ''' item in the binary layout and is written with BinaryWriter.Write(String), which throws if
    ''' the value is Nothing.
    ''' </summary>
    Public AccountID As String

    ''' <summary>
    ''' The status is serialized as a single value of IntSize.Byte width. The write in
    ''' BuildMessageBytes and the read in ParseMessageBytes use the same width and must change
    ''' together.
    ''' </summary>
    Private menStatus As AccountStatus

    ''' <summary>
    ''' Every amount in this class is a Decimal, while MsgAccountUpdate2 holds most of the same
    ''' names as Double.
    ''' </summary>
    Private mdecBalance As Decimal
    Private mdecRPL As Decimal
    Private mdecOvernightUPL As Decimal

    Private mdecMargin As Decimal
    Private mdecDayMargin As Decimal
    Private mdecFullMargin As Decimal
    Private mdecBaseMargin As Decimal
    Private mdecAlertingMargin As Decimal
    Private mdecPreTradeMargin As Decimal

    Private mdecMP As Decimal
    ''' <summary>
    ''' Public even though the Premium property wraps it, so code that assigns mdecPremium directly
    ''' changes the value without setting Changed.
    ''' </summary>
    Public mdecPremium As Decimal
    Private mdecLongMP As Decimal
    Private mdecShortMP As Decimal
    Private mdecFeesAndCommissions As Decimal
    Private mdecPrevMargin As Decimal

    Private mdecImportedNetLiq As Decimal
    Private mdImportedNetLiqDate As DateTime
    Private mdecPrevImportedNetLiq As Decimal
    Private mdPrevImportedNetLiqDate As DateTime

    ''' <summary>
    ''' Dirty flag. Each setter below sets it only when the new value differs from the stored one,
    ''' and ParseMessageBytes clears it at the end. Nothing else in this class clears it, so a
    ''' caller that acts on a change has to reset it itself.
    ''' </summary>
    Public Changed As Boolean = False

#Region "Portfolio Values"

    ''' <summary>
    ''' FilledDelta and WorkingDelta are stored separately and combined only on read by the Delta
    ''' property.
    ''' </summary>
    Private mdecFilledDelta As Decimal
    Private mdecWorkingDelta As Decimal
    Private mdMarginTime As DateTime
    Private mdAlertingTime As DateTime

#End Region

#Region "Properties"

    Public Property Status As AccountStatus
        Get
            Return menStatus
        End Get
        Set(value As AccountStatus)
            ' Assigning the status it already holds leaves Changed untouched. Repeated updates
            ' with the same value therefore do not mark the message dirty.
            If menStatus <> value Then
                menStatus = value
                Changed = True
            End If
        End Set
    End Property

    Public Property Balance As Decimal
        Get
            Return mdecBalance
        End Get
        Set(value As Decimal)
            ' Decimal comparison ignores scale. Setting 5.00 over a stored 5.0 counts as no
            ' change, so 5.0 stays stored and Changed stays False. Every decimal setter in this
            ' class behaves this way.
            If mdecBalance <> value Then
                mdecBalance = value
                Changed = True
            End If
        End Set
    End Property

    Public Property RPL As Decimal
        Get
            Return mdecRPL
        End Get
        Set(value As Decimal)
            If mdecRPL <> value Then
                mdecRPL = value
                Changed = True
            End If
        End Set
    End Property

    Public Property OvernightUPL As Decimal
        Get
            Return mdecOvernightUPL
        End Get
        Set(value As Decimal)
            If mdecOvernightUPL <> value Then
                mdecOvernightUPL = value
                Changed = True
            End If
        End Set
    End Property

    Public Property Margin As Decimal
        Get
            Return mdecMargin
        End Get
        Set(value As Decimal)
            If mdecMargin <> value Then
                mdecMargin = value
                Changed = True
            End If
        End Set
    End Property

    Public Property DayMargin As Decimal
        Get
            Return mdecDayMargin
        End Get
        Set(value As Decimal)
            If mdecDayMargin <> value Then
                mdecDayMargin = value
                Changed = True
            End If
        End Set
    End Property

    Public Property FullMargin As Decimal
        Get
            Return mdecFullMargin
        End Get
        Set(value As Decimal)
            If mdecFullMargin <> value Then
                mdecFullMargin = value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Marked obsolete, but its field is still written as the last decimal of the byte layout and
    ''' as the BaseMargin attribute in the XML.
    ''' </summary>
    <Obsolete("Redundant.  Use Full Margin")>
    Public Property BaseMargin As Decimal
        Get
            Return mdecBaseMargin
        End Get
        Set(value As Decimal)
            If mdecBaseMargin <> value Then
                mdecBaseMargin = value
                Changed = True
            End If
        End Set
    End Property

    Public Property PreTradeMargin As Decimal
        Get
            Return mdecPreTradeMargin
        End Get
        Set(value As Decimal)
            If mdecPreTradeMargin <> value Then
                mdecPreTradeMargin = value
                Changed = True
            End If
        End Set
    End Property

    Public Property AlertingMargin As Decimal
        Get
            Return mdecAlertingMargin
        End Get
        Set(value As Decimal)
            If mdecAlertingMargin <> value Then
                mdecAlertingMargin = value
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevMargin As Decimal
        Get
            Return mdecPrevMargin
        End Get
        Set(value As Decimal)
            If mdecPrevMargin <> value Then
                mdecPrevMargin = value
                Changed = True
            End If
        End Set
    End Property

    Public Property MP As Decimal
        Get
            Return mdecMP
        End Get
        Set(value As Decimal)
            If mdecMP <> value Then
                mdecMP = value
                Changed = True
            End If
        End Set
    End Property

    Public Property LongMP As Decimal
        Get
            Return mdecLongMP
        End Get
        Set(value As Decimal)
            If mdecLongMP <> value Then
                mdecLongMP = value
                Changed = True
            End If
        End Set
    End Property

    Public Property ShortMP As Decimal
        Get
            Return mdecShortMP
        End Get
        Set(value As Decimal)
            If mdecShortMP <> value Then
                mdecShortMP = value
                Changed = True
            End If
        End Set
    End Property

    Public Property Premium As Decimal
        Get
            Return mdecPremium
        End Get
        Set(value As Decimal)
            If mdecPremium <> value Then
                mdecPremium = value
                Changed = True
            End If
        End Set
    End Property

    Public Property FeesAndCommissions As Decimal
        Get
            Return mdecFeesAndCommissions
        End Get
        Set(value As Decimal)
            If mdecFeesAndCommissions <> value Then
                mdecFeesAndCommissions = value
                Changed = True
            End If
        End Set
    End Property

    Public Property ImportedNetLiq As Decimal
        Get
            Return mdecImportedNetLiq
        End Get
        Set(value As Decimal)
            If mdecImportedNetLiq <> value Then
                mdecImportedNetLiq = value
                Changed = True
            End If
        End Set
    End Property

    Public Property ImportedNetLiqDate As DateTime
        Get
            Return mdImportedNetLiqDate
        End Get
        Set(value As DateTime)
            If mdImportedNetLiqDate <> value Then
                mdImportedNetLiqDate = value
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevImportedNetLiq As Decimal
        Get
            Return mdecPrevImportedNetLiq
        End Get
        Set(value As Decimal)
            If mdecPrevImportedNetLiq <> value Then
                mdecPrevImportedNetLiq = value
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevImportedNetLiqDate As DateTime
        Get
            Return mdPrevImportedNetLiqDate
        End Get
        Set(value As DateTime)
            If mdPrevImportedNetLiqDate <> value Then
                mdPrevImportedNetLiqDate = value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Computed on each read and never stored or serialized. For example, FilledDelta 150 and
    ''' WorkingDelta -30 give 120.
    ''' </summary>
    Public ReadOnly Property Delta As Decimal
        Get
            Return mdecFilledDelta + mdecWorkingDelta
        End Get
    End Property

    Public Property FilledDelta As Decimal
        Get
            Return mdecFilledDelta
        End Get
        Set(value As Decimal)
            ' Decimal.Equals compares by value just as <> does, so this setter follows the same
            ' no-change rule as the others.
            If Not mdecFilledDelta.Equals(value) Then
                mdecFilledDelta = value
                Changed = True
            End If
        End Set
    End Property

    Public Property WorkingDelta As Decimal
        Get
            Return mdecWorkingDelta
        End Get
        Set(value As Decimal)
            If Not mdecWorkingDelta.Equals(value) Then
                mdecWorkingDelta = value
                Changed = True
            End If
        End Set
    End Property

    Public Property MarginTime As DateTime
        Get
            Return mdMarginTime
        End Get
        Set(value As DateTime)
            If mdMarginTime <> value Then
                mdMarginTime = value
                Changed = True
            End If
        End Set
    End Property

    Public Property AlertingTime As DateTime
        Get
            Return mdAlertingTime
        End Get
        Set(value As DateTime)
            If mdAlertingTime <> value Then
                mdAlertingTime = value
                Changed = True
            End If
        End Set
    End Property

#End Region

#Region "Consructors"

    ''' <summary>
    ''' A new instance is stamped with the current layout version mciMessageVersion, which is 3.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.AccountUpdate3, MessageCategory.Account, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Passes the version the bytes were written with, the current version and the raw bytes to the
    ''' base. Unlike MsgAccountUpdate2, it also passes an extra True.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.AccountUpdate3, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub

    ''' <summary>
    ''' Gives AccountID a non-Nothing starting value, which BuildMessageBytes needs when it writes
    ''' the string.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
    End Sub

#End Region

#Region "Build Bytes and XML"

    ''' <summary>
    ''' Serializes the fields in a fixed order that ParseMessageBytes must mirror exactly. A new
    ''' field has to be appended after the trailing string, read under a new MessageVersion check,
    ''' and matched by a higher mciMessageVersion. Otherwise older readers and writers would
    ''' misalign every following field.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim SS As New IO.MemoryStream
        Dim BW As New IO.BinaryWriter(SS, System.Text.Encoding.UTF8)

        ' BinaryWriter.Write(String) writes a 7-bit encoded length prefix followed by the UTF-8
        ' bytes. BR.ReadString in ParseMessageBytes reads the same format.
        BW.Write(AccountID)
        WriteInt(BW, menStatus, IntSize.Byte)
        ' Each amount goes through Write7BitDecimal and is read back with Read7BitDecimal in the
        ' same position. The order of these writes is the wire contract.
        Write7BitDecimal(BW, mdecBalance)
        Write7BitDecimal(BW, mdecRPL)
        Write7BitDecimal(BW, mdecOvernightUPL)

        Write7BitDecimal(BW, mdecMargin)
        Write7BitDecimal(BW, mdecMP)
        Write7BitDecimal(BW, mdecPremium)
        Write7BitDecimal(BW, mdecFeesAndCommissions)
        Write7BitDecimal(BW, mdecLongMP)
        Write7BitDecimal(BW, mdecShortMP)
        Write7BitDecimal(BW, mdecPrevMargin)
        Write7BitDecimal(BW, mdecImportedNetLiq)
        ' Dates here use the 7-bit helpers, unlike MsgAccountUpdate2, which writes raw Int64
        ' ticks.
        Write7BitDatetime(BW, mdImportedNetLiqDate)
        Write7BitDecimal(BW, mdecPrevImportedNetLiq)
        Write7BitDatetime(BW, mdPrevImportedNetLiqDate)

        ' The two deltas are written separately. Delta is not written because it can be rebuilt
        ' from these two.
        Write7BitDecimal(BW, mdecFilledDelta)
        Write7BitDecimal(BW, mdecWorkingDelta)
        Write7BitDatetime(BW, mdMarginTime)

        Write7BitDecimal(BW, mdecAlertingMargin)
        Write7BitDatetime(BW, mdAlertingTime)

        ' Day, full and pre-trade margin are read back unconditionally, so every version this
        ' class accepts must contain them.
        Write7BitDecimal(BW, mdecDayMargin)
        Write7BitDecimal(BW, mdecFullMargin)
        Write7BitDecimal(BW, mdecPreTradeMargin)
        ' Written after PreTradeMargin because ParseMessageBytes reads it only when MessageVersion
        ' is above 1.
        Write7BitDecimal(BW, mdecBaseMargin)

        ' Trailing empty string, which BinaryWriter encodes as a single zero length byte.
        ' ParseMessageBytes reads and discards it only when MessageVersion is above 2, which keeps
        ' a slot at the end of the layout.
        BW.Write(String.Empty)

        Return SS.ToArray()
    End Function

    ''' <summary>
    ''' Reads the fields in the same order BuildMessageBytes wrote them. MessageVersion, held by the
    ''' base, decides whether the last two optional items are present. The fields are assigned
    ''' directly, bypassing the setters.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim SS As New IO.MemoryStream(pbData)
        Dim BR As New IO.BinaryReader(SS, System.Text.Encoding.UTF8)

        AccountID = BR.ReadString()
        ' Must read the same IntSize.Byte width that BuildMessageBytes wrote, or every later field
        ' would be read from the wrong offset.
        menStatus = ReadInt(BR, IntSize.Byte)
        mdecBalance = Read7BitDecimal(BR)
        mdecRPL = Read7BitDecimal(BR)
        mdecOvernightUPL = Read7BitDecimal(BR)

        mdecMargin = Read7BitDecimal(BR)
        mdecMP = Read7BitDecimal(BR)
        mdecPremium = Read7BitDecimal(BR)
        mdecFeesAndCommissions = Read7BitDecimal(BR)
        mdecLongMP = Read7BitDecimal(BR)
        mdecShortMP = Read7BitDecimal(BR)
        mdecPrevMargin = Read7BitDecimal(BR)
        mdecImportedNetLiq = Read7BitDecimal(BR)
        mdImportedNetLiqDate = Read7BitDatetime(BR)
        mdecPrevImportedNetLiq = Read7BitDecimal(BR)
        mdPrevImportedNetLiqDate = Read7BitDatetime(BR)

        mdecFilledDelta = Read7BitDecimal(BR)
        mdecWorkingDelta = Read7BitDecimal(BR)
        mdMarginTime = Read7BitDatetime(BR)

        mdecAlertingMargin = Read7BitDecimal(BR)
        mdAlertingTime = Read7BitDatetime(BR)

        mdecDayMargin = Read7BitDecimal(BR)
        mdecFullMargin = Read7BitDecimal(BR)
        mdecPreTradeMargin = Read7BitDecimal(BR)

        ' Bytes of version 1 carry no base margin. mdecBaseMargin then keeps whatever value it
        ' already had, zero for a fresh instance.
        If MessageVersion > 1 Then
            mdecBaseMargin = Read7BitDecimal(BR)
        End If

        ' The trailing string is read only to advance the stream, and its contents are ignored.
        If MessageVersion > 2 Then
            BR.ReadString()
        End If

        ' Cleared last, so a freshly parsed message reports no change even if Changed was True
        ' before parsing.
        Changed = False
    End Sub

    ''' <summary>
    ''' Builds a single element named after MessageType with one attribute per stored field, and
    ''' returns that element's OuterXml. The derived Delta is not included.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim XML As New Xml.XmlDocument
        Dim MainNode As Xml.XmlNode

        ' The empty namespace string keeps the element unqualified.
        MainNode = XML.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        XML.AppendChild(MainNode)

        XMLUtil.SaveAttribute(MainNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(MainNode, "Status", menStatus)
        XMLUtil.SaveAttribute(MainNode, "Balance", mdecBalance)
        XMLUtil.SaveAttribute(MainNode, "RPL", mdecRPL)
        XMLUtil.SaveAttribute(MainNode, "OvernightUPL", mdecOvernightUPL)
        XMLUtil.SaveAttribute(MainNode, "Margin", mdecMargin)
        XMLUtil.SaveAttribute(MainNode, "AlertingMargin", mdecAlertingMargin)
        XMLUtil.SaveAttribute(MainNode, "PrevMargin", mdecPrevMargin)
        XMLUtil.SaveAttribute(MainNode, "MP", mdecMP)
        XMLUtil.SaveAttribute(MainNode, "LongMP", mdecLongMP)
        XMLUtil.SaveAttribute(MainNode, "ShortMP", mdecShortMP)
        XMLUtil.SaveAttribute(MainNode, "Premium", mdecPremium)
        XMLUtil.SaveAttribute(MainNode, "FeesAndCommissions", mdecFeesAndCommissions)
        XMLUtil.SaveAttribute(MainNode, "ImportedNetLiq", mdecImportedNetLiq)
        XMLUtil.SaveAttribute(MainNode, "ImportedNetLiqDate", mdImportedNetLiqDate)
        XMLUtil.SaveAttribute(MainNode, "PrevImportedNetLiq", mdecPrevImportedNetLiq)
        XMLUtil.SaveAttribute(MainNode, "PrevImportedNetLiqDate", mdPrevImportedNetLiqDate)
        XMLUtil.SaveAttribute(MainNode, "FilledDelta", mdecFilledDelta)
        XMLUtil.SaveAttribute(MainNode, "WorkingDelta", mdecWorkingDelta)
        XMLUtil.SaveAttribute(MainNode, "MarginTime", mdMarginTime)
        XMLUtil.SaveAttribute(MainNode, "AlertingTime", mdAlertingTime)
        XMLUtil.SaveAttribute(MainNode, "DayMargin", mdecDayMargin)
        XMLUtil.SaveAttribute(MainNode, "FullMargin", mdecFullMargin)
        XMLUtil.SaveAttribute(MainNode, "PreTradeMargin", mdecPreTradeMargin)
        XMLUtil.SaveAttribute(MainNode, "BaseMargin", mdecBaseMargin)

        Return MainNode.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Older account update layout. Most amounts are held as Double, AccountID uses WriteShortString,
''' and the layout grew version by version up to 15.
''' </summary>
Public Class MsgAccountUpdate2
    Inherits Message
    ''' <summary>
    ''' Layout version 15. ParseMessageBytes checks MessageVersion against thresholds 1 through 14,
    ''' and each step adds items only at the end of the byte stream.
    ''' </summary>
    Private Const mciMessageVersion As Short = 15

    Public AccountID As String

    Private menStatus As AccountStatus

    Private mdblBalance As Double
    Private mdblRPL As Double
    Private mdblOvernightUPL As Double

    Private mdblMargin As Double
    ''' <summary>
    ''' Unlike the neighbouring Double fields, DayMargin and FullMargin are Decimal. They are the
    ''' last items in the layout and are present only from version 15.
    ''' </summary>
    Private mdecDayMargin As Decimal
    Private mdecFullMargin As Decimal
    Private mdblAlertingMargin As Double

    Private mdblMP As Double
    ''' <summary>
    ''' Public alongside the Premium property, so direct assignments to it skip the Changed flag.
    ''' </summary>
    Public mdblPremium As Double
    Private mdblLongMP As Double
    Private mdblShortMP As Double
    Private mdblFeesAndCommissions As Double
    Private mdblPrevMargin As Double

    Private mdecImportedNetLiq As Decimal
    Private mdImportedNetLiqDate As DateTime
    Private mdecPrevImportedNetLiq As Decimal
    Private mdPrevImportedNetLiqDate As DateTime

    ''' <summary>
    ''' Set by each setter only on an actual change and cleared at the end of ParseMessageBytes.
    ''' Callers must reset it themselves after acting on it.
    ''' </summary>
    Public Changed As Boolean = False

#Region "Portfolio Values"

    Private mdecFilledDelta As Decimal
    Private mdecWorkingDelta As Decimal
    ''' <summary>
    ''' The long and short working deltas are obsolete but still serialized, parsed from version 10,
    ''' and written to the XML.
    ''' </summary>
    Private mdecWorkingLongDelta As Decimal
    Private mdecWorkingShortDelta As Decimal
    Private mdMarginTime As DateTime
    Private mdAlertingTime As DateTime

#End Region

#Region "Properties"

    Public Property Status As AccountStatus
        Get
            Return menStatus
        End Get
        Set(value As AccountStatus)
            If menStatus <> value Then
                menStatus = value
                Changed = True
            End If

        End Set
    End Property

    Public Property Balance As Double
        Get
            Return mdblBalance
        End Get
        Set(value As Double)
            ' Double comparison: NaN is unequal to every value, including itself. Assigning
            ' Double.NaN therefore sets Changed on every call, even when NaN is already stored.
            If mdblBalance <> value Then
                mdblBalance = value
                Changed = True
            End If
        End Set
    End Property

    Public Property RPL As Double
        Get
            Return mdblRPL
        End Get
        Set(value As Double)
            If mdblRPL <> value Then
                mdblRPL = value
                Changed = True
            End If
        End Set
    End Property

    Public Property OvernightUPL As Double
        Get
            Return mdblOvernightUPL
        End Get
        Set(value As Double)
            If mdblOvernightUPL <> value Then
                mdblOvernightUPL = value
                Changed = True
            End If
        End Set
    End Property


    Public Property Margin As Double
        Get
            Return mdblMargin
        End Get
        Set(value As Double)
            If mdblMargin <> value Then
                mdblMargin = value
                Changed = True
            End If
        End Set
    End Property

    Public Property DayMargin As Decimal
        Get
            Return mdecDayMargin
        End Get
        Set(value As Decimal)
            If mdecDayMargin <> value Then
                mdecDayMargin = value
                Changed = True
            End If
        End Set
    End Property

    Public Property FullMargin As Decimal
        Get
            Return mdecFullMargin
        End Get
        Set(value As Decimal)
            If mdecFullMargin <> value Then
                mdecFullMargin = value
                Changed = True
            End If
        End Set
    End Property


    ''' <summary>
    ''' Shares mdblAlertingMargin with AlertingMargin, so writing either name changes what the other
    ''' returns.
    ''' </summary>
    <Obsolete("T500 Decommissioned - Use AlertingMargin")>
    Public Property T500AlertingMargin As Double
        Get
            Return mdblAlertingMargin
        End Get
        Set(value As Double)
            If mdblAlertingMargin <> value Then
                mdblAlertingMargin = value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The non-obsolete name for the same stored alerting margin. It is serialized once, as a raw
    ''' Double.
    ''' </summary>
    Public Property AlertingMargin As Double
        Get
            Return mdblAlertingMargin
        End Get
        Set(value As Double)
            If mdblAlertingMargin <> value Then
                mdblAlertingMargin = value
                Changed = True
            End If
        End Set
    End Property


    Public Property PrevMargin As Double
        Get
            Return mdblPrevMargin
        End Get
        Set(value As Double)
            If mdblPrevMargin <> value Then
                mdblPrevMargin = value
                Changed = True
            End If
        End Set
    End Property


    Public Property MP As Double
        Get
            Return mdblMP
        End Get
        Set(value As Double)
            If mdblMP <> value Then
                mdblMP = value
                Changed = True
            End If
        End Set
    End Property

    Public Property LongMP As Double
        Get
            Return mdblLongMP
        End Get
        Set(value As Double)
            If mdblLongMP <> value Then
                mdblLongMP = value
                Changed = True
            End If
        End Set
    End Property

    Public Property ShortMP As Double
        Get
            Return mdblShortMP
        End Get
        Set(value As Double)
            If mdblShortMP <> value Then
                mdblShortMP = value
                Changed = True
            End If
        End Set
    End Property

    Public Property Premium As Double
        Get
            Return mdblPremium
        End Get
        Set(value As Double)
            If mdblPremium <> value Then
                mdblPremium = value
                Changed = True
            End If
        End Set
    End Property

    Public Property FeesAndCommissions As Double
        Get
            Return mdblFeesAndCommissions
        End Get
        Set(value As Double)
            If mdblFeesAndCommissions <> value Then
                mdblFeesAndCommissions = value
                Changed = True
            End If
        End Set
    End Property

    Public Property ImportedNetLiq As Decimal
        Get
            Return mdecImportedNetLiq
        End Get
        Set(value As Decimal)
            If mdecImportedNetLiq <> value Then
                mdecImportedNetLiq = value
                Changed = True
            End If
        End Set
    End Property

    Public Property ImportedNetLiqDate As DateTime
        Get
            Return mdImportedNetLiqDate
        End Get
        Set(value As DateTime)
            If mdImportedNetLiqDate <> value Then
                mdImportedNetLiqDate = value
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevImportedNetLiq As Decimal
        Get
            Return mdecPrevImportedNetLiq
        End Get
        Set(value As Decimal)
            If mdecPrevImportedNetLiq <> value Then
                mdecPrevImportedNetLiq = value
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevImportedNetLiqDate As DateTime
        Get
            Return mdPrevImportedNetLiqDate
        End Get
        Set(value As DateTime)
            If mdPrevImportedNetLiqDate <> value Then
                mdPrevImportedNetLiqDate = value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sums only the filled and working deltas. The obsolete long and short working deltas are not
    ''' included.
    ''' </summary>
    Public ReadOnly Property Delta As Decimal
        Get
            Return mdecFilledDelta + mdecWorkingDelta
        End Get
    End Property

    Public Property FilledDelta As Decimal
        Get
            Return mdecFilledDelta
        End Get
        Set(value As Decimal)
            If Not mdecFilledDelta.Equals(value) Then
                mdecFilledDelta = value
                Changed = True
            End If
        End Set
    End Property

    Public Property WorkingDelta As Decimal
        Get
            Return mdecWorkingDelta
        End Get
        Set(value As Decimal)
            If Not mdecWorkingDelta.Equals(value) Then
                mdecWorkingDelta = value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The False argument makes use of this property a compiler warning rather than an error.
    ''' </summary>
    <Obsolete("Not suported.  Use Working Delta.", False)>
    Public Property WorkingLongDelta As Decimal
        Get
            Return mdecWorkingLongDelta
        End Get
        Set(value As Decimal)
            If Not mdecWorkingLongDelta.Equals(value) Then
                mdecWorkingLongDelta = value
                Changed = True
            End If
        End Set
    End Property

    <Obsolete("Not suported.  Use Working Delta.", False)>
    Public Property WorkingShortDelta As Decimal
        Get
            Return mdecWorkingShortDelta
        End Get
        Set(value As Decimal)
            If Not mdecWorkingShortDelta.Equals(value) Then
                mdecWorkingShortDelta = value
                Changed = True
            End If
        End Set
    End Property

    Public Property MarginTime As DateTime
        Get
            Return mdMarginTime
        End Get
        Set(value As DateTime)
            If mdMarginTime <> value Then
                mdMarginTime = value
                Changed = True
            End If
        End Set
    End Property

    Public Property AlertingTime As DateTime
        Get
            Return mdAlertingTime
        End Get
        Set(value As DateTime)
            If mdAlertingTime <> value Then
                mdAlertingTime = value
                Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the same mdAlertingTime field as AlertingTime.
    ''' </summary>
    <Obsolete("T500 Decommissioned - Use AlertingMargin")>
    Public Property T500AlertingTime As DateTime
        Get
            Return mdAlertingTime
        End Get
        Set(value As DateTime)
            If mdAlertingTime <> value Then
                mdAlertingTime = value
                Changed = True
            End If
        End Set
    End Property

#End Region

#Region "Consructors"

    ''' <summary>
    ''' A new instance is stamped with layout version 15.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.AccountUpdate2, MessageCategory.Account, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Passes the version the bytes were written with, the current version and the raw bytes to the
    ''' base, without the extra True argument that MsgAccountUpdate3 supplies.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.AccountUpdate2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        AccountID = ""
    End Sub

#End Region

#Region "Build Bytes and XML"

    ''' <summary>
    ''' Always writes the full version-15 layout, putting empty or zero placeholders where a field
    ''' is no longer kept. This makes every slot that ParseMessageBytes reads under its version
    ''' checks present, so the write and read orders must stay in step.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim SS As New IO.MemoryStream
        Dim BW As New IO.BinaryWriter(SS, System.Text.Encoding.UTF8)

        ' Paired with ReadShortString in ParseMessageBytes. This string format differs from the
        ' BinaryWriter string used by MsgAccountUpdate3.
        WriteShortString(BW, AccountID)
        WriteInt(BW, menStatus, IntSize.Byte)
        ' Raw 8-byte doubles from BinaryWriter, read back with BR.ReadDouble.
        BW.Write(mdblBalance)
        BW.Write(mdblRPL)
        BW.Write(mdblOvernightUPL)

        BW.Write(mdblMargin)
        BW.Write(mdblMP)
        BW.Write(mdblPremium)
        BW.Write(mdblFeesAndCommissions)
        BW.Write(mdblLongMP)
        BW.Write(mdblShortMP)
        BW.Write(mdblPrevMargin)
        ' BinaryWriter.Write(Decimal) writes 16 bytes, which BR.ReadDecimal reads back.
        BW.Write(mdecImportedNetLiq)
        ' Only the tick count is stored, not DateTime.Kind. Parsed dates therefore come back with
        ' Kind Unspecified.
        BW.Write(mdImportedNetLiqDate.Ticks)
        BW.Write(mdecPrevImportedNetLiq)
        BW.Write(mdPrevImportedNetLiqDate.Ticks)

        ' These six nullable decimal slots are read as three pairs, under versions above 7, 8 and
        ' 9.
        Write7BitDecimalN(BW, mdecFilledDelta)
        ' The empty slot is read into a discarded variable after FilledDelta in ParseMessageBytes.
        Write7BitDecimalN(BW, Nothing)
        Write7BitDecimalN(BW, mdecWorkingDelta)
        ' The empty slot is read into a discarded variable after WorkingDelta in
        ' ParseMessageBytes.
        Write7BitDecimalN(BW, Nothing)
        Write7BitDecimalN(BW, mdecWorkingLongDelta)
        Write7BitDecimalN(BW, mdecWorkingShortDelta)
        ' This starts the items read when MessageVersion is above 10.
        Write7BitDatetime(BW, mdMarginTime)

        ' Nineteen empty nullable doubles in total. ParseMessageBytes skips 17 of them under
        ' version above 10 and two more under version above 11, so the count here must stay 19.
        WriteDoubleN(BW, Nothing)        '<--- 1
        WriteDoubleN(BW, Nothing)    '<--- 2
        WriteDoubleN(BW, Nothing)    '<--- 3
        WriteDoubleN(BW, Nothing)    '<--- 4
        WriteDoubleN(BW, Nothing)        '<--- 5
        WriteDoubleN(BW, Nothing)        '<--- 6
        WriteDoubleN(BW, Nothing)        '<--- 7
        WriteDoubleN(BW, Nothing)        '<--- 8
        WriteDoubleN(BW, Nothing)       '<--- 9
        WriteDoubleN(BW, Nothing)    '<--- 10
        WriteDoubleN(BW, Nothing)        '<--- 11
        WriteDoubleN(BW, Nothing)    '<--- 12
        WriteDoubleN(BW, Nothing)    '<--- 13
        WriteDoubleN(BW, Nothing)   '<--- 14
        WriteDoubleN(BW, Nothing)    '<--- 15
        WriteDoubleN(BW, Nothing)    '<--- 16
        WriteDoubleN(BW, Nothing)   '<--- 17
        WriteDoubleN(BW, Nothing)   '<--- 18
        WriteDoubleN(BW, Nothing)   '<--- 19

        ' A plain Double, not a nullable one. With the following date it forms the version-13
        ' items.
        BW.Write(mdblAlertingMargin)
        Write7BitDatetime(BW, mdAlertingTime)

        '+++++++++++  This section can be removed if MsgAccountUpdate3 is used as an Inernal Message ++++++++++++++

        BW.Write(0.0)      'Was Available Margin
        ' With the 0.0 above, this fills the version-14 slot that ParseMessageBytes reads into
        ' throwaway variables.
        Write7BitDatetime(BW, DateTime.MinValue)
        ' The version-15 items, last in the stream.
        Write7BitDecimal(BW, mdecDayMargin)
        Write7BitDecimal(BW, mdecFullMargin)

        Return SS.ToArray()
    End Function

    ''' <summary>
    ''' Each If reads the items added in that layout version. Bytes from an older version stop
    ''' early, and the remaining fields are handled unevenly. MP through PrevMargin are set to 0.0,
    ''' while later fields keep their existing values. For example, version 5 reads MP, Premium,
    ''' FeesAndCommissions, LongMP and ShortMP, then sets PrevMargin to 0.0 and reads nothing
    ''' further.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim SS As New IO.MemoryStream(pbData)
        Dim BR As New IO.BinaryReader(SS, System.Text.Encoding.UTF8)

        ' Must use the same short-string format that BuildMessageBytes writes, since every later
        ' offset depends on it.
        AccountID = ReadShortString(BR)
        menStatus = ReadInt(BR, IntSize.Byte)
        mdblBalance = BR.ReadDouble()
        mdblRPL = BR.ReadDouble()
        mdblOvernightUPL = BR.ReadDouble()

        mdblMargin = BR.ReadDouble()
        If MessageVersion > 1 Then
            mdblMP = BR.ReadDouble()
        Else
            mdblMP = 0.0
        End If
        If MessageVersion > 2 Then
            mdblPremium = BR.ReadDouble()
        Else
            mdblPremium = 0.0
        End If
        If MessageVersion > 3 Then
            mdblFeesAndCommissions = BR.ReadDouble()
        Else
            mdblFeesAndCommissions = 0.0
        End If
        If MessageVersion > 4 Then
            mdblLongMP = BR.ReadDouble()
            mdblShortMP = BR.ReadDouble()
        Else
            mdblLongMP = 0.0
            mdblShortMP = 0.0
        End If
        If MessageVersion > 5 Then
            mdblPrevMargin = BR.ReadDouble()
        Else
            mdblPrevMargin = 0.0
        End If
        ' Versions 6 and below leave the four imported net-liquidation fields as they were rather
        ' than zeroing them.
        If MessageVersion > 6 Then
            mdecImportedNetLiq = BR.ReadDecimal()
            ' The DateTime constructor throws ArgumentOutOfRangeException if the stored ticks fall
            ' outside the DateTime range.
            mdImportedNetLiqDate = New DateTime(BR.ReadInt64)
            mdecPrevImportedNetLiq = BR.ReadDecimal()
            mdPrevImportedNetLiqDate = New DateTime(BR.ReadInt64)

        End If

        If MessageVersion > 7 Then
            ' GetValueOrDefault turns an empty slot into 0.
            mdecFilledDelta = Read7BitDecimalN(BR).GetValueOrDefault
            ' Read only to advance past the slot that BuildMessageBytes fills with Nothing.
            Dim x As Decimal? = Read7BitDecimalN(BR) 'decChildOrdDelta
        End If

        If MessageVersion > 8 Then
            mdecWorkingDelta = Read7BitDecimalN(BR).GetValueOrDefault
            ' Discarded. It must still be read so that the following fields line up.
            Dim x As Decimal? = Read7BitDecimalN(BR) 'decChildFillDelta
        End If

        ' The obsolete long and short deltas are still populated from version 10 onward.
        If MessageVersion > 9 Then
            mdecWorkingLongDelta = Read7BitDecimalN(BR).GetValueOrDefault
            mdecWorkingShortDelta = Read7BitDecimalN(BR).GetValueOrDefault
        End If

        If MessageVersion > 10 Then
            mdMarginTime = Read7BitDatetime(BR)

            ' Seventeen slots skipped without keeping their values. BuildMessageBytes always
            ' writes them empty.
            ReadDoubleN(BR) '1
            ReadDoubleN(BR) '2
            ReadDoubleN(BR) '3
            ReadDoubleN(BR) '4
            ReadDoubleN(BR) '5
            ReadDoubleN(BR) '6
            ReadDoubleN(BR) '7
            ReadDoubleN(BR) '8
            ReadDoubleN(BR) '9
            ReadDoubleN(BR) '10
            ReadDoubleN(BR) '11
            ReadDoubleN(BR) '12
            ReadDoubleN(BR) '13
            ReadDoubleN(BR) '14
            ReadDoubleN(BR) '15
            ReadDoubleN(BR) '16
            ReadDoubleN(BR) '17
        End If

        ' Two more skipped slots, bringing the total to the 19 that BuildMessageBytes writes.
        If MessageVersion > 11 Then
            Dim x As Double? = ReadDoubleN(BR) 'Net Liq
            x = ReadDoubleN(BR) 'ULP

        End If

        ' Read as a raw Double and a 7-bit date, matching the plain BW.Write and Write7BitDatetime
        ' used when writing.
        If MessageVersion > 12 Then
            mdblAlertingMargin = BR.ReadDouble()
            mdAlertingTime = Read7BitDatetime(BR)
        End If

        If MessageVersion > 13 Then
            ' Both values are discarded. BuildMessageBytes writes 0.0 and DateTime.MinValue here.
            Dim x As Double = BR.ReadDouble()       'was available margin
            Dim xx As DateTime = Read7BitDatetime(BR)       'available margin reset time
        End If

        ' DayMargin and FullMargin are only in version-15 bytes. Older versions leave the existing
        ' values unchanged.
        If MessageVersion > 14 Then
            mdecDayMargin = Read7BitDecimal(BR)
            mdecFullMargin = Read7BitDecimal(BR)
        End If

        ' Cleared so a freshly parsed message starts with no pending change.
        Changed = False
    End Sub

    ''' <summary>
    ''' Writes one attribute per stored field, including the obsolete long and short deltas. The
    ''' obsolete alerting names are not written separately because they share fields with
    ''' AlertingMargin and AlertingTime.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim XML As New Xml.XmlDocument
        Dim MainNode As Xml.XmlNode

        MainNode = XML.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        XML.AppendChild(MainNode)
        XMLUtil.SaveAttribute(MainNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(MainNode, "Status", menStatus)
        ' Double values are handed to XMLUtil.SaveAttribute as Double, while the imported and
        ' delta values further down are Decimal.
        XMLUtil.SaveAttribute(MainNode, "Balance", mdblBalance)
        XMLUtil.SaveAttribute(MainNode, "RPL", mdblRPL)
        XMLUtil.SaveAttribute(MainNode, "OvernightUPL", mdblOvernightUPL)
        XMLUtil.SaveAttribute(MainNode, "Margin", mdblMargin)
        XMLUtil.SaveAttribute(MainNode, "AlertingMargin", mdblAlertingMargin)
        XMLUtil.SaveAttribute(MainNode, "PrevMargin", mdblPrevMargin)
        XMLUtil.SaveAttribute(MainNode, "MP", mdblMP)
        XMLUtil.SaveAttribute(MainNode, "LongMP", mdblLongMP)
        XMLUtil.SaveAttribute(MainNode, "ShortMP", mdblShortMP)
        XMLUtil.SaveAttribute(MainNode, "Premium", mdblPremium)
        XMLUtil.SaveAttribute(MainNode, "FeesAndCommissions", mdblFeesAndCommissions)
        XMLUtil.SaveAttribute(MainNode, "ImportedNetLiq", mdecImportedNetLiq)
        XMLUtil.SaveAttribute(MainNode, "ImportedNetLiqDate", mdImportedNetLiqDate)
        XMLUtil.SaveAttribute(MainNode, "PrevImportedNetLiq", mdecPrevImportedNetLiq)
        XMLUtil.SaveAttribute(MainNode, "PrevImportedNetLiqDate", mdPrevImportedNetLiqDate)
        XMLUtil.SaveAttribute(MainNode, "FilledDelta", mdecFilledDelta)
        XMLUtil.SaveAttribute(MainNode, "WorkingDelta", mdecWorkingDelta)
        XMLUtil.SaveAttribute(MainNode, "WorkingLongDelta", mdecWorkingLongDelta)
        XMLUtil.SaveAttribute(MainNode, "WorkingShortDelta", mdecWorkingShortDelta)
        XMLUtil.SaveAttribute(MainNode, "MarginTime", mdMarginTime)
        XMLUtil.SaveAttribute(MainNode, "AlertingTime", mdAlertingTime)
        XMLUtil.SaveAttribute(MainNode, "DayMargin", mdecDayMargin)
        XMLUtil.SaveAttribute(MainNode, "FullMargin", mdecFullMargin)

        Return MainNode.OuterXml
    End Function

#End Region

End Class
