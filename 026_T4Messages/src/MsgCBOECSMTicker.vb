' Carries ticker entries for one security: identifiers and price type, then entries that each hold
' a type character, price, size and trade-condition string. BuildMessageBytes and
' ParseMessageBytes share one layout in which the trade condition is the only variable-length
' field. The offset of every later entry therefore depends on the lengths of earlier conditions.
' BuildMessageXML renders the same data as attributes and MDEntry child elements.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgCBOECSMTicker
    Inherits MsgCBOECSM

    Const mciMessageVersion As Short = 1

    Public Property ClassKey As Integer
    Public Property SecurityID As Integer
    Public Property PriceType As Integer

    Public MDEntries As List(Of MDEntry)
    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal
        Public Property MDEntrySize As Integer
        Public Property TradeCondition As String
        Public Sub New(ByVal psMDEntryType As String, ByVal pdMDEntryPx As Decimal, ByVal piMDEntrySize As Integer, ByVal psTradeCondition As String)
            MDEntryType = psMDEntryType
            MDEntryPx = pdMDEntryPx
            MDEntrySize = piMDEntrySize
            TradeCondition = psTradeCondition
        End Sub
    End Class

#Region " Constructors "

    Public Sub New()
        MyBase.New(Messages.MessageType.CBOECSMTicker, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData() As Byte)
        MyBase.New(MessageType.CBOECSMTicker, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region

    ''' <summary>
    ''' Resets the numbers to zero and replaces MDEntries with an empty list, so no entry survives a
    ''' reset.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ClassKey = Nothing
        SecurityID = Nothing
        PriceType = Nothing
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

        'NumMDEntries
        EncodeUint8(MDEntries.Count, rdr)

        ' Entry order is type, price, size, condition. The parser reads the condition back as a
        ' one-byte length followed by that many ASCII bytes, so the bytes EncodeString writes must
        ' take that form.
        For Each _MDEntry As MDEntry In MDEntries
            'MDEntryType
            EncodeSBString(_MDEntry.MDEntryType, rdr)

            'MDEntryPrice
            EncodeDecimal(_MDEntry.MDEntryPx, rdr)

            'MDEntrySize
            EncodeUint32(_MDEntry.MDEntrySize, rdr)

            'TradeCondition
            EncodeString(_MDEntry.TradeCondition, rdr)
        Next

        Return (mstrm.ToArray)

    End Function

    ''' <summary>
    ''' By the parser's offsets the fixed header is 10 bytes: 4, 4, 1 for price type and 1 for the
    ''' count. Each entry then takes 10 fixed bytes plus its condition, so an entry with condition
    ''' "AB" is 10 + 1 + 2 = 13 bytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim iPos As Integer = 0

        ClassKey = DecodeUint32(pbData, iPos)
        iPos += 4

        SecurityID = DecodeUint32(pbData, iPos)
        iPos += 4

        PriceType = pbData(iPos)
        iPos += 1

        ' A single-byte count, so at most 255 entries.
        Dim iCount As Integer = pbData(iPos)
        iPos += 1

        MDEntries = New List(Of MDEntry)
        Dim iMDEntryType As String
        Dim dMDEntryPrice As Decimal
        Dim iMDEntrySize As Integer
        Dim sTradeCondition As String
        For i As Integer = 0 To iCount - 1

            'MDEntryType
            iMDEntryType = Encoding.ASCII.GetString(pbData, iPos, 1)
            iPos += 1

            'MDEntryPx
            dMDEntryPrice = DecodeDecimal(pbData, iPos)
            iPos += 5

            'MDEntrySize
            iMDEntrySize = DecodeUint32(pbData, iPos)
            iPos += 4

            'TradeCondition
            sTradeCondition = Encoding.ASCII.GetString(pbData, iPos + 1, pbData(iPos))
            ' Reads the length byte at the current offset before moving, skipping the prefix and
            ' the text together; a zero length yields an empty string and advances one byte.
            iPos += (pbData(iPos) + 1)

            MDEntries.Add(New MDEntry(iMDEntryType, dMDEntryPrice, iMDEntrySize, sTradeCondition))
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

        'MDEntries
        Dim MDEntryNode As XmlNode
        ' As in the summary message, the price attribute is named MDEntryPrice while the property
        ' is MDEntryPx.
        For Each _MDEntry As MDEntry In MDEntries

            MDEntryNode = doc.CreateNode(XmlNodeType.Element, "MDEntry", "")
            message.AppendChild(MDEntryNode)

            'MDEntryType
            XMLUtil.SaveAttribute(MDEntryNode, "MDEntryType", _MDEntry.MDEntryType)

            'MDEntryPx
            XMLUtil.SaveAttribute(MDEntryNode, "MDEntryPrice", _MDEntry.MDEntryPx)

            'MDEntrySize
            XMLUtil.SaveAttribute(MDEntryNode, "MDEntrySize", _MDEntry.MDEntrySize)

            'TradeCondition
            XMLUtil.SaveAttribute(MDEntryNode, "TradeCondition", _MDEntry.TradeCondition)
        Next

        Return (message.OuterXml)

    End Function

End Class
