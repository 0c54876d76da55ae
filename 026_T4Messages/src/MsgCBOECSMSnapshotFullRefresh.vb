' Carries a full-refresh snapshot of one security's depth. It holds header fields and a list of
' price-level entries, and each entry has its own list of volume entries. BuildMessageBytes writes
' the header, a one-byte entry count, then each entry followed by a one-byte count of its volume
' entries and those entries. ParseMessageBytes walks the same layout with a running offset, and
' BuildMessageXML renders the same tree as nested elements. Write and read must keep the same
' field order and widths, because only the counts mark where repeated groups end.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgCBOECSMSnapshotFullRefresh
    Inherits MsgCBOECSM

    Const mciMessageVersion As Short = 1

    Public ClassKey As Integer
    Public SecurityID As Integer
    Public RptSeq As Integer
    Public SecurityTradingStatus As Integer
    Public PriceType As Integer
    Public RefreshIndicator As String

    Public MDEntries As List(Of MDEntry)

    ''' <summary>
    ''' One price level of the snapshot; it cannot be changed after construction because every field
    ''' is ReadOnly and set only in the constructor.
    ''' </summary>
    Public Class MDEntry
        Public ReadOnly MDEntryType As String
        Public ReadOnly MDPriceLevel As Integer
        Public ReadOnly MDEntryPx As Decimal
        Public ReadOnly MDVolumeEntries As IEnumerable(Of VolumeEntry)

        Public Sub New(ByVal psMDEntryType As String, ByVal piMDEntryPriceLevel As Integer, ByVal pdMDEntryPx As Decimal, poVolumeEntries As List(Of VolumeEntry))
            MDEntryType = psMDEntryType
            MDPriceLevel = piMDEntryPriceLevel
            MDEntryPx = pdMDEntryPx
            ' Copies the caller's list into an array, so later changes to that list do not alter
            ' the entry; passing Nothing throws here.
            MDVolumeEntries = poVolumeEntries.ToArray()
        End Sub
    End Class

    Public Class VolumeEntry
        Public ReadOnly MDVolumeType As Integer
        Public ReadOnly MDEntrySize As Integer

        Public Sub New(ByVal psMDVolumeType As Integer, ByVal psMDEntrySize As Integer)
            MDVolumeType = psMDVolumeType
            MDEntrySize = psMDEntrySize
        End Sub
    End Class

    Public Sub New()
        MyBase.New(MessageType.CBOECSMSnapshotFullRefresh, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.CBOECSMSnapshotFullRefresh, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    ''' Resets every field to zero or empty and gives MDEntries a fresh list, so the build methods
    ''' can iterate it without a null check.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        RptSeq = 0
        SecurityTradingStatus = 0
        PriceType = 0
        RefreshIndicator = ""
        MDEntries = New List(Of MDEntry)()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mstrm As New MemoryStream()
        Dim rdr As New BinaryWriter(mstrm)

        'ClassKey
        EncodeUint32(ClassKey, rdr)

        'SecurityID
        EncodeUint32(SecurityID, rdr)

        'RptSeq
        EncodeUint32(RptSeq, rdr)

        'SecurityTradingStatus
        EncodeUint8(SecurityTradingStatus, rdr)

        'PriceType
        EncodeUint8(PriceType, rdr)

        'RefreshIndicator
        EncodeSBString(RefreshIndicator, rdr)

        'NumMDEntries
        EncodeUint8(MDEntries.Count, rdr)

        ' Each entry is written as type, price level, price, then its volume count and volume
        ' entries; the parser relies on this nesting, so an entry's volume list always follows
        ' that entry rather than all entries coming first.
        For Each _MDEntry As MDEntry In MDEntries

            'MDEntryType
            EncodeSBString(_MDEntry.MDEntryType, rdr)

            'MDEntryPriceLevel
            EncodeUint8(_MDEntry.MDPriceLevel, rdr)

            'MDEntryPx
            EncodeDecimal(_MDEntry.MDEntryPx, rdr)

            'NumVolumeEntries
            EncodeUint8(_MDEntry.MDVolumeEntries.Count, rdr)

            For Each _VolumeEntry As VolumeEntry In _MDEntry.MDVolumeEntries
                'MDVolumeType
                EncodeUint8(_VolumeEntry.MDVolumeType, rdr)

                'MDEntrySize
                EncodeUint32(_VolumeEntry.MDEntrySize, rdr)
            Next

        Next

        Return (mstrm.ToArray())

    End Function

    ''' <summary>
    ''' Advances a running offset by the width the parser assumes for each field: 4 for 32-bit
    ''' values, 1 for 8-bit values and one-character strings, 5 for decimals. For one entry with two
    ''' volume entries that is 16 header bytes, 8 for the entry and 5 per volume entry, 34 bytes in
    ''' all. No length check is made, so a short buffer raises an index error partway through.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim iPos As Integer = 0

        ClassKey = DecodeUint32(pbData, iPos)
        iPos += 4

        SecurityID = DecodeUint32(pbData, iPos)
        iPos += 4

        RptSeq = DecodeUint32(pbData, iPos)
        iPos += 4

        SecurityTradingStatus = pbData(iPos)
        iPos += 1

        PriceType = pbData(iPos)
        iPos += 1

        RefreshIndicator = Encoding.ASCII.GetString(pbData, iPos, 1)
        iPos += 1

        ' Clearing an existing list means parsing into an instance that already holds entries
        ' replaces them instead of appending.
        If MDEntries Is Nothing Then
            MDEntries = New List(Of MDEntry)
        Else
            MDEntries.Clear()
        End If
        ' Counts are single bytes, so a parsed message holds at most 255 entries, and each entry
        ' at most 255 volume entries.
        Dim iNumMDEntries As Integer = pbData(iPos)
        iPos += 1

        For i As Integer = 0 To iNumMDEntries - 1

            'MDEntryType
            Dim iMDEntryType As String = Encoding.ASCII.GetString(pbData, iPos, 1)
            iPos += 1

            'MDPriceLevel
            Dim iMDPriceLevel As Integer = pbData(iPos)
            iPos += 1

            'MDEntryPx
            Dim dMDEntryPrice As Decimal = DecodeDecimal(pbData, iPos)
            iPos += 5

            'NumMDVolumeEntries
            Dim iNumMDVolumeEntries As Integer = pbData(iPos)
            iPos += 1

            ' A new list per entry; MDEntry copies it into an array, so this list is not shared
            ' afterwards.
            Dim VolumeEntries As List(Of VolumeEntry) = New List(Of VolumeEntry)

            For j As Integer = 0 To iNumMDVolumeEntries - 1
                Dim iMDVolumeType As Integer = pbData(iPos)
                iPos += 1

                Dim iMDEntrySize As Integer = DecodeUint32(pbData, iPos)
                iPos += 4

                VolumeEntries.Add(New VolumeEntry(iMDVolumeType, iMDEntrySize))
            Next

            MDEntries.Add(New MDEntry(iMDEntryType, iMDPriceLevel, dMDEntryPrice, VolumeEntries))
        Next

    End Sub

    ''' <summary>
    ''' Produces one element named after the message type with header attributes, one L2MDEntry
    ''' child per entry and one L2VolumeEntry grandchild per volume entry; NameOf on a member access
    ''' yields only the member name, so attributes read MDEntryType, MDPriceLevel and so on.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument()
        Dim message As XmlNode

        message = doc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        doc.AppendChild(message)

        'ClassKey
        XMLUtil.SaveAttribute(message, NameOf(ClassKey), ClassKey)

        'SecurityID
        XMLUtil.SaveAttribute(message, NameOf(SecurityID), SecurityID)

        'RptSeq
        XMLUtil.SaveAttribute(message, NameOf(RptSeq), RptSeq)

        'SecurityTradingStatus
        XMLUtil.SaveAttribute(message, NameOf(SecurityTradingStatus), SecurityTradingStatus)

        'PriceType
        XMLUtil.SaveAttribute(message, NameOf(PriceType), PriceType)

        'RefreshIndicator
        XMLUtil.SaveAttribute(message, NameOf(RefreshIndicator), RefreshIndicator)

        Dim MDEntryNode As XmlNode
        For Each _MDEntry As MDEntry In MDEntries

            MDEntryNode = doc.CreateNode(XmlNodeType.Element, "L2MDEntry", "")
            message.AppendChild(MDEntryNode)

            'MDEntryType
            XMLUtil.SaveAttribute(MDEntryNode, NameOf(_MDEntry.MDEntryType), _MDEntry.MDEntryType)

            'MDPriceLevel
            XMLUtil.SaveAttribute(MDEntryNode, NameOf(_MDEntry.MDPriceLevel), _MDEntry.MDPriceLevel)

            'MDEntryPx
            XMLUtil.SaveAttribute(MDEntryNode, NameOf(_MDEntry.MDEntryPx), _MDEntry.MDEntryPx)

            Dim MDVolumeEntryNode As XmlNode
            For Each _VolumeEntry As VolumeEntry In _MDEntry.MDVolumeEntries
                MDVolumeEntryNode = doc.CreateNode(XmlNodeType.Element, "L2VolumeEntry", "")
                MDEntryNode.AppendChild(MDVolumeEntryNode)

                'MDVolumeType
                XMLUtil.SaveAttribute(MDVolumeEntryNode, NameOf(_VolumeEntry.MDVolumeType), _VolumeEntry.MDVolumeType)

                'MDEntrySize
                XMLUtil.SaveAttribute(MDVolumeEntryNode, NameOf(_VolumeEntry.MDEntrySize), _VolumeEntry.MDEntrySize)
            Next

        Next

        Return (message.OuterXml)

    End Function

End Class
