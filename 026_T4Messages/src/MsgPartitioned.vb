' Splits a serialized message into numbered chunks and carries each chunk as its own message.
' PartitionMessage returns a message unchanged in a one-item list when its Bytes fit within the
' size limit. Otherwise it copies consecutive slices of Bytes into MsgPartitioned instances that
' share one new GUID as MessageID, and it fills in TotalParts only after all parts exist. Each
' part's wire form is the MessageID string, then five 7-bit-encoded integers (original type,
' original version, total, current, data length), then the raw slice.
Imports System.IO

Public Class MsgPartitioned
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public MessageID As String
    Public PartitionedMessageType As MessageType
    Public PartitionedMessageVer As Short
    Public TotalParts As Integer
    Public CurrentPart As Integer
    Public PartData() As Byte

    ''' <summary>
    ''' For example, 2500 bytes with a part size of 1000 gives three parts of 1000, 1000 and 500
    ''' bytes, numbered 1 to 3, each with TotalParts 3.
    ''' </summary>
    Public Shared Function PartitionMessage(ByVal poMsg As Message, ByVal piPartionSize As Integer) As List(Of Message)
        Dim lsMessageID As String
        Dim msgList As List(Of Message)

        ' A message whose length equals the limit is not split.
        If poMsg.Bytes.Length <= piPartionSize Then
            msgList = New List(Of Message) From {poMsg}
        Else
            lsMessageID = Guid.NewGuid.ToString
            msgList = New List(Of Message)
            Dim msgBytes() As Byte = poMsg.Bytes
            Dim iIdx As Integer = 0
            While iIdx < msgBytes.Length
                ' Every slice takes the full part size except the last, which takes whatever
                ' remains.
                Dim iCount As Integer = Math.Min(piPartionSize, msgBytes.Length - iIdx)
                Dim partBytes(iCount - 1) As Byte
                Buffer.BlockCopy(msgBytes, iIdx, partBytes, 0, iCount)
                iIdx += iCount
                Dim partMsg As New MsgPartitioned With {
                    .MessageID = lsMessageID,
                    .PartitionedMessageType = poMsg.MessageType,
                    .PartitionedMessageVer = poMsg.MessageVersion,
                    .CurrentPart = msgList.Count + 1,
                    .PartData = partBytes
                }
                msgList.Add(partMsg)
            End While
            ' The total is known only after the loop, so it is written back into every part here;
            ' the cast succeeds because this branch adds only MsgPartitioned items.
            msgList.ForEach(Sub(ByVal msg As Message)
                                DirectCast(msg, MsgPartitioned).TotalParts = msgList.Count
                            End Sub)
        End If
        Return msgList
    End Function

    Public Sub New()
        MyBase.New(MessageType.Partitioned, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.Partitioned, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' An empty MessageID and PartData allow a fresh instance to be built without failing on
    ''' Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MessageID = ""
        PartData = New Byte() {}
    End Sub

#Region "Protected Overrides Functions"
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim data As New System.IO.MemoryStream
        Dim writer As New System.IO.BinaryWriter(data, System.Text.Encoding.UTF8)

        writer.Write(MessageID)
        EncodingUtil.Encode7BitInt(PartitionedMessageType, writer)
        EncodingUtil.Encode7BitInt(PartitionedMessageVer, writer)
        EncodingUtil.Encode7BitInt(TotalParts, writer)
        EncodingUtil.Encode7BitInt(CurrentPart, writer)
        ' The explicit length prefix tells the parser where the raw slice ends.
        EncodingUtil.Encode7BitInt(PartData.Length, writer)
        writer.Write(PartData)

        Return data.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim data As New System.IO.MemoryStream(pbData)
        Dim reader As New System.IO.BinaryReader(data, System.Text.Encoding.UTF8)

        MessageID = reader.ReadString
        PartitionedMessageType = EncodingUtil.Decode7BitInt(reader)
        PartitionedMessageVer = EncodingUtil.Decode7BitInt(reader)
        TotalParts = EncodingUtil.Decode7BitInt(reader)
        CurrentPart = EncodingUtil.Decode7BitInt(reader)
        Dim count As Integer = EncodingUtil.Decode7BitInt(reader)
        ' A length larger than the bytes that remain is rejected, because BinaryReader.ReadBytes
        ' would otherwise return a shorter array without error.
        If count < 0 OrElse count > data.Length - data.Position Then
            Throw New InvalidDataException("Invalid part data length: " & count)
        End If
        PartData = reader.ReadBytes(count)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim root As System.Xml.XmlNode

        root = xmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        xmlDoc.AppendChild(root)

        XMLUtil.SaveAttribute(root, "MessageID", MessageID)
        XMLUtil.SaveAttribute(root, "PartitionedMessageType", PartitionedMessageType)
        XMLUtil.SaveAttribute(root, "PartitionedMessageVer", PartitionedMessageVer)
        XMLUtil.SaveAttribute(root, "TotalParts", TotalParts)
        XMLUtil.SaveAttribute(root, "CurrentPart", CurrentPart)
        ' Only the length of the slice goes into the XML, not its bytes.
        XMLUtil.SaveAttribute(root, "Data_Len", PartData.Length)

        Return root.OuterXml
    End Function

#End Region

End Class
