' Wraps another Message and stores its bytes compressed in chunks of up to 30000 bytes; the shared
' Compress functions decide when wrapping is used. BuildMessageBytes writes a header with the
' inner message's type, version, uncompressed length and chunk count, then each chunk as a length
' followed by compressed bytes. ParseMessageBytes checks every length against the data, places the
' chunks at fixed offsets and rebuilds the inner message through the message factory. The size
' threshold is read once from configuration and shared by all instances.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Xml


Public Class MsgCompressed
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Private moMessage As Message

    ''' <summary>
    ''' Sum of the compressed chunk lengths from the latest build or parse, excluding headers; it is
    ''' reset to 0 at the start of each.
    ''' </summary>
    Private miCompressedLen As Integer
    Private Const mciChunkSize As Integer = 30000
    ''' <summary>
    ''' Zero means not loaded yet; once Compress has run, the value is never zero.
    ''' </summary>
    Private Shared miSizeThreshold As Integer = 0


#Region "Properties"
    Public ReadOnly Property Message() As Message
        Get
            Return moMessage
        End Get
    End Property
#End Region

    <Obsolete("Use Compress Method instead")> _
    Public Sub New()
        MyBase.New(T4.Messages.MessageType.Compressed, MessageCategory.None, _
            mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.Compressed, MessageCategory.None, _
            piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public Sub New(ByVal poMessage As Message)
        MyBase.New(T4.Messages.MessageType.Compressed, poMessage.MessageCategory, mciMessageVersion)
        moMessage = poMessage
        ' The tag timestamp is copied so the wrapper carries the wrapped message's value.
        Me.moTagTimestamp = poMessage.moTagTimestamp
    End Sub

    ReadOnly Property CompressedLength() As Integer
        Get
            Return miCompressedLen
        End Get
    End Property

    Protected Overrides Sub InitMessageData()
        'No code needed
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim memStream As New MemoryStream
        Dim writer As New BinaryWriter(memStream, System.Text.Encoding.UTF8)

        'write out the msg type and version of the message being compressed
        writer.Write(CShort(Me.Message.MessageType))
        writer.Write(Me.Message.MessageVersion)

        'write the uncompressed length needed to restore the original message
        writer.Write(Me.Message.Bytes.Length)

        'Compute the number of chunks needed
        Dim siNumChunks As Short = CShort(Int(Me.Message.Bytes.Length / mciChunkSize) + 1)

        'Write # of chunks to array
        writer.Write(siNumChunks)

        miCompressedLen = 0

        Dim i As Integer
        For i = 0 To siNumChunks - 1

            'Compute the number of bytes to store in this chunk
            'Note that the last chunk will likely be a different size
            Dim liChunkLen As Integer = Math.Min(mciChunkSize, Me.Message.Bytes.Length - (i * mciChunkSize))
            ' Only the surplus chunk after an exact multiple, or the single chunk of an empty
            ' message, reaches the Else branch; it is written as a zero length with no data.
            If liChunkLen > 0 Then
                Dim abUnCompressed(liChunkLen - 1) As Byte

                Array.Copy(Me.Message.Bytes, i * mciChunkSize, abUnCompressed, 0, liChunkLen)
                Dim abCompressed() As Byte = ZipUtil.CompressBytes(abUnCompressed, mciChunkSize)

                miCompressedLen += abCompressed.Length
                'write the chunk length
                writer.Write(abCompressed.Length)

                'then write the actual chunk
                writer.Write(abCompressed)
            Else
                '0 length chunk
                writer.Write(0)
            End If

        Next

        If goSwitchTrace.TraceVerbose Then
            Trace.WriteLine("MsgCompressed::BuildMessageBytes MsgType: " & Me.Message.MessageType.ToString & ", Length: " & Me.Message.Bytes.Length _
            & " compressed to " & miCompressedLen & ", Ratio: " & _
            Format(Me.miCompressedLen * 100 / (Me.Message.Bytes.Length), "#") & "%", "T4Message")
        End If



        Return memStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim memStream As New MemoryStream(pbData)
        Dim reader As New BinaryReader(memStream, System.Text.Encoding.UTF8)

        Dim enMsgType As Short = reader.ReadInt16
        Dim smVersion As Short = reader.ReadInt16
        Dim lUncompressedLen As Integer = reader.ReadInt32

        Dim siNumChunks As Short = reader.ReadInt16
        ' Each chunk needs at least its 4-byte length field, so a count that cannot fit in the
        ' remaining bytes is rejected before any array is sized from it.
        If lUncompressedLen < 0 OrElse siNumChunks < 0 OrElse _
            CLng(siNumChunks) * 4 > memStream.Length - memStream.Position Then
            Throw New InvalidDataException("Invalid compressed message header.")
        End If
        miCompressedLen = 0

        ' Chunks are held separately so every length can be checked before the final buffer is
        ' filled; a zero-length chunk leaves its slot as Nothing.
        Dim aoChunks(siNumChunks - 1)() As Byte
        Dim llDataEnd As Long = 0

        Dim i As Integer
        For i = 0 To siNumChunks - 1
            Dim liChunkLen As Integer = reader.ReadInt32
            If liChunkLen < 0 OrElse liChunkLen > memStream.Length - memStream.Position Then
                Throw New InvalidDataException("Invalid compressed chunk length.")
            End If
            miCompressedLen += liChunkLen
            If liChunkLen > 0 Then
                Dim abUnCompressedChunk() As Byte = _
                    ZipUtil.UncompressBytes(reader.ReadBytes(liChunkLen), mciChunkSize, False)
                ' Chunk i belongs at offset i*30000. For example, a 15000-byte chunk at index 1
                ' ends at 45000, which must not pass the declared length.
                Dim llChunkEnd As Long = CLng(i) * mciChunkSize + abUnCompressedChunk.Length
                If llChunkEnd > lUncompressedLen Then
                    Throw New InvalidDataException("Compressed chunk exceeds the uncompressed length.")
                End If
                aoChunks(i) = abUnCompressedChunk
                llDataEnd = Math.Max(llDataEnd, llChunkEnd)
            End If
        Next

        ' Together with the per-chunk check, this makes the declared length equal the furthest
        ' chunk end, or zero when there is no data.
        If lUncompressedLen > llDataEnd Then
            Throw New InvalidDataException("Uncompressed length does not match the compressed data.")
        End If

        Dim abUnCompressed(lUncompressedLen - 1) As Byte
        For i = 0 To siNumChunks - 1
            If aoChunks(i) IsNot Nothing Then
                Array.Copy(aoChunks(i), 0, abUnCompressed, i * mciChunkSize, aoChunks(i).Length)
            End If
        Next

        ' The inner type and version from the header choose which concrete class the factory
        ' builds.
        moMessage = T4.Messages.Message.GetMessageFromMessageType(enMsgType, smVersion, abUnCompressed)
        ' The category comes from the rebuilt message, because the parsing constructor passes
        ' MessageCategory.None.
        Me.MessageCategory = Me.Message.MessageCategory
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oMsgXML As XmlDocument = New XmlDocument
        Dim loBaseNode As XmlNode
        loBaseNode = oMsgXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oMsgXML.AppendChild(loBaseNode)
        XMLUtil.SaveAttribute(loBaseNode, "MsgType", Me.Message.MessageType.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "Length", Me.Message.Length.ToString)
        XMLUtil.SaveAttribute(loBaseNode, "Compressed", miCompressedLen.ToString)
        ' Setting InnerXml replaces only the child nodes, so the three attributes set above stay
        ' on the element.
        loBaseNode.InnerXml = Me.Message.ToXML

        Return loBaseNode.OuterXml
    End Function

    Public Shared Function Compress(ByVal poMessage As Message) As Message
        If miSizeThreshold = 0 Then
            Try
                ' A missing setting yields Nothing, which Convert.ToInt32 turns into 0, so it
                ' falls back to 1000 like an explicit 0; a non-numeric value throws and also ends
                ' at 1000.
                miSizeThreshold = Convert.ToInt32(System.Configuration.ConfigurationManager.AppSettings("CompressSizeThreshold"))
                If miSizeThreshold = 0 Then
                    miSizeThreshold = 1000
                End If
            Catch ex As Exception
                miSizeThreshold = 1000
            End Try
        End If
        Dim oMsg As Message
        ' Only messages strictly larger than the threshold are wrapped, and a message that is
        ' already compressed is never wrapped again. With the 1000 default, a 1000-byte message
        ' goes out unchanged.
        If poMessage.Bytes.Length > miSizeThreshold AndAlso _
            poMessage.MessageType <> MessageType.Compressed Then
            oMsg = New MsgCompressed(poMessage)
        Else
            oMsg = poMessage
        End If
        Return oMsg
    End Function

    'compresses each message in a collection into an array of messages
    Public Shared Function Compress(ByVal poMessages As ICollection) As Message
        Dim loMsg As Message = Nothing
        ' Several messages are combined into one MessageArray and compressed as a whole, a single
        ' message is compressed on its own, and an empty collection returns Nothing.
        If poMessages.Count > 1 Then
            loMsg = MsgCompressed.Compress(New MessageArray(poMessages))
        ElseIf poMessages.Count = 1 Then
            For Each loMsg In poMessages
                loMsg = MsgCompressed.Compress(loMsg)
                Exit For
            Next
        End If
        Return loMsg
    End Function


End Class
