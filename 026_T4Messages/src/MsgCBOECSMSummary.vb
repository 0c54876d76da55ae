' Carries a trading summary for one security: identifiers, price type, volume, open interest, two
' decimal prices, and a list of entries that each pair a one-character type with a price.
' BuildMessageBytes writes these fields in order, then a one-byte entry count and the entries.
' ParseMessageBytes reads them back at fixed offsets, and BuildMessageXML renders them as
' attributes and child elements. The write and read orders must match field for field.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgCBOECSMSummary
    Inherits MsgCBOECSM

    Const mciMessageVersion As Short = 1

    Public Property ClassKey As Integer
    Public Property SecurityID As Integer
    Public Property PriceType As Integer
    Public Property TradeVolume As Integer
    Public Property OpenInterest As Integer
    Public Property NetChgPrevDay As Decimal
    Public Property UnderlyingPrice As Decimal

    Public MDEntries As List(Of MDEntry)
    ''' <summary>
    ''' Unlike the snapshot entry, these properties stay writable after construction.
    ''' </summary>
    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal
        Public Sub New(ByVal psMDEntryType As String, ByVal pdMDEntryPx As Decimal)
            MDEntryType = psMDEntryType
            MDEntryPx = pdMDEntryPx
        End Sub
    End Class

#Region " Constructors "

    Public Sub New()
        MyBase.New(Messages.MessageType.CBOECSMSummary, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.CBOECSMSummary, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region

    ''' <summary>
    ''' Assigning Nothing to the Integer and Decimal properties sets them to zero; MDEntries gets a
    ''' fresh empty list so the build methods can iterate it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ClassKey = Nothing
        SecurityID = Nothing
        PriceType = Nothing
        TradeVolume = Nothing
        OpenInterest = Nothing
        NetChgPrevDay = Nothing
        UnderlyingPrice = Nothing
        MDEntries = New List(Of MDEntry)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mstrm As New MemoryStream
        Dim rdr As New BinaryWriter(mstrm)

        'ClassKey
        EncodeUint32(ClassKey, rdr)

        'SecurityID
        EncodeUint32(SecurityID, rdr)

        'PriceType
        EncodeUint8(PriceType, rdr)

        'TradeVolume
        EncodeUint32(TradeVolume, rdr)

        'OpenInterest
        EncodeUint32(OpenInterest, rdr)

        'NetChgPrevDay
        EncodeDecimal(NetChgPrevDay, rdr)

        'UnderlyingPrice
        EncodeDecimal(UnderlyingPrice, rdr)

        'NumMDEntries
        EncodeUint8(MDEntries.Count, rdr)

        ' Each entry is its type followed by its price, with no per-entry count or length; the
        ' parser depends on that fixed pairing.
        For Each _MDEntry As MDEntry In MDEntries

            'MDEntryType
            EncodeSBString(_MDEntry.MDEntryType, rdr)

            'MDEntryPx
            EncodeDecimal(_MDEntry.MDEntryPx, rdr)
        Next

        Return (mstrm.ToArray)

    End Function

    ''' <summary>
    ''' The parser assumes 4 bytes per 32-bit value, 1 per 8-bit value or type character and 5 per
    ''' decimal. That gives a 28-byte header including the count and 6 bytes per entry, so a message
    ''' with two entries is 40 bytes. Nothing checks the buffer length first.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim iPos As Integer = 0

        ClassKey = DecodeUint32(pbData, iPos)
        iPos += 4

        SecurityID = DecodeUint32(pbData, iPos)
        iPos += 4

        PriceType = pbData(iPos)
        iPos += 1

        TradeVolume = DecodeUint32(pbData, iPos)
        iPos += 4

        OpenInterest = DecodeUint32(pbData, iPos)
        iPos += 4

        NetChgPrevDay = DecodeDecimal(pbData, iPos)
        iPos += 5

        UnderlyingPrice = DecodeDecimal(pbData, iPos)
        iPos += 5

        ' The count is one byte, so at most 255 entries are read.
        Dim iCount As Integer = pbData(iPos)
        iPos += 1

        ' Always a new list, so any entries held before parsing are dropped rather than cleared in
        ' place.
        MDEntries = New List(Of MDEntry)
        Dim iMDEntryType As String
        Dim dMDEntryPrice As Decimal
        For i As Integer = 0 To iCount - 1

            'MDEntryType
            iMDEntryType = Encoding.ASCII.GetString(pbData, iPos, 1)
            iPos += 1

            'MDEntryPx
            dMDEntryPrice = DecodeDecimal(pbData, iPos)
            iPos += 5

            MDEntries.Add(New MDEntry(iMDEntryType, dMDEntryPrice))
        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument
        Dim message As XmlNode

        message = doc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(message)

        'ClassKey
        XMLUtil.SaveAttribute(message, NameOf(ClassKey), ClassKey)

        'SecurityID
        XMLUtil.SaveAttribute(message, NameOf(SecurityID), SecurityID)

        'PriceType
        XMLUtil.SaveAttribute(message, NameOf(PriceType), PriceType)

        'TradeVolume
        XMLUtil.SaveAttribute(message, NameOf(TradeVolume), TradeVolume)

        'OpenInterest
        XMLUtil.SaveAttribute(message, NameOf(OpenInterest), OpenInterest)

        'NetChgPrevDay
        XMLUtil.SaveAttribute(message, NameOf(NetChgPrevDay), NetChgPrevDay)

        'UnderlyingPrice
        XMLUtil.SaveAttribute(message, NameOf(UnderlyingPrice), UnderlyingPrice)

        Dim MDEntryNode As XmlNode
        ' The entry price goes under the attribute name MDEntryPrice, not the property name
        ' MDEntryPx, so XML readers must use that name.
        For Each _MDEntry As MDEntry In MDEntries

            MDEntryNode = doc.CreateNode(XmlNodeType.Element, "MDEntry", "")
            message.AppendChild(MDEntryNode)

            'MDEntryType
            XMLUtil.SaveAttribute(MDEntryNode, "MDEntryType", _MDEntry.MDEntryType)

            'MDEntryPx
            XMLUtil.SaveAttribute(MDEntryNode, "MDEntryPrice", _MDEntry.MDEntryPx)
        Next

        Return (message.OuterXml)

    End Function

End Class
