' Supplies the shared marshalling helpers for ICE Impact messages. Numbers are written and read in
' network (big-endian) order, strings are fixed-width ASCII fields padded with zero bytes,
' booleans are a single Y or N character, and dates are three 16-bit parts. Subclasses encode by
' calling the Encode methods on a BinaryWriter over a MemoryStream. They decode either with Decode
' methods at fixed offsets in a byte array or with ReadICE methods that advance a BinaryReader.
' The TryRead variants check how many bytes remain before reading, so optional trailing fields can
' fall back to a default instead of failing.
Imports System.IO
Imports System.Net

''' <summary>
''' Base class with some convenience methods to
''' hande message 'marshalling',
''' </summary>
''' <remarks></remarks>
Public MustInherit Class MsgICEImpactMessageBase
    Inherits Message

    ''' <summary>
    ''' This version number is what the constructor without raw data passes to Message.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1

    Public SpecialFields As MsgICEImpactSpecialFieldMessage = Nothing

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory, MsgICEImpactMessageBase.mciMessageVersion)
    End Sub

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(penMsgType, penCatagory, piMessageVersion, piMessageVersion, pbData, True, True)
    End Sub

    Protected Overridable Sub BaseInitMessageData()

    End Sub

    ''' <summary>
    ''' Writes one character through the writer's encoding. Y and N are ASCII, so with the default
    ''' encoding of BinaryWriter this is one byte, which DecodeBooleanValue reads back.
    ''' </summary>
    Protected Sub EncodeBooleanValue(ByVal pbValue As Boolean, ByVal poWriter As BinaryWriter)
        If pbValue Then
            poWriter.Write("Y"c)
        Else
            poWriter.Write("N"c)
        End If
    End Sub

    ''' <summary>
    ''' Always writes exactly piLength characters: a longer value is cut and a shorter one is padded
    ''' with NUL. For example, "B" with length 3 becomes B,0,0, and "ABCD" with length 2 becomes AB.
    ''' Under the default UTF-8 encoding of BinaryWriter, a non-ASCII character takes more than one
    ''' byte and shifts every later field.
    ''' </summary>
    Public Shared Sub EncodeStringValue(ByVal psValue As String, ByVal piLength As Integer, ByVal poWriter As BinaryWriter)
        psValue = Message.IfNull(psValue, "")
        For liX As Integer = 0 To piLength - 1
            If liX < psValue.Length Then
                poWriter.Write(psValue(liX))
            Else
                poWriter.Write(ControlChars.NullChar)
            End If
        Next
    End Sub

    Public Shared Sub EncodeByteValue(ByVal piValue As Byte, ByVal poWriter As BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    ''' <summary>
    ''' On a little-endian host, HostToNetworkOrder swaps the bytes before BinaryWriter writes them,
    ''' so the most significant byte comes first: 258 is written as 01 02.
    ''' </summary>
    Public Shared Sub EncodeShortValue(ByVal piValue As Int16, ByVal poWriter As BinaryWriter)
        If BitConverter.IsLittleEndian Then
            poWriter.Write(System.Net.IPAddress.HostToNetworkOrder(piValue))
        Else
            poWriter.Write(piValue)
        End If
    End Sub

    ''' <summary>
    ''' Uses the same swap as EncodeShortValue over four bytes: 1 is written as 00 00 00 01.
    ''' </summary>
    Public Shared Sub EncodeIntegerValue(ByVal piValue As Int32, ByVal poWriter As BinaryWriter)
        If BitConverter.IsLittleEndian Then
            poWriter.Write(System.Net.IPAddress.HostToNetworkOrder(piValue))
        Else
            poWriter.Write(piValue)
        End If
    End Sub

    Public Shared Sub EncodeLongValue(ByVal plValue As Int64, ByVal poWriter As BinaryWriter)
        If BitConverter.IsLittleEndian Then
            poWriter.Write(System.Net.IPAddress.HostToNetworkOrder(plValue))
        Else
            poWriter.Write(plValue)
        End If
    End Sub

    ''' <summary>
    ''' Always writes six bytes. Nothing becomes three zero shorts, which ReadICEDateValue turns
    ''' back into Nothing.
    ''' </summary>
    Public Shared Sub EncodeDateValue(ByVal pdtValue As DateTime?, ByVal poWriter As BinaryWriter)
        If pdtValue.HasValue Then
            EncodeShortValue(CShort(pdtValue.Value.Year), poWriter)
            EncodeShortValue(CShort(pdtValue.Value.Month), poWriter)
            EncodeShortValue(CShort(pdtValue.Value.Day), poWriter)
        Else
            EncodeShortValue(0, poWriter)
            EncodeShortValue(0, poWriter)
            EncodeShortValue(0, poWriter)
        End If
    End Sub

    ''' <summary>
    ''' Reads one byte as ASCII and compares it after ToUpper, so Y or y gives True and any other
    ''' byte, zero included, gives False.
    ''' </summary>
    Protected Function DecodeBooleanValue(ByVal pbData As Byte(), _
                        ByVal piOffset As Int32) As Boolean
        If System.Text.Encoding.ASCII.GetString(pbData, piOffset, 1).ToUpper = "Y" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Stops at the first zero byte within piLength, which undoes the padding from
    ''' EncodeStringValue: B,0,0 gives "B". If there is no zero byte, all piLength bytes are
    ''' decoded, and any byte above 127 becomes '?' under ASCII decoding.
    ''' </summary>
    Protected Shared Function DecodeStringValue(ByVal pbData As Byte(), _
                            ByVal piOffset As Int32, _
                            ByVal piLength As Int32) As String
        Dim liActualLength As Integer = piLength
        For liX As Integer = 0 To piLength - 1
            If pbData(piOffset + liX) = 0 Then
                liActualLength = liX
                Exit For
            End If
        Next
        Return System.Text.Encoding.ASCII.GetString(pbData, piOffset, liActualLength)
    End Function

    Protected Shared Function DecodeByteValue(ByVal pbData As Byte(), _
                        ByVal piOffset As Int32) As Byte
        Return pbData(piOffset)
    End Function

    ''' <summary>
    ''' BitConverter reads in host order, so on a little-endian host the value is swapped back from
    ''' network order: bytes 01 02 give 258.
    ''' </summary>
    Protected Shared Function DecodeShortValue(ByVal pbData As Byte(), _
                        ByVal piOffset As Int32) As Int16
        Dim liValue As Int16 = BitConverter.ToInt16(pbData, piOffset)
        If BitConverter.IsLittleEndian Then
            liValue = IPAddress.NetworkToHostOrder(liValue)
        End If
        Return liValue
    End Function

    ''' <summary>
    ''' Uses the same swap over four bytes: bytes 00 00 01 00 give 256.
    ''' </summary>
    Protected Shared Function DecodeIntegerValue(ByVal pbData As Byte(), _
                        ByVal piOffset As Int32) As Int32
        Dim liValue As Int32 = BitConverter.ToInt32(pbData, piOffset)
        If BitConverter.IsLittleEndian Then
            liValue = IPAddress.NetworkToHostOrder(liValue)
        End If
        Return liValue
    End Function

    Protected Shared Function DecodeLongValue(ByVal pbData As Byte(), _
                        ByVal piOffset As Int32) As Int64
        Dim liValue As Int64 = BitConverter.ToInt64(pbData, piOffset)
        If BitConverter.IsLittleEndian Then
            liValue = IPAddress.NetworkToHostOrder(liValue)
        End If
        Return liValue
    End Function

    ''' <summary>
    ''' At the end of the stream ReadBytes returns a shorter array; if it is empty, indexing element
    ''' 0 throws.
    ''' </summary>
    Public Shared Function ReadICEByteValue(ByVal pRdr As BinaryReader) As Byte
        Return DecodeByteValue(pRdr.ReadBytes(1), 0)
    End Function

    ''' <summary>
    ''' Reads only if a byte remains; otherwise it returns piDefault without moving the stream.
    ''' </summary>
    Protected Function TryReadICEByteValue(ByVal poRdr As BinaryReader, ByVal piDefault As Byte) As Byte
        If poRdr.BaseStream.Length - poRdr.BaseStream.Position >= 1 Then
            Return poRdr.ReadByte
        Else
            Return piDefault
        End If
    End Function

    ''' <summary>
    ''' If fewer than two bytes remain, ReadBytes returns a short array and BitConverter throws.
    ''' </summary>
    Public Shared Function ReadICEShortValue(ByVal pRdr As BinaryReader) As Int16
        Return DecodeShortValue(pRdr.ReadBytes(2), 0)
    End Function

    ''' <summary>
    ''' Applies the same guard for two bytes. It relies on the stream's Length and Position, so the
    ''' stream must be seekable, as a MemoryStream is.
    ''' </summary>
    Public Shared Function TryReadICEShortValue(ByVal poRdr As BinaryReader, ByVal piDefault As Int16) As Int16
        If poRdr.BaseStream.Length - poRdr.BaseStream.Position >= 2 Then
            Return DecodeShortValue(poRdr.ReadBytes(2), 0)
        Else
            Return piDefault
        End If
    End Function

    Public Shared Function ReadICEIntegerValue(ByVal pRdr As BinaryReader) As Int32
        Return DecodeIntegerValue(pRdr.ReadBytes(4), 0)
    End Function

    Protected Function TryReadICEIntegerValue(ByVal poRdr As BinaryReader, ByVal piDefault As Int32) As Int32
        If poRdr.BaseStream.Length - poRdr.BaseStream.Position >= 4 Then
            Return DecodeIntegerValue(poRdr.ReadBytes(4), 0)
        Else
            Return piDefault
        End If
    End Function

    Public Shared Function ReadICELongValue(ByVal pRdr As BinaryReader) As Int64
        Return DecodeLongValue(pRdr.ReadBytes(8), 0)
    End Function

    Protected Function TryReadICELongValue(ByVal poRdr As BinaryReader, ByVal piDefault As Int64) As Int64
        If poRdr.BaseStream.Length - poRdr.BaseStream.Position >= 8 Then
            Return DecodeLongValue(poRdr.ReadBytes(8), 0)
        Else
            Return piDefault
        End If
    End Function

    ''' <summary>
    ''' Consumes exactly piLen bytes even when a zero byte ends the text early, which keeps the
    ''' following fields aligned.
    ''' </summary>
    Public Shared Function ReadICEStringValue(ByVal pRdr As BinaryReader, _
                                              ByVal piLen As Integer) As String
        Return DecodeStringValue(pRdr.ReadBytes(piLen), 0, piLen)
    End Function

    Protected Function TryReadICEStringValue(ByVal poRdr As BinaryReader, _
                                             ByVal piLen As Integer, _
                                             ByVal psDefault As String) As String
        If poRdr.BaseStream.Length - poRdr.BaseStream.Position >= piLen Then
            Return DecodeStringValue(poRdr.ReadBytes(piLen), 0, piLen)
        Else
            Return psDefault
        End If
    End Function

    ''' <summary>
    ''' This is an instance method because DecodeBooleanValue is an instance method.
    ''' </summary>
    Protected Function ReadICEBooleanValue(ByVal pRdr As BinaryReader) As Boolean
        Dim lbData As Byte() = pRdr.ReadBytes(1)
        Return DecodeBooleanValue(lbData, 0)
    End Function

    ''' <summary>
    ''' If any part is zero or negative, the result is Nothing. Otherwise an impossible date, such
    ''' as month 13, makes the DateTime constructor throw.
    ''' </summary>
    Public Shared Function ReadICEDateValue(ByVal pRdr As BinaryReader) As DateTime?
        Dim liYear As Int16 = ReadICEShortValue(pRdr)
        Dim liMonth As Int16 = ReadICEShortValue(pRdr)
        Dim liDay As Int16 = ReadICEShortValue(pRdr)
        If liYear > 0 AndAlso liMonth > 0 AndAlso liDay > 0 Then
            Return New DateTime(CType(liYear, Int32), CType(liMonth, Int32), CType(liDay, Int32))
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Needs six bytes. When they are present the result can still be Nothing for an all-zero date;
    ''' when they are not, pdtDefault is returned as a nullable value.
    ''' </summary>
    Protected Function TryReadICEDateValue(ByVal poRdr As BinaryReader, ByVal pdtDefault As DateTime) As DateTime?
        If poRdr.BaseStream.Length - poRdr.BaseStream.Position >= 6 Then
            Return ReadICEDateValue(poRdr)
        Else
            Return pdtDefault
        End If
    End Function

End Class
