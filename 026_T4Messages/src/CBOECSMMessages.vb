' Defines six message classes that each convert between public fields, a compact binary payload
' and an XML string. All of them inherit MsgCBOECSM and override the same four hooks.
' InitMessageData sets defaults, and BuildMessageBytes writes the fields in a fixed order with the
' base Encode helpers. ParseMessageBytes walks a byte array with a running offset in that same
' order, and BuildMessageXML renders the current values as attributes on an element named after
' the message type. Repeating groups are read as a one-byte count followed by that many records,
' and nested groups repeat the pattern inside each record.
Option Strict On 

Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory
Imports System.Collections.Generic

''' <summary>
''' Carries four integers in a 13-byte payload: three four-byte values followed by a one-byte
''' status, which parsing reads back at offsets 0, 4, 8 and 12.
''' </summary>
Public Class MsgCBOECSMESecurityStatus
    Inherits MsgCBOECSM

    ''' <summary>
    ''' Version number handed to the base by both constructors; the receive constructor passes it
    ''' alongside the incoming version.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

	Public Property ClassKey As Int32
	Public Property SecurityID As Int32
	Public Property RptSeq As Int32
	''' <summary>
	''' Parsed back from a single byte, so after a receive it always holds 0 to 255.
	''' </summary>
	Public Property SecurityTradingStatus As Int32

    'Send Message Constructor
    Public Sub New()
        ' Send constructor: gives the base the type, category and this class's version with no
        ' payload.
        MyBase.New(T4.Messages.MessageType.CBOECSMSecurityStatus, T4.Messages.MessageCategory.Misc, mciMessageVersion)
    End Sub

    'Receive Message Constructor
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.CBOECSMSecurityStatus, T4.Messages.MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

	'Initialization
    Protected Overrides Sub InitMessageData()
		ClassKey = 0
		SecurityID = 0
		RptSeq = 0
		SecurityTradingStatus = 0
    End Sub

    'Build Message Bytes
    Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loBinaryWriter As New System.IO.BinaryWriter(loMemoryStream)

 		' Field order here must match ParseMessageBytes exactly, because the parser finds fields
 		' by fixed offsets rather than by tags.
 		EncodeUint32(ClassKey, loBinaryWriter)
		EncodeUint32(SecurityID, loBinaryWriter)
		EncodeUint32(RptSeq, loBinaryWriter)
		EncodeUint8(SecurityTradingStatus, loBinaryWriter)

        Return loMemoryStream.ToArray()
    End Function

    'Parse Message Bytes
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liOffset As Integer = 0

		' The offset advances by the width each field takes on the wire, so a new field must be
		' inserted at the same position in BuildMessageBytes.
		ClassKey = CInt(DecodeUint32(pbData, liOffset))
		liOffset += 4
		SecurityID = CInt(DecodeUint32(pbData, liOffset))
		liOffset += 4
		RptSeq = CInt(DecodeUint32(pbData, liOffset))
		liOffset += 4
		' One-byte values are read straight from the array, with no decode helper.
		SecurityTradingStatus = CInt(pbData(liOffset))
		liOffset += 1
	End Sub

    'Build Message XML
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New System.Xml.XmlDocument
        Dim loXmlNode As System.Xml.XmlNode

        ' The root element is named after the message type, and each field becomes an attribute on
        ' it.
        loXmlNode = loXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

		Messages.XMLUtil.SaveAttribute(loXmlNode, "ClassKey", ClassKey)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "SecurityID", SecurityID)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "RptSeq", RptSeq)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "SecurityTradingStatus", SecurityTradingStatus)

        Return loXmlNode.OuterXml
    End Function

End Class

''' <summary>
''' Has no fields: its payload is empty and parsing ignores whatever data it is given, so only the
''' message type carries meaning.
''' </summary>
Public Class MsgCBOECSMHeartbeat
    Inherits MsgCBOECSM

    Private Const mciMessageVersion As Short = 1

    'Send Message Constructor
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CBOECSMHeartbeat, T4.Messages.MessageCategory.Misc, mciMessageVersion)
    End Sub

    'Receive Message Constructor
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.CBOECSMHeartbeat, T4.Messages.MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

	'Initialization
    Protected Overrides Sub InitMessageData()
    End Sub

    'Build Message Bytes
    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Returns a zero-length array rather than Nothing, so there is always a payload, even an
        ' empty one.
        Return New Byte() {}
    End Function

    'Parse Message Bytes
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
	End Sub

    'Build Message XML
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New System.Xml.XmlDocument
        Dim loXmlNode As System.Xml.XmlNode

        ' The XML is just an empty element named after the message type.
        loXmlNode = loXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

        Return loXmlNode.OuterXml
    End Function

End Class

''' <summary>
''' Holds a five-integer header followed by a list of entries, each owning its own list of volume
''' records, so the payload nests two counted groups.
''' </summary>
Public Class MsgCBOECSMIncrementalRefresh
    Inherits MsgCBOECSM

	''' <summary>
	''' MDUpdateAction is the only field here not declared ReadOnly, so it alone can change after
	''' construction.
	''' </summary>
	Public Class MDEntry
		
		Public Sub New(ByVal piMDUpdateAction As Int32, ByVal psMDEntryType As String, ByVal piMDEntryPriceLevel As Int32, ByVal pdMDEntryPx As Decimal, ByVal poVolumeEntries As List(Of VolumeEntry))
			MDUpdateAction = piMDUpdateAction
			MDEntryType = psMDEntryType
			MDPriceLevel = piMDEntryPriceLevel
			MDEntryPx = pdMDEntryPx
			' ToArray copies the caller's list, so adding to that list later does not change this
			' entry; passing Nothing fails here.
			MDVolumeEntries = poVolumeEntries.ToArray()
		End Sub

        Public MDUpdateAction As Int32
        Public ReadOnly MDEntryType As String
        Public ReadOnly MDPriceLevel As Int32
        Public ReadOnly MDEntryPx As Decimal
        ''' <summary>
        ''' Exposed as IEnumerable over the copied array, so the public type offers no Add.
        ''' </summary>
        Public ReadOnly MDVolumeEntries As IEnumerable(Of VolumeEntry)
	End Class

	''' <summary>
	''' A type and size pair that takes five bytes on the wire: one for the type and four for the
	''' size.
	''' </summary>
	Public Class VolumeEntry
		
		Public Sub New(ByVal psMDVolumeType As Int32, ByVal psMDEntrySize As Int32)
			MDVolumeType = psMDVolumeType
			MDEntrySize = psMDEntrySize
		End Sub

        Public ReadOnly MDVolumeType As Int32
        Public ReadOnly MDEntrySize As Int32
    End Class

    Private Const mciMessageVersion As Short = 1

    Public ClassKey As Int32
    Public SecurityID As Int32
    Public RptSeq As Int32
    Public SecurityTradingStatus As Int32
    Public PriceType As Int32
	
	''' <summary>
	''' A public field rather than a property; InitMessageData gives it a fresh empty list and
	''' ParseMessageBytes refills it.
	''' </summary>
	Public MDEntries As List(Of MDEntry)

    'Send Message Constructor
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CBOECSMIncrementalRefresh, T4.Messages.MessageCategory.Misc, mciMessageVersion)
    End Sub

    'Receive Message Constructor
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.CBOECSMIncrementalRefresh, T4.Messages.MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

	'Initialization
    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        RptSeq = 0
        SecurityTradingStatus = 0
        PriceType = 0
		MDEntries = New List(Of MDEntry)
    End Sub

    'Build Message Bytes
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New System.IO.MemoryStream
        Dim loBinaryWriter As New System.IO.BinaryWriter(loMemoryStream)

        EncodeUint32(ClassKey, loBinaryWriter)
        EncodeUint32(SecurityID, loBinaryWriter)
        EncodeUint32(RptSeq, loBinaryWriter)
        EncodeUint8(SecurityTradingStatus, loBinaryWriter)
        EncodeUint8(PriceType, loBinaryWriter)

        ' The entry count travels as a single byte and is read back from one byte, so at most 255
        ' entries can be recovered on receive.
        EncodeUint8(MDEntries.Count, loBinaryWriter)
        For Each Item As MDEntry In MDEntries
			
            EncodeUint8(Item.MDUpdateAction, loBinaryWriter)
            ' The parser reads this string as exactly one ASCII byte with no length prefix, so the
            ' entry type must encode to one byte for later offsets to line up.
            EncodeSBString(Item.MDEntryType, loBinaryWriter)
            EncodeUint8(Item.MDPriceLevel, loBinaryWriter)
            EncodeDecimal(Item.MDEntryPx, loBinaryWriter)
			
			' Volume records get their own one-byte count inside each entry, written just before
			' them.
			EncodeUint8(Item.MDVolumeEntries.Count, loBinaryWriter)
			
			For Each VolumeItem As VolumeEntry In Item.MDVolumeEntries
				
				EncodeUint8(VolumeItem.MDVolumeType, loBinaryWriter)
                EncodeUint32(VolumeItem.MDEntrySize, loBinaryWriter)
				
			Next
			
        Next

        Return loMemoryStream.ToArray()
    End Function

    'Parse Message Bytes
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liOffset As Integer = 0

        ' The header fills bytes 0 to 13: three four-byte values, then two single bytes, leaving
        ' the entry count at offset 14.
        ClassKey = CInt(DecodeUint32(pbData, liOffset))
        liOffset += 4
        SecurityID = CInt(DecodeUint32(pbData, liOffset))
        liOffset += 4
        RptSeq = CInt(DecodeUint32(pbData, liOffset))
        liOffset += 4
        SecurityTradingStatus = CInt(pbData(liOffset))
        liOffset += 1
        PriceType = CInt(pbData(liOffset))
        liOffset += 1

        ' Clears an existing list instead of replacing it, so a repeated parse does not append to
        ' old entries; the list is created if it is Nothing.
        If MDEntries Is Nothing Then MDEntries = New List(Of MDEntry) Else MDEntries.Clear()
        Dim MDEntriesLen As Int32 = CInt(pbData(liOffset))
        liOffset += 1
        For MDEntriesLoop As Int32 = 0 To MDEntriesLen - 1

            Dim MDUpdateAction As Int32 = CInt(pbData(liOffset))
            liOffset += 1
            Dim MDEntryType As String = System.Text.Encoding.ASCII.GetString(pbData, liOffset, 1)
            liOffset += 1
            Dim MDPriceLevel As Int32 = CInt(pbData(liOffset))
            liOffset += 1
            Dim MDEntryPx As Decimal = DecodeDecimal(pbData, liOffset)
            ' Decimals take five bytes in this layout. Each entry is 9 bytes before its volume
            ' records plus 5 per record, so one entry with two records spans 19 bytes and the
            ' whole payload is 14 + 1 + 19 = 34 bytes.
            liOffset += 5

			Dim MDVolumeEntriesLen As Int32 = CInt(pbData(liOffset))
			liOffset += 1
			' A fresh list per entry, which MDEntry then copies into its own array.
			Dim MDVolumeEntries As New List(Of VolumeEntry)
			For MDVolumeEntriesLoop as Int32 = 0 To MDVolumeEntriesLen - 1
			
				Dim MDVolumeType As Int32 = CInt(pbData(liOffset))
                liOffset += 1
                Dim MDEntrySize As Int32 = CInt(DecodeUint32(pbData, liOffset))
                liOffset += 4
				
				MDVolumeEntries.Add(New VolumeEntry(MDVolumeType, MDEntrySize))
			Next

            MDEntries.Add(New MDEntry(MDUpdateAction, MDEntryType, MDPriceLevel, MDEntryPx, MDVolumeEntries))
        Next
    End Sub

    'Build Message XML
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New System.Xml.XmlDocument
        Dim loXmlNode As System.Xml.XmlNode

        loXmlNode = loXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

		Messages.XMLUtil.SaveAttribute(loXmlNode, "ClassKey", ClassKey)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "SecurityID", SecurityID)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "RptSeq", RptSeq)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "SecurityTradingStatus", SecurityTradingStatus)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "PriceType", PriceType)

        For Each Item As MDEntry In MDEntries
            ' Child elements are named L2MDEntry and L2VolumeEntry, and each volume record is
            ' nested under its entry.
            Dim loMDEntryNode As System.Xml.XmlNode = loXmlNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "L2MDEntry", "")
            loXmlNode.AppendChild(loMDEntryNode)

            Messages.XMLUtil.SaveAttribute(loMDEntryNode, "MDUpdateAction", Item.MDUpdateAction)
            Messages.XMLUtil.SaveAttribute(loMDEntryNode, "MDEntryType", Item.MDEntryType)
            Messages.XMLUtil.SaveAttribute(loMDEntryNode, "MDPriceLevel", Item.MDPriceLevel)
            Messages.XMLUtil.SaveAttribute(loMDEntryNode, "MDEntryPx", Item.MDEntryPx)
			
			For Each VolumeItem As VolumeEntry In Item.MDVolumeEntries
            
				Dim loMDVolumeEntryNode As System.Xml.XmlNode = loXmlNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "L2VolumeEntry", "")
				loMDEntryNode.AppendChild(loMDVolumeEntryNode)
			
				Messages.XMLUtil.SaveAttribute(loMDVolumeEntryNode, "MDVolumeType", VolumeItem.MDVolumeType)
				Messages.XMLUtil.SaveAttribute(loMDVolumeEntryNode, "MDEntrySize", VolumeItem.MDEntrySize)
			
			Next
        Next

        Return loXmlNode.OuterXml
    End Function
	
End Class

''' <summary>
''' Carries a symbol string and a list of entries, each made of a one-byte type and a decimal value.
''' </summary>
Public Class MsgCBOECSMIndexValue
    Inherits MsgCBOECSM

	Public Class MDEntry
		
		Public Sub New(ByVal psMDEntryType As String, ByVal pdMDEntryPx As Decimal)
			MDEntryType = psMDEntryType
			MDEntryPx = pdMDEntryPx
		End Sub

		Public Property MDEntryType As String
		Public Property MDEntryPx As Decimal
	End Class

    Private Const mciMessageVersion As Short = 1

	Public Property Symbol As String
	
	Public MDEntries As List(Of MDEntry)

    'Send Message Constructor
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CBOECSMIndexValue, T4.Messages.MessageCategory.Misc, mciMessageVersion)
    End Sub

    'Receive Message Constructor
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.CBOECSMIndexValue, T4.Messages.MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

	'Initialization
    Protected Overrides Sub InitMessageData()
		Symbol = ""
		MDEntries = New List(Of MDEntry)
    End Sub

    'Build Message Bytes
    Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loBinaryWriter As New System.IO.BinaryWriter(loMemoryStream)

 		' Written with EncodeString, while the parser reads it as one length byte followed by that
 		' many ASCII bytes.
 		EncodeString(Symbol, loBinaryWriter)
		
        EncodeUint8(MDEntries.Count, loBinaryWriter)
        For Each Item As MDEntry In MDEntries
            EncodeSBString(Item.MDEntryType, loBinaryWriter)
            EncodeDecimal(Item.MDEntryPx, loBinaryWriter)

        Next

        Return loMemoryStream.ToArray()
    End Function

    'Parse Message Bytes
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liOffset As Integer = 0

		' Length-prefixed read: with a length byte of 3, the symbol comes from bytes 1 to 3 and
		' the offset moves to 4, where the entry count sits.
		Symbol = System.Text.Encoding.ASCII.GetString(pbData, liOffset + 1, CInt(pbData(liOffset)))
		liOffset += pbData(liOffset) + 1

        Dim MDEntriesLen As Int32 = CInt(pbData(liOffset))
        liOffset += 1
        ' Replaces the list outright, whereas the incremental refresh parser clears and reuses its
        ' list.
        MDEntries = New List(Of MDEntry)
        For MDEntriesLoop As Int32 = 0 To MDEntriesLen - 1

            Dim MDEntryType As String = System.Text.Encoding.ASCII.GetString(pbData, liOffset, 1)
            liOffset += 1
            Dim MDEntryPx As Decimal = DecodeDecimal(pbData, liOffset)
            ' Each entry takes six bytes: one for the type and five for the decimal.
            liOffset += 5
            MDEntries.Add(New MDEntry(MDEntryType, MDEntryPx))
        Next
	End Sub

    'Build Message XML
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New System.Xml.XmlDocument
        Dim loXmlNode As System.Xml.XmlNode

        loXmlNode = loXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

		Messages.XMLUtil.SaveAttribute(loXmlNode, "Symbol", Symbol)

        For Each Item As MDEntry In MDEntries
            Dim loItemNode As System.Xml.XmlNode = loXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "MDEntry", "")
            loXmlNode.AppendChild(loItemNode)

            Messages.XMLUtil.SaveAttribute(loItemNode, "MDEntryType", Item.MDEntryType)
            ' The attribute is named MDEntryPrice rather than MDEntryPx, and anything reading this
            ' XML must use that name.
            Messages.XMLUtil.SaveAttribute(loItemNode, "MDEntryPrice", Item.MDEntryPx)
        Next

        Return loXmlNode.OuterXml
    End Function

End Class

''' <summary>
''' Carries a single control value in a one-byte payload.
''' </summary>
Public Class MsgCBOECSMMarketDataControl
    Inherits MsgCBOECSM

    Private Const mciMessageVersion As Short = 1

    Public Property MDControlType As Int32
	
    'Send Message Constructor
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CBOECSMMarketDataControl, T4.Messages.MessageCategory.Misc, mciMessageVersion)
    End Sub

    'Receive Message Constructor
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.CBOECSMMarketDataControl, T4.Messages.MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

	'Initialization
    Protected Overrides Sub InitMessageData()
		' Starts at -1, a value parsing can never produce because a byte converts to 0 to 255, so
		' a parsed message always holds a non-negative value.
		MDControlType = -1
    End Sub

    'Build Message Bytes
    Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loBinaryWriter As New System.IO.BinaryWriter(loMemoryStream)

 		EncodeUint8(MDControlType, loBinaryWriter)

        Return loMemoryStream.ToArray()
    End Function

    'Parse Message Bytes
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liOffset As Integer = 0

		MDControlType = CInt(pbData(liOffset))
		liOffset += 1
	End Sub

    'Build Message XML
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New System.Xml.XmlDocument
        Dim loXmlNode As System.Xml.XmlNode

        loXmlNode = loXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

		Messages.XMLUtil.SaveAttribute(loXmlNode, "MDControlType", MDControlType)

        Return loXmlNode.OuterXml
    End Function

End Class

''' <summary>
''' Holds a header plus a flat list of entries, each with type, price, size and volume type, and no
''' nested groups.
''' </summary>
Public Class MsgCBOECSMMarketDataRefresh
    Inherits MsgCBOECSM

	Public Class MDEntry
		
		Public Sub New(ByVal psMDEntryType As String, ByVal pdMDEntryPx As Decimal, ByVal piMDEntrySize As Int32, ByVal piMDVolumeType As Int32)
			MDEntryType = psMDEntryType
			MDEntryPx = pdMDEntryPx
			MDEntrySize = piMDEntrySize
			MDVolumeType = piMDVolumeType
		End Sub

		Public Property MDEntryType As String
		Public Property MDEntryPx As Decimal
		Public Property MDEntrySize As Int32
		Public Property MDVolumeType As Int32
	End Class

    Private Const mciMessageVersion As Short = 1

	Public Property ClassKey As Int32
	Public Property SecurityID As Int32
	Public Property SecurityTradingStatus As Int32
	Public Property PriceType As Int32
	''' <summary>
	''' Held as Int64 but written with EncodeUint32 and parsed from four bytes, so it travels in the
	''' same width as the other four-byte fields.
	''' </summary>
	Public Property ApplSeqNum As Int64
	Public Property PrevClosePx As Decimal
	Public Property TradeVolume As Int32
	
	Public MDEntries As List(Of MDEntry)

    'Send Message Constructor
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CBOECSMMarketDataRefresh, T4.Messages.MessageCategory.Misc, mciMessageVersion)
    End Sub

    'Receive Message Constructor
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.CBOECSMMarketDataRefresh, T4.Messages.MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

	'Initialization
	Protected Overrides Sub InitMessageData()
		ClassKey = 0
		SecurityID = 0
		SecurityTradingStatus = 0
		PriceType = 0
		ApplSeqNum = 0
		PrevClosePx = 0
		TradeVolume = 0
		MDEntries = New List(Of MDEntry)
	End Sub

    'Build Message Bytes
    Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loBinaryWriter As New System.IO.BinaryWriter(loMemoryStream)

 		EncodeUint32(ClassKey, loBinaryWriter)
		EncodeUint32(SecurityID, loBinaryWriter)
		EncodeUint8(SecurityTradingStatus, loBinaryWriter)
		EncodeUint8(PriceType, loBinaryWriter)
		EncodeUint32(ApplSeqNum, loBinaryWriter)
		EncodeDecimal(PrevClosePx, loBinaryWriter)
		EncodeUint32(TradeVolume, loBinaryWriter)
		
		EncodeUint8(MDEntries.Count, loBinaryWriter)
		For Each Item As MDEntry In MDEntries
		
			' Entry fields are written in type, price, size, volume-type order, the same order the
			' parse loop reads them.
			EncodeSBString(Item.MDEntryType, loBinaryWriter)
			EncodeDecimal(Item.MDEntryPx, loBinaryWriter)
			EncodeUint32(Item.MDEntrySize, loBinaryWriter)
			EncodeUint8(Item.MDVolumeType, loBinaryWriter)
			
		Next

        Return loMemoryStream.ToArray()
    End Function

    'Parse Message Bytes
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liOffset As Integer = 0

		' Header layout: bytes 0 to 7 hold two four-byte values, 8 and 9 one byte each, 10 to 13
		' the sequence number, 14 to 18 the five-byte decimal and 19 to 22 the volume, leaving the
		' count at 23.
		ClassKey = CInt(DecodeUint32(pbData, liOffset))
		liOffset += 4
		SecurityID = CInt(DecodeUint32(pbData, liOffset))
		liOffset += 4
		SecurityTradingStatus = CInt(pbData(liOffset))
		liOffset += 1
		PriceType = CInt(pbData(liOffset))
		liOffset += 1
		ApplSeqNum = CLng(DecodeUint32(pbData, liOffset))
		liOffset += 4
		PrevClosePx = DecodeDecimal(pbData, liOffset)
		liOffset += 5
		TradeVolume = CInt(DecodeUint32(pbData, liOffset))
		liOffset += 4
		
		Dim MDEntriesLen as Int32 = CInt(pbData(liOffset))
		liOffset += 1
		MDEntries = New List(of MDEntry)
		' Each entry spans 11 bytes (1 + 5 + 4 + 1), so a message with two entries is 23 + 1 + 22
		' = 46 bytes long.
		For MDEntriesLoop as Int32 = 0 To MDEntriesLen - 1
		
			Dim MDEntryType As String = System.Text.Encoding.ASCII.GetString(pbData, liOffset, 1)
			liOffset += 1
			Dim MDEntryPx As Decimal = DecodeDecimal(pbData, liOffset)
			liOffset += 5
			Dim MDEntrySize As Int32 = CInt(DecodeUint32(pbData, liOffset))
			liOffset += 4
			Dim MDVolumeType As Int32 = CInt(pbData(liOffset))
			liOffset += 1
			
			MDEntries.Add(New MDEntry(MDEntryType, MDEntryPx, MDEntrySize, MDVolumeType))
		Next
		
 	End Sub

    'Build Message XML
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New System.Xml.XmlDocument
        Dim loXmlNode As System.Xml.XmlNode

        loXmlNode = loXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

		Messages.XMLUtil.SaveAttribute(loXmlNode, "ClassKey", ClassKey)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "SecurityID", SecurityID)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "SecurityTradingStatus", SecurityTradingStatus)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "PriceType", PriceType)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "ApplSeqNum", ApplSeqNum)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "PrevClosePx", PrevClosePx)
		Messages.XMLUtil.SaveAttribute(loXmlNode, "TradeVolume", TradeVolume)
		
		For Each Item As MDEntry In MDEntries
		
            Dim loMDEntryNode As System.Xml.XmlNode = loXmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "MDEntry", "")
            loXmlNode.AppendChild(loMDEntryNode)
			
			Messages.XMLUtil.SaveAttribute(loMDEntryNode, "MDEntryType", Item.MDEntryType)
			' As in the index message, the price attribute is MDEntryPrice and the child elements
			' are plain MDEntry, not the L2 names used by the incremental refresh.
			Messages.XMLUtil.SaveAttribute(loMDEntryNode, "MDEntryPrice", Item.MDEntryPx)
			Messages.XMLUtil.SaveAttribute(loMDEntryNode, "MDEntrySize", Item.MDEntrySize)
			Messages.XMLUtil.SaveAttribute(loMDEntryNode, "MDVolumeType", Item.MDVolumeType)
            
		Next

        Return loXmlNode.OuterXml
    End Function

End Class
