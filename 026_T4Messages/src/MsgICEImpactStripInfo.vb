' Describes a strip, with its type, begin and end dates and name, and converts it between a binary
' body and XML. The body comes in two lengths: a shorter one that ends after StripName and carries
' only the Short id, and a longer one that adds an Integer StripID at the end. BuildMessageBytes
' always writes the longer form, with the Short id in the OldStripID slot. ParseMessageBytes
' accepts either length and fills StripID in both cases.
Imports System.Xml

Public Class MsgICEImpactStripInfo
    Inherits MsgICEImpactMessageBase

    ''' <summary>
    ''' The Short id from the leading slot of the body. It is still written first, so both lengths
    ''' of the body start the same way.
    ''' </summary>
    Public OldStripID As Short
    Public StripType As String
    Public BeginYear As Short
    Public BeginMonth As Short
    Public BeginDay As Short
    Public EndYear As Short
    Public EndMonth As Short
    Public EndDay As Short
    Public StripName As String
    Public StripID As Integer 'ice replacing the strip ID from short to int

    Public Sub New()
        MyBase.New(MessageType.ICEImpactStripInfo, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactStripInfo, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        Me.StripType = String.Empty
        Me.StripName = String.Empty

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMem)

        EncodeShortValue(Me.OldStripID, loWriter)
        ' StripType and StripName are fixed-width strings of 20 and 50; the six date parts between
        ' them are Shorts.
        EncodeStringValue(Me.StripType, 20, loWriter)

        EncodeShortValue(Me.BeginYear, loWriter)
        EncodeShortValue(Me.BeginMonth, loWriter)
        EncodeShortValue(Me.BeginDay, loWriter)
        EncodeShortValue(Me.EndYear, loWriter)
        EncodeShortValue(Me.EndMonth, loWriter)
        EncodeShortValue(Me.EndDay, loWriter)
        EncodeStringValue(Me.StripName, 50, loWriter)

        ' The Integer StripID comes after every older field, which is what lets a parser read an
        ' older, shorter body simply by stopping before it.
        EncodeIntegerValue(Me.StripID, loWriter)

        Return loMem.ToArray()
    End Function
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        InitMessageData()

        Using loRdr As IO.BinaryReader = New IO.BinaryReader(New IO.MemoryStream(pbData))
            Me.OldStripID = ReadICEShortValue(loRdr)
            ' StripID starts as a copy of the Short id, so a short body without the Integer id
            ' still yields a usable StripID.
            Me.StripID = Me.OldStripID
            Me.StripType = ReadICEStringValue(loRdr, 20)
            Me.BeginYear = ReadICEShortValue(loRdr)
            Me.BeginMonth = ReadICEShortValue(loRdr)
            Me.BeginDay = ReadICEShortValue(loRdr)
            Me.EndYear = ReadICEShortValue(loRdr)
            Me.EndMonth = ReadICEShortValue(loRdr)
            Me.EndDay = ReadICEShortValue(loRdr)
            Me.StripName = ReadICEStringValue(loRdr, 50)
            ' Ice extended the length - we need to check here to determine if this is the new or old version
            If (pbData.Length >= 88) Then
                Me.StripID = ReadICEIntegerValue(loRdr)
            End If
        End Using
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDoc As XmlDocument = New XmlDocument()
        Dim loBaseNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXmlDoc.AppendChild(loBaseNode)

        XMLUtil.SaveAttribute(loBaseNode, "OldStripID", Me.OldStripID)
        XMLUtil.SaveAttribute(loBaseNode, "StripType", Me.StripType)
        XMLUtil.SaveAttribute(loBaseNode, "BeginYear", Me.BeginYear)
        XMLUtil.SaveAttribute(loBaseNode, "BeginMonth", Me.BeginMonth)
        XMLUtil.SaveAttribute(loBaseNode, "BeginDay", Me.BeginDay)
        XMLUtil.SaveAttribute(loBaseNode, "EndYear", Me.EndYear)
        XMLUtil.SaveAttribute(loBaseNode, "EndMonth", Me.EndMonth)
        XMLUtil.SaveAttribute(loBaseNode, "EndDay", Me.EndDay)
        XMLUtil.SaveAttribute(loBaseNode, "StripName", Me.StripName)
        XMLUtil.SaveAttribute(loBaseNode, "StripID", Me.StripID)

        Return loBaseNode.OuterXml
    End Function
End Class
