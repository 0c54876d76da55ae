' Carries a variable list of tagged fields, each made of a one-byte id, a two-byte length and a
' value, and converts that list to and from binary and XML. The body is a Short count followed by
' the fields. ParseField and EncodeField handle one entry each, and the outer methods handle the
' count and the loop. Parsing keeps only numeric fields whose id is 1 to 5 and skips other entries
' by their stated length. The XML lists every kept field under a single Fields element.
Imports System.Xml

Public Class MsgICEImpactSpecialFieldMessage
    Inherits MsgICEImpactMessageBase

    ''' <summary>
    ''' Holds one tagged entry. Value holds a boxed Byte, Short, Integer, Long or String, and the
    ''' runtime type of that value decides how EncodeField writes it.
    ''' </summary>
    Public Class Field
        Public FieldId As Byte
        ''' <summary>
        ''' For String values this is the width that gets written. For numeric values EncodeField
        ''' takes the length from the type instead and ignores this field.
        ''' </summary>
        Public ValueLength As Short
        Public Value As Object

        Public Sub New(piFieldId As Byte, piValueLength As Short, poFieldValue As Object)
            Me.FieldId = piFieldId
            Me.ValueLength = piValueLength
            Me.Value = poFieldValue
        End Sub
    End Class

    Public Fields As List(Of Field)

    Public Sub New()
        MyBase.New(MessageType.ICEImpactSpecialFieldMessage, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactSpecialFieldMessage, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        Fields = New List(Of Field)()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMem As New IO.MemoryStream
        Dim loWriter As New IO.BinaryWriter(loMem)

        ' The count is written as a Short, and CShort throws an OverflowException once the list
        ' holds more than 32767 entries.
        EncodeShortValue(CShort(Fields.Count), loWriter)

        For liFldCnt As Integer = 0 To Fields.Count - 1
            EncodeField(Fields(liFldCnt), loWriter)
        Next

        Return loMem.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim liFldCnt As Integer

        ' Resets Fields first, so parsing again replaces the earlier entries instead of adding to
        ' them.
        InitMessageData()

        Using loRdr As New IO.BinaryReader(New IO.MemoryStream(pbData))

            ' The count is read once, before the first field, because a For loop evaluates its
            ' upper bound only on entry. A count of zero or less reads no fields.
            For liFldCnt = 0 To ReadICEShortValue(loRdr) - 1
                Dim loNewField As Field = ParseField(loRdr)

                If (loNewField IsNot Nothing) Then
                    Fields.Add(loNewField)
                End If
            Next
        End Using
    End Sub

    Private Function ParseField(poRdr As IO.BinaryReader) As Field
        Dim lbyFieldID As Byte
        Dim lsValueLen As Short
        Dim loFldValue As Object

        ' The id and the length are read for every entry, even ones that will be dropped, so the
        ' reader stays aligned on the next entry.
        lbyFieldID = ReadICEByteValue(poRdr)
        lsValueLen = ReadICEShortValue(poRdr)

        loFldValue = Nothing
        Select Case lbyFieldID
            ' Only the lengths 1, 2, 4 and 8 map to a numeric type. For example, id 3 with length
            ' 4 yields an Integer, while id 3 with length 6 consumes six bytes and returns
            ' Nothing.
            Case 1, 2, 3, 4, 5
                Select Case lsValueLen
                    Case 1
                        loFldValue = ReadICEByteValue(poRdr)
                    Case 2
                        loFldValue = ReadICEShortValue(poRdr)
                    Case 4
                        loFldValue = ReadICEIntegerValue(poRdr)
                    Case 8
                        loFldValue = ReadICELongValue(poRdr)
                    Case Else
                        poRdr.ReadBytes(lsValueLen)
                End Select

                If (loFldValue IsNot Nothing) Then
                    Return New Field(lbyFieldID, lsValueLen, loFldValue)
                End If
            Case Else
                ' Entries with an unknown id are skipped by their stated length and discarded, so
                ' the caller's loop simply leaves them out.
                poRdr.ReadBytes(lsValueLen)
                Return Nothing
        End Select

        Return Nothing
    End Function

    Private Sub EncodeField(poField As Field, poWriter As IO.BinaryWriter)
        ' The length in the header comes from the runtime type, not from ValueLength. For example,
        ' an Integer value 500 in field 3 is written as id 3, then length 4, then the Integer.
        Dim loType As Type = poField.Value.GetType

        If (loType = GetType(Byte)) Then
            EncodeByteValue(poField.FieldId, poWriter)
            EncodeShortValue(1, poWriter)
            EncodeByteValue(CByte(poField.Value), poWriter)
        ElseIf (loType = GetType(Short)) Then
            EncodeByteValue(poField.FieldId, poWriter)
            EncodeShortValue(2, poWriter)
            EncodeShortValue(CShort(poField.Value), poWriter)
        ElseIf (loType = GetType(Integer)) Then
            EncodeByteValue(poField.FieldId, poWriter)
            EncodeShortValue(4, poWriter)
            EncodeIntegerValue(CInt(poField.Value), poWriter)
        ElseIf (loType = GetType(Long)) Then
            EncodeByteValue(poField.FieldId, poWriter)
            EncodeShortValue(8, poWriter)
            EncodeLongValue(CLng(poField.Value), poWriter)
        ElseIf (loType = GetType(String)) Then
            EncodeByteValue(poField.FieldId, poWriter)
            EncodeShortValue(poField.ValueLength, poWriter)
            ' For strings, ValueLength serves both as the length in the header and as the width
            ' passed to EncodeStringValue, so both come from the same number.
            EncodeStringValue(Message.IfNull(CStr(poField.Value), ""), poField.ValueLength, poWriter)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDoc As XmlDocument = New XmlDocument()
        Dim loBaseNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loXmlDoc.AppendChild(loBaseNode)

        Dim loFieldsNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, "Fields", "")
        loBaseNode.AppendChild(loFieldsNode)

        For Each loField As Field In Me.Fields
            Dim loFieldNode As XmlNode = loXmlDoc.CreateNode(XmlNodeType.Element, "Field", "")
            loFieldsNode.AppendChild(loFieldNode)

            XMLUtil.SaveAttribute(loFieldNode, "FieldId", loField.FieldId)
            ' The value is rendered through ToString, so the XML records the number but not its
            ' byte width.
            XMLUtil.SaveAttribute(loFieldNode, "Value", loField.Value.ToString())
        Next
        Return loBaseNode.OuterXml
    End Function
End Class
