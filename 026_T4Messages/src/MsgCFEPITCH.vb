' Base for PITCH messages. It fixes the class's message version at 1 for both the composing and
' the data-bearing constructor, and forwards category and data to Message. Its shared helpers let
' subclasses read and write fields through a BinaryReader or BinaryWriter, which handle multi-byte
' integers in little-endian order. Subclasses call the helpers in a fixed sequence so that reads
' mirror writes.
Imports System.IO

<System.CLSCompliant(False)> _
Public MustInherit Class MsgCFEPITCH
    Inherits Message

    Const mciMessageVersion As Short = 1

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCategory As MessageCategory)
        MyBase.New(penMsgType, penCategory, mciMessageVersion)
    End Sub

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    ''' Reads exactly piLength bytes as ASCII and trims surrounding whitespace, so padding added by
    ''' WritePITCHString is removed. If the stream holds fewer bytes, ReadBytes returns a shorter
    ''' array and GetString throws because piLength runs past its end.
    ''' </summary>
    Public Shared Function ReadPITCHString(ByVal poRdr As System.IO.BinaryReader, ByVal piLength As Integer) As String
        Dim bytes() As Byte = poRdr.ReadBytes(piLength)
        Return System.Text.Encoding.ASCII.GetString(bytes, 0, piLength).Trim
    End Function

    ''' <summary>
    ''' Forces the text to exactly piLength characters: "ABC" with length 6 becomes "ABC" plus three
    ''' spaces, and "ABCDEFGH" becomes "ABCDEF". A Nothing value throws at the length check.
    ''' </summary>
    Public Shared Sub WritePITCHString(ByVal psValue As String, ByVal piLength As Integer, ByVal poWriter As IO.BinaryWriter)
        If piLength > psValue.Length Then psValue = psValue.PadRight(piLength)
        psValue = psValue.Substring(0, piLength)

        For i As Integer = 0 To psValue.Length - 1
            ' Write(Char) uses the writer's encoding, UTF-8 unless set otherwise, so each ASCII
            ' character is one byte while other characters take more.
            poWriter.Write(psValue(i))
        Next
    End Sub

    Public Shared Function ReadPITCHByte(ByVal poRdr As System.IO.BinaryReader) As Byte
        Return poRdr.ReadByte
    End Function

    Public Shared Sub WritePITCHByte(ByVal piValue As Byte, ByVal poWriter As IO.BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    <System.CLSCompliant(False)> _
    Public Shared Function ReadPITCHUInt16(ByVal poRdr As System.IO.BinaryReader) As UInt16
        Return poRdr.ReadUInt16
    End Function

    Public Shared Sub WritePITCHUInt16(<System.CLSCompliant(False)> ByVal piValue As UInt16, ByVal poWriter As IO.BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    <System.CLSCompliant(False)> _
    Public Shared Function ReadPITCHUInt32(ByVal poRdr As System.IO.BinaryReader) As UInt32
        Return poRdr.ReadUInt32
    End Function

    Public Shared Sub WritePITCHUInt32(<System.CLSCompliant(False)> ByVal piValue As UInt32, ByVal poWriter As IO.BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    <System.CLSCompliant(False)> _
    Public Shared Function ReadPITCHUInt64(ByVal poRdr As System.IO.BinaryReader) As UInt64
        Return poRdr.ReadUInt64
    End Function

    Public Shared Sub WritePITCHUInt64(<System.CLSCompliant(False)> ByVal piValue As UInt64, ByVal poWriter As IO.BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    Public Shared Function ReadPITCHInt16(ByVal poRdr As System.IO.BinaryReader) As Int16
        Return poRdr.ReadInt16
    End Function

    Public Shared Sub WritePITCHInt16(ByVal piValue As Int16, ByVal poWriter As IO.BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    Public Shared Function ReadPITCHInt32(ByVal poRdr As System.IO.BinaryReader) As Int32
        Return poRdr.ReadInt32
    End Function

    Public Shared Sub WritePITCHInt32(ByVal piValue As Int32, ByVal poWriter As IO.BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    Public Shared Function ReadPITCHInt64(ByVal poRdr As System.IO.BinaryReader) As Int64
        Return poRdr.ReadInt64
    End Function

    Public Shared Sub WritePITCHInt64(ByVal piValue As Int64, ByVal poWriter As IO.BinaryWriter)
        poWriter.Write(piValue)
    End Sub

End Class
