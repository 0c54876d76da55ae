' Holds the fields of a security definition, optionally with a list of legs, and converts them to
' and from a compact byte layout and to XML. BuildMessageBytes writes the fields in a fixed
' positional order, and ParseMessageBytes walks a byte array in that same order with a single
' cursor, so the two must change together. BuildMessageXML renders the same data as one element
' with a Leg child per leg. InitMessageData gives every field an empty value and Legs a new list,
' so the build methods can run on a freshly created message.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgCBOECSMSecurityDefinition
    Inherits MsgCBOECSM

#Region "Constants"
    ''' <summary>
    ''' Version number handed to the base class by both constructors; the parsing constructor passes
    ''' it alongside the version received with the bytes.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1
#End Region

#Region "Message Data"
    Private _SecurityType As String
    Private _SecurityExchange As String
    Private _Symbol As String
    Private _TargetLocationID As String
    Private _ClassKey As Integer
    Private _SecurityID As Integer
    Private _MaturityDate As Long
    Private _PriceType As Integer
    Private _StrikePrice As Decimal
    Private _PutOrCall As Integer
    Private _MinimumStrikePriceFraction As Decimal
    Private _MaxStrikePrice As Decimal
    Private _PremiumBreakPoint As Decimal
    Private _MinimumAbovePremiumFraction As Decimal
    Private _MinimumBelowPremiumFraction As Decimal
    Private _ExerciseStyle As Integer
    Private _CurrencyCode As String
    Private _UnderlyingSymbol As String
    Private _UnderlyingType As String
    Private _ContractSize As Integer
    ''' <summary>
    ''' A public field rather than a property. InitMessageData and ParseMessageBytes each replace it
    ''' with a new list, and both build methods read it, so setting it to Nothing makes them throw
    ''' NullReferenceException.
    ''' </summary>
    Public Legs As List(Of Leg)
#End Region


#Region "Properties"

    Public Property SecurityType() As String
        Get
            Return _SecurityType
        End Get
        Set(ByVal asData As String)
            _SecurityType = asData
        End Set
    End Property

    Public Property SecurityExchange() As String
        Get
            Return _SecurityExchange
        End Get
        Set(ByVal asData As String)
            _SecurityExchange = asData
        End Set
    End Property

    Public Property Symbol() As String
        Get
            Return _Symbol
        End Get
        Set(ByVal asData As String)
            _Symbol = asData
        End Set
    End Property

    Public Property TargetLocationID() As String
        Get
            Return _TargetLocationID
        End Get
        Set(ByVal asData As String)
            _TargetLocationID = asData
        End Set
    End Property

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

    Public Property MaturityDate() As Long
        Get
            Return _MaturityDate
        End Get
        Set(ByVal adData As Long)
            _MaturityDate = adData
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

    Public Property StrikePrice() As Decimal
        Get
            Return _StrikePrice
        End Get
        Set(ByVal adData As Decimal)
            _StrikePrice = adData
        End Set
    End Property

    Public Property PutOrCall() As Integer
        Get
            Return _PutOrCall
        End Get
        Set(ByVal aiData As Integer)
            _PutOrCall = aiData
        End Set
    End Property

    Public Property MinimumStrikePriceFraction() As Decimal
        Get
            Return _MinimumStrikePriceFraction
        End Get
        Set(ByVal adData As Decimal)
            _MinimumStrikePriceFraction = adData
        End Set
    End Property

    Public Property MaxStrikePrice() As Decimal
        Get
            Return _MaxStrikePrice
        End Get
        Set(ByVal adData As Decimal)
            _MaxStrikePrice = adData
        End Set
    End Property

    Public Property PremiumBreakPoint() As Decimal
        Get
            Return _PremiumBreakPoint
        End Get
        Set(ByVal adData As Decimal)
            _PremiumBreakPoint = adData
        End Set
    End Property

    Public Property MinimumAbovePremiumFraction() As Decimal
        Get
            Return _MinimumAbovePremiumFraction
        End Get
        Set(ByVal adData As Decimal)
            _MinimumAbovePremiumFraction = adData
        End Set
    End Property

    Public Property MinimumBelowPremiumFraction() As Decimal
        Get
            Return _MinimumBelowPremiumFraction
        End Get
        Set(ByVal adData As Decimal)
            _MinimumBelowPremiumFraction = adData
        End Set
    End Property

    Public Property ExerciseStyle() As Integer
        Get
            Return _ExerciseStyle
        End Get
        Set(ByVal aiData As Integer)
            _ExerciseStyle = aiData
        End Set
    End Property

    Public Property CurrencyCode() As String
        Get
            Return _CurrencyCode
        End Get
        Set(ByVal asData As String)
            _CurrencyCode = asData
        End Set
    End Property

    Public Property UnderlyingSymbol() As String
        Get
            Return _UnderlyingSymbol
        End Get
        Set(ByVal asData As String)
            _UnderlyingSymbol = asData
        End Set
    End Property

    Public Property UnderlyingType() As String
        Get
            Return _UnderlyingType
        End Get
        Set(ByVal asData As String)
            _UnderlyingType = asData
        End Set
    End Property

    Public Property ContractSize() As Integer
        Get
            Return _ContractSize
        End Get
        Set(ByVal aiData As Integer)
            _ContractSize = aiData
        End Set
    End Property

#End Region

    ' Default constructor
    Public Sub New()
        MyBase.New(MessageType.CBOECSMSecurityDefinition, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ' Parsing constructor
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMSecurityDefinition, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#Region "Abstract Method Implementation"
    ''' <summary>
    ''' Strings become empty, numbers zero and Legs a fresh empty list, so Legs is never Nothing
    ''' when the build methods iterate it.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        SecurityType = ""
        SecurityExchange = ""
        Symbol = ""
        TargetLocationID = ""
        ClassKey = 0
        SecurityID = 0
        MaturityDate = 0
        PriceType = 0
        StrikePrice = 0
        PutOrCall = 0
        MinimumStrikePriceFraction = 0
        MaxStrikePrice = 0
        PremiumBreakPoint = 0
        MinimumAbovePremiumFraction = 0
        MinimumBelowPremiumFraction = 0
        ExerciseStyle = 0
        CurrencyCode = ""
        UnderlyingSymbol = ""
        UnderlyingType = ""
        ContractSize = 0
        Legs = New List(Of Leg)
    End Sub

    ''' <summary>
    ''' The layout has no tags: fields are identified only by position, so reordering, adding or
    ''' removing a line here needs the same change in ParseMessageBytes. The stream is returned as
    ''' an array at the end.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lmMemoryStream As New MemoryStream
        Dim lmWriter As New BinaryWriter(lmMemoryStream)

        ' ParseMessageBytes reads these strings as one length byte followed by that many ASCII
        ' bytes, so a SecurityType of "OPT" occupies 4 bytes.
        EncodeString(SecurityType, lmWriter)
        ' ParseMessageBytes reads this field as exactly one byte with no length prefix, so what
        ' EncodeSBString writes here must be a single byte.
        EncodeSBString(SecurityExchange, lmWriter)
        EncodeString(Symbol, lmWriter)
        EncodeString(TargetLocationID, lmWriter)
        EncodeUint32(ClassKey, lmWriter)
        EncodeUint32(SecurityID, lmWriter)
        ' Eight bytes. The parser turns them back into a Long with Convert.ToInt64, which throws
        ' OverflowException for a decoded value above Long.MaxValue.
        EncodeUInt64(MaturityDate, lmWriter)
        EncodeUint8(Me.PriceType, lmWriter)
        ' ParseMessageBytes advances 5 bytes after every decimal, so each EncodeDecimal call must
        ' produce exactly 5 bytes.
        EncodeDecimal(StrikePrice, lmWriter)
        EncodeUint8(PutOrCall, lmWriter)
        EncodeDecimal(MinimumStrikePriceFraction, lmWriter)
        EncodeDecimal(MaxStrikePrice, lmWriter)
        EncodeDecimal(PremiumBreakPoint, lmWriter)
        EncodeDecimal(MinimumAbovePremiumFraction, lmWriter)
        EncodeDecimal(MinimumBelowPremiumFraction, lmWriter)
        EncodeUint8(ExerciseStyle, lmWriter)
        EncodeString(CurrencyCode, lmWriter)
        EncodeString(UnderlyingSymbol, lmWriter)
        EncodeString(UnderlyingType, lmWriter)
        EncodeUint32(ContractSize, lmWriter)
        ' The parser reads the leg count as a single byte, so at most 255 legs can be read back.
        ' Each leg then takes 9 bytes: 4 for the ratio, 4 for the security id and 1 for the side.
        EncodeUint8(Legs.Count, lmWriter)
        For Each lmLeg As Leg In Legs
            EncodeUint32(lmLeg.LegRatioQty, lmWriter)
            EncodeUint32(lmLeg.LegSecurityID, lmWriter)
            EncodeSBString(lmLeg.LegSide, lmWriter)
        Next

        Return lmMemoryStream.ToArray
    End Function

    ''' <summary>
    ''' Each field is read at the offset where the previous one ended, tracked by liPtr. The
    ''' fixed-width parts total 55 bytes, and each of the six length-prefixed strings adds a length
    ''' byte plus its text. So a message with all strings empty and no legs is 61 bytes, and each
    ''' leg adds 9. Truncated input throws from array indexing or GetString instead of yielding a
    ''' partial message.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liPtr As Integer = 0

        ' The byte at liPtr is the text length and the text starts one past it. The next line
        ' skips both, so a length of 3 moves liPtr on by 4.
        SecurityType = ASCIIEncoding.ASCII.GetString(pbData, liPtr + 1, pbData(liPtr))
        liPtr += pbData(liPtr) + 1
        ' A fixed one-byte field with no length prefix, unlike the strings around it.
        SecurityExchange = ASCIIEncoding.ASCII.GetString(pbData, liPtr, 1)
        liPtr += 1
        Symbol = ASCIIEncoding.ASCII.GetString(pbData, liPtr + 1, pbData(liPtr))
        liPtr += pbData(liPtr) + 1
        TargetLocationID = ASCIIEncoding.ASCII.GetString(pbData, liPtr + 1, pbData(liPtr))
        liPtr += pbData(liPtr) + 1
        ' Convert.ToInt32 throws OverflowException when the decoded value does not fit in an
        ' Integer, rather than wrapping to a negative number.
        ClassKey = Convert.ToInt32(DecodeUint32(pbData, liPtr))
        liPtr += 4
        SecurityID = Convert.ToInt32(DecodeUint32(pbData, liPtr))
        liPtr += 4
        MaturityDate = Convert.ToInt64(DecodeUint64(pbData, liPtr))
        liPtr += 8
        PriceType = pbData(liPtr)
        liPtr += 1
        StrikePrice = DecodeDecimal(pbData, liPtr)
        ' Decimals take 5 bytes each in this layout.
        liPtr += 5
        PutOrCall = pbData(liPtr)
        liPtr += 1
        MinimumStrikePriceFraction = DecodeDecimal(pbData, liPtr)
        liPtr += 5
        MaxStrikePrice = DecodeDecimal(pbData, liPtr)
        liPtr += 5
        PremiumBreakPoint = DecodeDecimal(pbData, liPtr)
        liPtr += 5
        MinimumAbovePremiumFraction = DecodeDecimal(pbData, liPtr)
        liPtr += 5
        MinimumBelowPremiumFraction = DecodeDecimal(pbData, liPtr)
        liPtr += 5
        ExerciseStyle = pbData(liPtr)
        liPtr += 1
        CurrencyCode = ASCIIEncoding.ASCII.GetString(pbData, liPtr + 1, pbData(liPtr))
        liPtr += pbData(liPtr) + 1
        UnderlyingSymbol = ASCIIEncoding.ASCII.GetString(pbData, liPtr + 1, pbData(liPtr))
        liPtr += pbData(liPtr) + 1
        UnderlyingType = ASCIIEncoding.ASCII.GetString(pbData, liPtr + 1, pbData(liPtr))
        liPtr += pbData(liPtr) + 1
        ContractSize = Convert.ToInt32(DecodeUint32(pbData, liPtr))
        liPtr += 4
        ' A single byte, so 0 to 255 legs; a zero leaves Legs empty.
        Dim liNumLegs As Integer = pbData(liPtr)
        liPtr += 1
        ' A new list, so parsing never appends to legs already held by this object.
        Legs = New List(Of Leg)
        For liIndex As Integer = 0 To liNumLegs - 1
            Dim lLegRatioQty As Integer = Convert.ToInt32(DecodeUint32(pbData, liPtr))
            liPtr += 4
            Dim lLegSecurityID As Integer = Convert.ToInt32(DecodeUint32(pbData, liPtr))
            liPtr += 4
            ' The side is one byte with no length prefix, matching the 9-byte leg size.
            Dim lLegSide As String = ASCIIEncoding.ASCII.GetString(pbData, liPtr, 1)
            liPtr += 1
            Legs.Add(New Leg(lLegRatioQty, lLegSecurityID, lLegSide))
        Next

    End Sub

    ''' <summary>
    ''' The XmlDocument only serves to create nodes. The returned string is the root element's
    ''' OuterXml, named after MessageType, with one attribute per scalar field.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim lmDoc As New XmlDocument
        Dim lmNode As XmlNode = lmDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lmDoc.AppendChild(lmNode)

        XMLUtil.SaveAttribute(lmNode, "SecurityType", SecurityType)
        XMLUtil.SaveAttribute(lmNode, "SecurityExchange", SecurityExchange)
        XMLUtil.SaveAttribute(lmNode, "Symbol", Symbol)
        XMLUtil.SaveAttribute(lmNode, "TargetLocationID", TargetLocationID)
        XMLUtil.SaveAttribute(lmNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(lmNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(lmNode, "MaturityDate", MaturityDate)
        XMLUtil.SaveAttribute(lmNode, "PriceType", Me.PriceType)
        XMLUtil.SaveAttribute(lmNode, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(lmNode, "PutOrCall", PutOrCall)
        XMLUtil.SaveAttribute(lmNode, "MinimumStrikePriceFraction", MinimumStrikePriceFraction)
        XMLUtil.SaveAttribute(lmNode, "MaxStrikePrice", MaxStrikePrice)
        XMLUtil.SaveAttribute(lmNode, "PremiumBreakPoint", PremiumBreakPoint)
        ' These two attribute names leave out "Fraction", so anything reading this XML must use
        ' the names as written here.
        XMLUtil.SaveAttribute(lmNode, "MinimumAbovePremium", MinimumAbovePremiumFraction)
        XMLUtil.SaveAttribute(lmNode, "MinimumBelowPremium", MinimumBelowPremiumFraction)
        XMLUtil.SaveAttribute(lmNode, "ExerciseStyle", ExerciseStyle)
        XMLUtil.SaveAttribute(lmNode, "CurrencyCode", CurrencyCode)
        XMLUtil.SaveAttribute(lmNode, "UnderlyingSymbol", UnderlyingSymbol)
        XMLUtil.SaveAttribute(lmNode, "UnderlyingType", UnderlyingType)
        XMLUtil.SaveAttribute(lmNode, "ContractSize", ContractSize)

        ' Leg elements follow in list order; an empty list yields an element with attributes only.
        For Each lmLeg As Leg In Legs
            Dim lmLegNode As XmlNode = lmDoc.CreateNode(XmlNodeType.Element, "Leg", "")
            lmNode.AppendChild(lmLegNode)
            XMLUtil.SaveAttribute(lmLegNode, "LegRatioQty", lmLeg.LegRatioQty)
            XMLUtil.SaveAttribute(lmLegNode, "LegSecurityID", lmLeg.LegSecurityID)
            XMLUtil.SaveAttribute(lmLegNode, "LegSide", lmLeg.LegSide)
        Next

        Return lmNode.OuterXml
    End Function

#Region "Leg Class"
    ''' <summary>
    ''' Holds one leg's values; the constructor takes them in the order they are encoded.
    ''' </summary>
    Public Class Leg
        Public Property LegRatioQty As Integer
        Public Property LegSecurityID As Integer
        Public Property LegSide As String

        Public Sub New(piLegRatioQty As Integer, piLegSecurityID As Integer, psLegSide As String)
            LegRatioQty = piLegRatioQty
            LegSecurityID = piLegSecurityID
            LegSide = psLegSide
        End Sub
    End Class
#End Region

#End Region
End Class
