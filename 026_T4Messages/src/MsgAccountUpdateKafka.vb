' Carries one account's figures (status, Balance, RPL, OvernightUPL, several margin values, MP
' with its long and short parts, premium, fees, imported net liquidation values with their dates,
' the two delta parts, margin and alerting times, and NetEquity) as an AccountUpdateKafka message
' in the Account category. Each property setter writes its backing field and raises the public
' Changed flag only when the new value differs, so callers can tell whether anything moved since
' the flag was cleared. BuildMessageBytes and ParseMessageBytes write and read the fields in one
' fixed order, which is not the declaration order, and parsing ends by clearing Changed.
' BuildMessageXML renders the same fields as attributes of a single element.
Imports System.Text
Imports System.IO

''' <summary>
''' AccountUpdateKafka Version 1
''' </summary>
Public Class MsgAccountUpdateKafka
    Inherits Message

    ''' <summary>
    ''' Both constructors hand this version to the base class, but ParseMessageBytes never branches
    ''' on the message version, so the byte layout below is the only one this class reads.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' AccountID is a public field with no change tracking, so assigning it never sets Changed. It
    ''' is the first value on the wire, written as a length-prefixed UTF-8 string by
    ''' BinaryWriter.Write(String), which throws if the value is Nothing. InitMessageData starts it
    ''' as an empty string.
    ''' </summary>
    Public AccountID As String

    ''' <summary>
    ''' These are the backing fields for the properties below. ParseMessageBytes assigns them
    ''' directly, which bypasses the setters and their change tracking.
    ''' </summary>
    Private menStatus As AccountStatus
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
    ''' Unlike the other backing fields this one is Public. Code that assigns mdecPremium directly
    ''' changes the serialized premium without setting Changed, and only the Premium property gives
    ''' the tracked path.
    ''' </summary>
    Public mdecPremium As Decimal
    Private mdecLongMP As Decimal
    Private mdecShortMP As Decimal
    Private mdecFeesAndCommissions As Decimal
    Private mdecPrevMargin As Decimal
    Private mdecImportedNetLiq As Decimal
    Private mdImportedNetLiqDate As Date
    Private mdecPrevImportedNetLiq As Decimal
    Private mdPrevImportedNetLiqDate As Date
    ''' <summary>
    ''' Any property setter whose value actually changes sets this flag, and the end of
    ''' ParseMessageBytes clears it. Nothing in this class clears it after a build, so resetting it
    ''' is left to the caller.
    ''' </summary>
    Public Changed As Boolean = False

    ' Delta credited once an ExecReport Filled or PartialFill has been received
    Private mdecFilledDelta As Decimal

    ' Delta not yet been filled
    Private mdecWorkingDelta As Decimal

    ''' <summary>
    ''' Both times are serialized with Write7BitDatetime: MarginTime right after WorkingDelta, and
    ''' AlertingTime right after AlertingMargin.
    ''' </summary>
    Private mdMarginTime As Date
    Private mdAlertingTime As Date

    ''' <summary>
    ''' This is the last value in the byte layout and the last attribute in the XML.
    ''' </summary>
    Private mdecNetEquity As Decimal

    Public Property Status As AccountStatus
        Get
            Return menStatus
        End Get
        Set(Value As AccountStatus)
            ' Only a real change marks the message. Assigning the value the field already holds
            ' leaves Changed as it was.
            If Me.menStatus <> Value Then
                Me.menStatus = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property Balance As Decimal
        Get
            Return Me.mdecBalance
        End Get
        Set(Value As Decimal)
            ' Decimal comparison ignores scale. With Balance at 1.0, assigning 1.00 compares
            ' equal, so neither the field nor Changed is touched and the stored value keeps its
            ' scale of 1. The same holds for every Decimal setter in this class.
            If Me.mdecBalance <> Value Then
                Me.mdecBalance = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property RPL As Decimal
        Get
            Return Me.mdecRPL
        End Get
        Set(Value As Decimal)
            If Me.mdecRPL <> Value Then
                Me.mdecRPL = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property OvernightUPL As Decimal
        Get
            Return Me.mdecOvernightUPL
        End Get
        Set(Value As Decimal)
            If Me.mdecOvernightUPL <> Value Then
                Me.mdecOvernightUPL = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property Margin As Decimal
        Get
            Return Me.mdecMargin
        End Get
        Set(Value As Decimal)
            If Me.mdecMargin <> Value Then
                Me.mdecMargin = Value
                Me.Changed = True
            End If
        End Set
    End Property

    ''' <summary>
    ''' The setters from here on omit Me but follow the same compare, assign and mark rule as the
    ''' ones above.
    ''' </summary>
    Public Property DayMargin As Decimal
        Get
            Return mdecDayMargin
        End Get
        Set(Value As Decimal)
            If mdecDayMargin <> Value Then
                mdecDayMargin = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property FullMargin As Decimal
        Get
            Return mdecFullMargin
        End Get
        Set(Value As Decimal)
            If mdecFullMargin <> Value Then
                mdecFullMargin = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property BaseMargin As Decimal
        Get
            Return mdecBaseMargin
        End Get
        Set(Value As Decimal)
            If mdecBaseMargin <> Value Then
                mdecBaseMargin = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property PreTradeMargin As Decimal
        Get
            Return mdecPreTradeMargin
        End Get
        Set(Value As Decimal)
            If mdecPreTradeMargin <> Value Then
                mdecPreTradeMargin = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property AlertingMargin As Decimal
        Get
            Return mdecAlertingMargin
        End Get
        Set(Value As Decimal)
            If mdecAlertingMargin <> Value Then
                mdecAlertingMargin = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property PrevMargin As Decimal
        Get
            Return Me.mdecPrevMargin
        End Get
        Set(Value As Decimal)
            If Me.mdecPrevMargin <> Value Then
                Me.mdecPrevMargin = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property MP As Decimal
        Get
            Return Me.mdecMP
        End Get
        Set(Value As Decimal)
            If Me.mdecMP <> Value Then
                Me.mdecMP = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property LongMP As Decimal
        Get
            Return Me.mdecLongMP
        End Get
        Set(Value As Decimal)
            If Me.mdecLongMP <> Value Then
                Me.mdecLongMP = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property ShortMP As Decimal
        Get
            Return Me.mdecShortMP
        End Get
        Set(Value As Decimal)
            If Me.mdecShortMP <> Value Then
                Me.mdecShortMP = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property Premium As Decimal
        Get
            Return Me.mdecPremium
        End Get
        Set(Value As Decimal)
            ' This setter follows the same rule as the others, but its target is the Public field
            ' mdecPremium.
            If Me.mdecPremium <> value Then
                Me.mdecPremium = value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property FeesAndCommissions As Decimal
        Get
            Return Me.mdecFeesAndCommissions
        End Get
        Set(Value As Decimal)
            If Me.mdecFeesAndCommissions <> Value Then
                Me.mdecFeesAndCommissions = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property ImportedNetLiq As Decimal
        Get
            Return Me.mdecImportedNetLiq
        End Get
        Set(Value As Decimal)
            If Me.mdecImportedNetLiq <> Value Then
                Me.mdecImportedNetLiq = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property ImportedNetLiqDate As Date
        Get
            Return Me.mdImportedNetLiqDate
        End Get
        Set(Value As Date)
            ' Date inequality compares ticks only. Two values that differ only in DateTimeKind
            ' count as equal and do not set Changed, and this applies to every Date setter here.
            If Me.mdImportedNetLiqDate <> Value Then
                Me.mdImportedNetLiqDate = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property PrevImportedNetLiq As Decimal
        Get
            Return Me.mdecPrevImportedNetLiq
        End Get
        Set(Value As Decimal)
            If Me.mdecPrevImportedNetLiq <> Value Then
                Me.mdecPrevImportedNetLiq = Value
                Me.Changed = True
            End If
        End Set
    End Property

    Public Property PrevImportedNetLiqDate As Date
        Get
            Return Me.mdPrevImportedNetLiqDate
        End Get
        Set(Value As Date)
            If Me.mdPrevImportedNetLiqDate <> Value Then
                Me.mdPrevImportedNetLiqDate = Value
                Me.Changed = True
            End If
        End Set
    End Property

    ' Delta is the sum of credited and uncredited delta
    Public ReadOnly Property Delta As Decimal
        Get
            ' Delta is neither stored nor serialized; each read adds its two parts. For example,
            ' FilledDelta 5 and WorkingDelta -2 give Delta 3.
            Return (mdecFilledDelta + mdecWorkingDelta)
        End Get
    End Property

    ' The portion of delta that has been filled
    Public Property FilledDelta As Decimal
        Get
            Return mdecFilledDelta
        End Get
        Set(Value As Decimal)
            ' Decimal.Equals compares by value just like the <> used in the other setters, so this
            ' follows the same change rule, including ignoring scale.
            If Not mdecFilledDelta.Equals(Value) Then
                mdecFilledDelta = Value
                Changed = True
            End If
        End Set
    End Property

    ' The portion of delta due to unfilled working orders
    Public Property WorkingDelta As Decimal
        Get
            Return mdecWorkingDelta
        End Get
        Set(Value As Decimal)
            If Not mdecWorkingDelta.Equals(Value) Then
                mdecWorkingDelta = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property MarginTime As Date
        Get
            Return mdMarginTime
        End Get
        Set(Value As Date)
            If mdMarginTime <> Value Then
                mdMarginTime = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property AlertingTime As Date
        Get
            Return mdAlertingTime
        End Get
        Set(Value As Date)
            If mdAlertingTime <> Value Then
                mdAlertingTime = Value
                Changed = True
            End If
        End Set
    End Property

    Public Property NetEquity As Decimal
        Get
            Return mdecNetEquity
        End Get
        Set(Value As Decimal)
            If Not mdecNetEquity.Equals(Value) Then
                mdecNetEquity = Value
                Changed = True
            End If
        End Set
    End Property

    Public Sub New()
        ' Creates an outgoing message stamped with this class's current version.
        MyBase.New(MessageType.AccountUpdateKafka, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)

        ' Used for received payloads. The base class receives the sender's version, this class's
        ' own version and the raw bytes.
        MyBase.New(MessageType.AccountUpdateKafka, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        ' Only AccountID is set here. The Decimal and Date fields keep their zero and default
        ' values until they are assigned or parsed.
        AccountID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        ' The layout is the AccountID string, a Status byte, then Decimal and Date values in a
        ' fixed sequence. ParseMessageBytes reads the identical sequence, so reordering, adding or
        ' removing a write without the matching read shifts every later field.
        Dim moMemoryStream As New MemoryStream
        Dim moWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        moWriter.Write(AccountID)
        ' Status travels in the byte-sized form of WriteInt and is read back with the same size in
        ' ParseMessageBytes.
        WriteInt(moWriter, System.Convert.ToInt32(menStatus), IntSize.Byte)
        Write7BitDecimal(moWriter, mdecBalance)
        Write7BitDecimal(moWriter, mdecRPL)
        Write7BitDecimal(moWriter, mdecOvernightUPL)
        Write7BitDecimal(moWriter, mdecMargin)
        Write7BitDecimal(moWriter, mdecMP)
        Write7BitDecimal(moWriter, mdecPremium)
        Write7BitDecimal(moWriter, mdecFeesAndCommissions)
        Write7BitDecimal(moWriter, mdecLongMP)
        Write7BitDecimal(moWriter, mdecShortMP)
        Write7BitDecimal(moWriter, mdecPrevMargin)
        Write7BitDecimal(moWriter, mdecImportedNetLiq)
        Write7BitDatetime(moWriter, mdImportedNetLiqDate)
        Write7BitDecimal(moWriter, mdecPrevImportedNetLiq)
        Write7BitDatetime(moWriter, mdPrevImportedNetLiqDate)

        ' Delta itself is never written. Its filled and working parts are written, and the
        ' receiver rebuilds Delta by adding them.
        Write7BitDecimal(moWriter, mdecFilledDelta)
        Write7BitDecimal(moWriter, mdecWorkingDelta)
        Write7BitDatetime(moWriter, mdMarginTime)
        Write7BitDecimal(moWriter, mdecAlertingMargin)
        Write7BitDatetime(moWriter, mdAlertingTime)

        ' DayMargin, FullMargin, PreTradeMargin, BaseMargin and NetEquity come last, after
        ' AlertingTime, although their properties are declared earlier.
        Write7BitDecimal(moWriter, mdecDayMargin)
        Write7BitDecimal(moWriter, mdecFullMargin)
        Write7BitDecimal(moWriter, mdecPreTradeMargin)
        Write7BitDecimal(moWriter, mdecBaseMargin)
        Write7BitDecimal(moWriter, mdecNetEquity)
        ' ToArray copies out the written bytes whatever the stream's current position.
        Return moMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        ' Values go straight into the backing fields, so no setter runs and Changed is not raised
        ' during parsing.
        AccountID = moReader.ReadString()
        ' CType does not check that the byte matches a defined AccountStatus member, so an unknown
        ' byte is kept as its raw number.
        menStatus = CType(ReadInt(moReader, IntSize.Byte), AccountStatus)
        mdecBalance = Read7BitDecimal(moReader)
        mdecRPL = Read7BitDecimal(moReader)
        mdecOvernightUPL = Read7BitDecimal(moReader)
        mdecMargin = Read7BitDecimal(moReader)
        mdecMP = Read7BitDecimal(moReader)
        mdecPremium = Read7BitDecimal(moReader)
        mdecFeesAndCommissions = Read7BitDecimal(moReader)
        mdecLongMP = Read7BitDecimal(moReader)
        mdecShortMP = Read7BitDecimal(moReader)
        mdecPrevMargin = Read7BitDecimal(moReader)
        mdecImportedNetLiq = Read7BitDecimal(moReader)
        mdImportedNetLiqDate = Read7BitDatetime(moReader)
        mdecPrevImportedNetLiq = Read7BitDecimal(moReader)
        mdPrevImportedNetLiqDate = Read7BitDatetime(moReader)

        mdecFilledDelta = Read7BitDecimal(moReader)
        mdecWorkingDelta = Read7BitDecimal(moReader)
        mdMarginTime = Read7BitDatetime(moReader)
        mdecAlertingMargin = Read7BitDecimal(moReader)
        mdAlertingTime = Read7BitDatetime(moReader)

        mdecDayMargin = Read7BitDecimal(moReader)
        mdecFullMargin = Read7BitDecimal(moReader)
        mdecPreTradeMargin = Read7BitDecimal(moReader)
        mdecBaseMargin = Read7BitDecimal(moReader)
        mdecNetEquity = Read7BitDecimal(moReader)

        ' Clearing the flag means a freshly parsed message reports no changes until a setter later
        ' receives a different value.
        Changed = False

    End Sub
    Protected Overrides Function BuildMessageXML() As String

        Dim moXmlDoc As New System.Xml.XmlDocument
        ' The single element is named after MessageType, and every field becomes one of its
        ' attributes. The attribute order differs from the byte layout, which does not matter
        ' because nothing here reads the XML back.
        Dim moNode As Xml.XmlNode = moXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        moXmlDoc.AppendChild(moNode)

        XMLUtil.SaveAttribute(moNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(moNode, "Status", menStatus)
        XMLUtil.SaveAttribute(moNode, "Balance", mdecBalance)
        XMLUtil.SaveAttribute(moNode, "RPL", mdecRPL)
        XMLUtil.SaveAttribute(moNode, "OvernightUPL", mdecOvernightUPL)
        XMLUtil.SaveAttribute(moNode, "Margin", mdecMargin)
        XMLUtil.SaveAttribute(moNode, "AlertingMargin", mdecAlertingMargin)
        XMLUtil.SaveAttribute(moNode, "PrevMargin", mdecPrevMargin)
        XMLUtil.SaveAttribute(moNode, "MP", mdecMP)
        XMLUtil.SaveAttribute(moNode, "LongMP", mdecLongMP)
        XMLUtil.SaveAttribute(moNode, "ShortMP", mdecShortMP)
        XMLUtil.SaveAttribute(moNode, "Premium", mdecPremium)
        XMLUtil.SaveAttribute(moNode, "FeesAndCommissions", mdecFeesAndCommissions)
        XMLUtil.SaveAttribute(moNode, "ImportedNetLiq", mdecImportedNetLiq)
        XMLUtil.SaveAttribute(moNode, "ImportedNetLiqDate", mdImportedNetLiqDate)
        XMLUtil.SaveAttribute(moNode, "PrevImportedNetLiq", mdecPrevImportedNetLiq)
        XMLUtil.SaveAttribute(moNode, "PrevImportedNetLiqDate", mdPrevImportedNetLiqDate)

        ' Only the two delta parts appear, and Delta itself has no attribute.
        XMLUtil.SaveAttribute(moNode, "FilledDelta", mdecFilledDelta)
        XMLUtil.SaveAttribute(moNode, "WorkingDelta", mdecWorkingDelta)
        XMLUtil.SaveAttribute(moNode, "MarginTime", mdMarginTime)
        XMLUtil.SaveAttribute(moNode, "AlertingTime", mdAlertingTime)
        XMLUtil.SaveAttribute(moNode, "DayMargin", mdecDayMargin)
        XMLUtil.SaveAttribute(moNode, "FullMargin", mdecFullMargin)
        XMLUtil.SaveAttribute(moNode, "PreTradeMargin", mdecPreTradeMargin)
        XMLUtil.SaveAttribute(moNode, "BaseMargin", mdecBaseMargin)
        XMLUtil.SaveAttribute(moNode, "NetEquity", mdecNetEquity)
        ' The node's OuterXml is just the element markup, with no XML declaration.
        Return moNode.OuterXml

    End Function
End Class
