' Defines the shared base for LMES-source messages: it hands type, category and a version to the
' Message base, keeps a sequence number, and offers shared helpers that read and write fixed-width
' binary fields through BinaryReader and BinaryWriter. Subclasses call these helpers field by
' field in BuildMessageBytes and then in the same order in ParseMessageBytes, so both methods must
' list the fields identically. Strings are fixed-width ASCII fields, space padded, or all zero
' bytes when empty. Nullable integers use MinValue as the marker for no value. Numbers follow
' BinaryWriter's little-endian layout.
#Region "Includes"

Imports System.IO

#End Region

<System.CLSCompliant(False)> _
Public Class MsgLMESource
    Inherits Message

#Region "Constants"
    ''' <summary>
    ''' Version this class supplies to the Message base in both constructors; the data constructor
    ''' passes it next to the version that came with the data.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1
#End Region


#Region "Member Variables"

    'property variable for SeqNum
    Private _SeqNum As UInt32
#End Region

#Region "Constructors"

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCategory As MessageCategory)
        MyBase.New(penMsgType, penCategory, mciMessageVersion)
        ' Zero means no sequence number: every XML builder in these subclasses writes the SeqNum
        ' attribute only when it is above zero.
        Me.SeqNum = 0
    End Sub

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piMessageVersion, mciMessageVersion, pbData, True, True)
        Me.SeqNum = 0
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Reads exactly piLength bytes, so the reader ends up past the whole field whatever its
    ''' content. No bytes, or a leading zero byte, gives "", which matches what WriteLMEString emits
    ''' for a null or empty value. Otherwise the bytes are decoded as ASCII and trimmed, removing
    ''' the space padding: "AB" written into a 5-byte field as "AB   " reads back as "AB".
    ''' </summary>
    Public Shared Function ReadLMEString(ByVal poRdr As BinaryReader, ByVal piLength As Integer) As String

        Dim values() As Byte
        values = poRdr.ReadBytes(piLength)

        If values.Length = 0 OrElse values(0) = 0 Then
            Return ""
        Else
            Return System.Text.Encoding.ASCII.GetString(values, 0, piLength).Trim()
        End If
    End Function

    ''' <summary>
    ''' Always emits a field piLength characters wide. Longer values are cut off and shorter ones
    ''' are space padded, so "ABCDEF" with length 4 writes "ABCD" and "AB" writes "AB  ". Null or
    ''' empty writes piLength zero bytes, so that ReadLMEString sees the leading zero and returns
    ''' "".
    ''' </summary>
    Public Shared Sub WriteLMEString(ByVal psValue As String, ByVal piLength As Integer, ByVal poWriter As BinaryWriter)

        If String.IsNullOrEmpty(psValue) Then

            For i As Integer = 0 To piLength - 1
                poWriter.Write(CByte(0))
            Next

        Else

            For i As Integer = 0 To piLength - 1

                If (i < psValue.Length) Then
                    ' Write(Char) encodes through the writer's encoding; each ASCII character
                    ' takes one byte, which keeps the field at piLength bytes.
                    poWriter.Write(psValue(i))
                Else
                    poWriter.Write(" "c)
                End If

            Next
        End If

    End Sub

    Public Shared Function ReadLMEByte(ByVal poRdr As BinaryReader) As Byte
        Return poRdr.ReadByte()
    End Function

    Public Shared Sub WriteLMEByte(ByVal piValue As Byte, ByVal poWriter As BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    <System.CLSCompliant(False)> _
    Public Shared Function ReadLMEUInt16(ByVal poRdr As BinaryReader) As UInt16
        Return poRdr.ReadUInt16()
    End Function

    Public Shared Sub WriteLMEUInt16(<System.CLSCompliant(False)> ByVal piValue As UInt16, ByVal poWriter As BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    <System.CLSCompliant(False)> _
    Public Shared Function ReadLMEUInt32(ByVal poRdr As BinaryReader) As UInt32
        Return poRdr.ReadUInt32()
    End Function

    Public Shared Sub WriteLMEUInt32(<System.CLSCompliant(False)> ByVal piValue As UInt32, ByVal poWriter As BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    <System.CLSCompliant(False)> _
    Public Shared Function ReadLMEUInt64(ByVal poRdr As BinaryReader) As UInt64
        Return poRdr.ReadUInt64()
    End Function

    Public Shared Sub WriteLMEUInt64(<System.CLSCompliant(False)> ByVal piValue As UInt64, ByVal poWriter As BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    Public Shared Function ReadLMEInt16(ByVal poRdr As BinaryReader) As Int16
        Return poRdr.ReadInt16()
    End Function

    Public Shared Sub WriteLMEInt16(ByVal piValue As Int16, ByVal poWriter As BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    Public Shared Function ReadLMEInt32(ByVal poRdr As BinaryReader) As Int32
        Return poRdr.ReadInt32()
    End Function

    Public Shared Sub WriteLMEInt32(ByVal piValue As Int32, ByVal poWriter As BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    ''' <summary>
    ''' Int32.MinValue on the wire is the no-value marker and comes back as Nothing; any other value
    ''' is returned as is.
    ''' </summary>
    Public Shared Function ReadLMEInt32N(ByVal poRdr As BinaryReader) As Int32?

        Dim val As Int32
        val = poRdr.ReadInt32()
        If val = Int32.MinValue Then
            Return Nothing
        Else
            Return val
        End If

    End Function

    ''' <summary>
    ''' Writes Nothing as Int32.MinValue, the marker that ReadLMEInt32N turns back into Nothing, so
    ''' the field is always 4 bytes.
    ''' </summary>
    Public Shared Sub WriteLMEInt32N(ByVal piValue As Int32?, ByVal poWriter As BinaryWriter)

        If Not piValue.HasValue Then
            poWriter.Write(Int32.MinValue)
        Else
            poWriter.Write(piValue.Value)
        End If

    End Sub

    Public Shared Function ReadLMEInt64(ByVal poRdr As BinaryReader) As Int64

        Return poRdr.ReadInt64()

    End Function

    Public Shared Sub WriteLMEInt64(ByVal piValue As Int64, ByVal poWriter As BinaryWriter)

        poWriter.Write(piValue)

    End Sub

    ''' <summary>
    ''' Same marker scheme as ReadLMEInt32N with Int64.MinValue: that value reads as Nothing.
    ''' </summary>
    Public Shared Function ReadLMEInt64N(ByVal poRdr As BinaryReader) As Int64?


        Dim val As Int64
        val = poRdr.ReadInt64()
        If val = Int64.MinValue Then
            Return Nothing
        Else
            Return val
        End If

    End Function

    ''' <summary>
    ''' Nothing goes out as Int64.MinValue, keeping the field at 8 bytes either way.
    ''' </summary>
    Public Shared Sub WriteLMEInt64N(ByVal piValue As Int64?, ByVal poWriter As BinaryWriter)

        If Not piValue.HasValue Then
            poWriter.Write(Int64.MinValue)
        Else
            poWriter.Write(piValue.Value)
        End If

    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Plain field-backed property; the payload writers shown never serialize it, and the XML
    ''' builders use it only when it is above zero.
    ''' </summary>
    Public Property SeqNum() As UInt32
        Get
            Return _SeqNum
        End Get

        Set(ByVal Value As UInt32)
            _SeqNum = Value
        End Set
    End Property

#End Region

End Class
