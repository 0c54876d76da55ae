''' <summary>
''' Shared, client agnostic T4 machine specific message encoding.  All messages are enocded as follows:
''' two byte message type, two byte message version, 7 bit encoded data length, followed by the raw message data.
''' Note T4 machines are inherently little endian i.e. lsb come first.
''' </summary>
Public Module MessageEncoding
    ''' <summary>
    ''' Encode a message into a byte array 
    ''' </summary>
    ''' <param name="message">message to encode</param>
    ''' <returns>Encoded message byte array</returns>
    Public Function EncodeMessage(ByVal message As Message) As Byte()
        Using ms As New IO.MemoryStream()
            Using bw As New IO.BinaryWriter(ms)
                ' BinaryWriter always writes little endian, so the type goes out low byte first as
                ' two bytes.
                bw.Write(CShort(message.MessageType))
                ' DecodeMessage reads this back with ReadInt16, so MessageVersion must stay a
                ' 16-bit value or the length and data will be misread.
                bw.Write(message.MessageVersion)
                EncodingUtil.Encode7BitInt(message.Bytes.Length, bw)
                ms.Write(message.Bytes, 0, message.Bytes.Length)
                Return ms.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Decode a message from a byte array.
    ''' </summary>
    ''' <param name="buffer">encoded message data</param>
    ''' <returns>decoded message</returns>
    Public Function DecodeMessage(ByVal buffer As Byte()) As Message

        ' An empty buffer gives Nothing rather than an exception.
        If buffer.Length = 0 Then
            Return Nothing
        End If

        Dim br As New IO.BinaryReader(New IO.MemoryStream(buffer))
        Dim type As Short = br.ReadInt16()
        Dim Version As Short = br.ReadInt16()
        Dim virtualsize As Integer = EncodingUtil.Decode7BitInt(br)
        ' ReadBytes returns fewer bytes without throwing if the buffer is shorter than the stated
        ' length.
        Dim data As Byte() = br.ReadBytes(virtualsize)
        Dim m As Message = Message.GetMessageFromMessageType(type, Version, data)
        Return m
    End Function

    ''' <summary>
    ''' Decoding is lazy: nothing is read until the caller enumerates, and read errors surface then.
    ''' </summary>
    Public Iterator Function DecodeMessages(ByVal buffer As Byte()) As IEnumerable(Of Message)
        If buffer.Length = 0 Then
            Return
        End If

        Dim br As New IO.BinaryReader(New IO.MemoryStream(buffer))
        ' A buffer that ends partway through a header throws only after the earlier messages were
        ' yielded.
        While (buffer.Length - br.BaseStream.Position) > 0
            Dim type As Short = br.ReadInt16()
            Dim Version As Short = br.ReadInt16()
            Dim virtualsize As Integer = EncodingUtil.Decode7BitInt(br)
            Dim data As Byte() = br.ReadBytes(virtualsize)
            Dim m As Message = Message.GetMessageFromMessageType(type, Version, data)
            ' Messages the factory returns Nothing for are skipped, so fewer messages may come out
            ' than were encoded.
            If m IsNot Nothing Then
                Yield m
            End If
        End While
    End Function
End Module
