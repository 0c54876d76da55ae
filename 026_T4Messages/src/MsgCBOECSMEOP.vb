''' <summary>
''' Holds six numeric fields, each behind a plain property, carried in a fixed 19-byte big-endian
''' payload built with the MsgCBOECSM helpers. The layout is ClassKey and SecurityID (four bytes
''' each), EOP (an exponent byte plus a four-byte mantissa), EOS (four bytes), then Type and
''' LegMarket (one byte each). ParseMessageBytes walks the same layout with an index advanced by
''' each field's width, so any change to a field's order or width must be made in both methods.
''' </summary>
Public Class MsgCBOECSMEOP : Inherits MsgCBOECSM
  Private Const mciMessageVersion As Short = 1

  Private _ClassKey As Int32
  Public Property ClassKey() As Int32
    Get
      Return _ClassKey
    End Get
    Set(pVal As Int32)
      _ClassKey = pVal
    End Set
  End Property
  Private _SecurityID As Int32
  Public Property SecurityID() As Int32
    Get
      Return _SecurityID
    End Get
    Set(pVal As Int32)
      _SecurityID = pVal
    End Set
  End Property
  Private _EOP As Decimal
  Public Property EOP() As Decimal
    Get
      Return _EOP
    End Get
    Set(pVal As Decimal)
      _EOP = pVal
    End Set
  End Property
  Private _EOS As Int32
  Public Property EOS() As Int32
    Get
      Return _EOS
    End Get
    Set(pVal As Int32)
      _EOS = pVal
    End Set
  End Property
  Private _Type As Int32
  Public Property Type() As Int32
    Get
      Return _Type
    End Get
    Set(pVal As Int32)
      _Type = pVal
    End Set
  End Property

  Private _LegMarket As Int32
  Public Property LegMarket() As Int32
    Get
      Return _LegMarket
    End Get
    Set(pVal As Int32)
      _LegMarket = pVal
    End Set
  End Property

  Public Sub New()
    MyBase.New(MessageType.CBOECSMEOP, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData As Byte())
    MyBase.New(MessageType.CBOECSMEOP, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
  End Sub

  Protected Overrides Sub InitMessageData()
    ClassKey = 0
    SecurityID = 0
    EOP = 0
    EOS = 0
    Type = 0
    LegMarket = 0
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemoryStream As New IO.MemoryStream()
    Dim loWriter As New IO.BinaryWriter(loMemoryStream)

    ' These go through the Integer overload of EncodeUint32, so a negative ClassKey, SecurityID or
    ' EOS throws OverflowException.
    EncodeUint32(ClassKey, loWriter)
    EncodeUint32(SecurityID, loWriter)
    ' EOP may be rounded here to fit the 32-bit mantissa, so a decoded EOP can differ from the
    ' value that was set.
    EncodeDecimal(EOP, loWriter)
    EncodeUint32(EOS, loWriter)
    ' Type and LegMarket must each be within 0 to 255.
    EncodeUint8(Type, loWriter)
    EncodeUint8(LegMarket, loWriter)
    Return loMemoryStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim idx As Integer = 0
    ' A decoded value above Int32.MaxValue makes Convert.ToInt32 throw OverflowException.
    ClassKey = Convert.ToInt32(DecodeUint32(pbData, idx))
    idx += 4
    SecurityID = Convert.ToInt32(DecodeUint32(pbData, idx))
    idx += 4
    EOP = DecodeDecimal(pbData, idx)
    ' Five bytes: the exponent byte plus the four-byte mantissa.
    idx += 5
    EOS = Convert.ToInt32(DecodeUint32(pbData, idx))
    idx += 4
    Type = Convert.ToInt32(pbData(idx))
    idx += 1
    LegMarket = Convert.ToInt32(pbData(idx))
    ' idx ends at 19; bytes past that are ignored, and a shorter payload throws
    ' IndexOutOfRangeException.
    idx += 1
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim lXMLdoc = New Xml.XmlDocument
    Dim lXMLNode As Xml.XmlNode
    lXMLNode = lXMLdoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    lXMLdoc.AppendChild(lXMLNode)

    XMLUtil.SaveAttribute(lXMLNode, "ClassKey", ClassKey)
    XMLUtil.SaveAttribute(lXMLNode, "SecurityID", SecurityID)
    XMLUtil.SaveAttribute(lXMLNode, "EOP", EOP)
    XMLUtil.SaveAttribute(lXMLNode, "EOS", EOS)
    XMLUtil.SaveAttribute(lXMLNode, "Type", Type)
    XMLUtil.SaveAttribute(lXMLNode, "LegMarket", LegMarket)

    Return lXMLNode.OuterXml
  End Function
End Class
