' Carries a settlement record for one security: class key, security id, price type and a list of
' entries, each pairing a one-character type with a price. BuildMessageBytes and ParseMessageBytes
' share a positional layout of 10 header bytes followed by 6 bytes per entry. BuildMessageXML
' renders the same data as one element with an MDEntry child per entry.
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml

Public Class MsgCBOECSMSettlement
    Inherits MsgCBOECSM

#Region "Constants"
    Private Const mciMessageVersion As Short = 1
#End Region

#Region "Message Data"
    Private _ClassKey As Integer
    Private _SecurityID As Integer
    Private _PriceType As Integer
    ''' <summary>
    ''' A public field rather than a property. The init and parse methods replace it with a new
    ''' list, and both build methods iterate it, so it must not be Nothing.
    ''' </summary>
    Public MDEntries As List(Of MDEntry)
#End Region


#Region "Properties"

    Public Property ClassKey() As Integer
        Get
            Return _ClassKey
        End Get
        Set(ByVal aiData As Integer)
            _ClassKey = aiData
        End Set
    End Property

    Public Property SecurityID() As Integer
        Get
            Return _SecurityID
        End Get
        Set(ByVal aiData As Integer)
            _SecurityID = aiData
        End Set
    End Property

    Public Property PriceType() As Integer
        Get
            Return _PriceType
        End Get
        Set(ByVal aiData As Integer)
            _PriceType = aiData
        End Set
    End Property

#End Region

    ' Default constructor
    Public Sub New()
        MyBase.New(MessageType.CBOECSMSettlement, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ' Parsing constructor
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMSettlement, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#Region "Abstract Method Implementation"
    ''' <summary>
    ''' Sets the scalars to zero and MDEntries to an empty list, so the build methods always have a
    ''' list to iterate.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        PriceType = 0
        MDEntries = New List(Of MDEntry)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmMemoryStream As New MemoryStream
        Dim lmWriter As New BinaryWriter(lmMemoryStream)

        EncodeUint32(ClassKey, lmWriter)
        EncodeUint32(SecurityID, lmWriter)
        EncodeUint8(Me.PriceType, lmWriter)
        ' The parser reads the count as a single byte, so at most 255 entries come back. Each
        ' entry is then a one-byte type and a 5-byte decimal.
        EncodeUint8(MDEntries.Count, lmWriter)
        For Each lmEntry As MDEntry In MDEntries
            EncodeSBString(lmEntry.MDEntryType, lmWriter)
            EncodeDecimal(lmEntry.MDEntryPx, lmWriter)
        Next

        Return lmMemoryStream.ToArray
    End Function

    ''' <summary>
    ''' Reads the layout written by BuildMessageBytes: 4-byte class key, 4-byte security id, 1-byte
    ''' price type, 1-byte count, then 6 bytes per entry. Two entries therefore make 10 + 12 = 22
    ''' bytes. Truncated input throws from indexing or GetString.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liPtr As Integer = 0

        ' Convert.ToInt32 throws OverflowException if the decoded value exceeds Integer.MaxValue.
        ClassKey = Convert.ToInt32(DecodeUint32(pbData, liPtr))
        liPtr += 4
        SecurityID = Convert.ToInt32(DecodeUint32(pbData, liPtr))
        liPtr += 4
        PriceType = pbData(liPtr)
        liPtr += 1

        Dim liNumEntries As Integer = pbData(liPtr)
        liPtr += 1
        ' A new list, so parsing never appends to entries already held.
        MDEntries = New List(Of MDEntry)
        For liIndex As Integer = 0 To liNumEntries - 1
            Dim lsMDEntryType As String = ASCIIEncoding.ASCII.GetString(pbData, liPtr, 1)
            liPtr += 1
            Dim ldMDEntryPrice As Decimal = DecodeDecimal(pbData, liPtr)
            liPtr += 5
            MDEntries.Add(New MDEntry(lsMDEntryType, ldMDEntryPrice))
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim lmDoc As New XmlDocument
        Dim lmNode As XmlNode = lmDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lmDoc.AppendChild(lmNode)

        XMLUtil.SaveAttribute(lmNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(lmNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(lmNode, "PriceType", Me.PriceType)

        For Each lmEntry As MDEntry In MDEntries
            Dim lmEntryNode As XmlNode = lmDoc.CreateNode(XmlNodeType.Element, "MDEntry", "")
            lmNode.AppendChild(lmEntryNode)
            XMLUtil.SaveAttribute(lmEntryNode, "MDEntryType", lmEntry.MDEntryType)
            ' The attribute is named MDEntryPrice while the property is MDEntryPx; readers of the
            ' XML must use this name.
            XMLUtil.SaveAttribute(lmEntryNode, "MDEntryPrice", lmEntry.MDEntryPx)
        Next

        Return lmNode.OuterXml
    End Function

#Region "MDEntry Class"
    ''' <summary>
    ''' Holds one entry's type and price; the constructor takes them in wire order.
    ''' </summary>
    Public Class MDEntry
        Private _MDEntryType As String
        Private _MDEntryPx As Decimal
        Public Property MDEntryType() As String
            Get
                Return _MDEntryType
            End Get
            Set(ByVal asData As String)
                _MDEntryType = asData
            End Set
        End Property
        Public Property MDEntryPx() As Decimal
            Get
                Return _MDEntryPx
            End Get
            Set(ByVal adData As Decimal)
                _MDEntryPx = adData
            End Set
        End Property

        Public Sub New(ByVal psMDEntryType As String, ByVal pdMDEntryPx As Decimal)
            MDEntryType = psMDEntryType
            MDEntryPx = pdMDEntryPx
        End Sub
    End Class
#End Region

#End Region
End Class
