' Wraps a MsgOrderUpdateFailed as a message type of its own, so MsgOrderUpdateMulti2 can carry it.
' Bytes are built from the wrapped update through MsgOrderUpdateBase's shared helpers, using the
' second base layout instead of the update's own, followed by the tag, the sequence and the third
' base block. Parsing creates a fresh MsgOrderUpdateFailed and fills it behind the same version
' checks that MsgOrderUpdateFailed uses. The XML is the wrapped update's XML.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageCategory

<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdateFailed2
    Inherits Message
    Private Const mciMessageVersion As Short = 4

    ''' <summary>
    ''' InitMessageData leaves this Nothing; only the wrapping constructor or ParseMessageBytes sets
    ''' it, and building bytes or XML dereferences it.
    ''' </summary>
    Public Update As MsgOrderUpdateFailed


    Public Sub New()

        MyBase.New(T4.Messages.MessageType.OrderUpdateFailed2, T4.Messages.MessageCategory.Order, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())

        MyBase.New(T4.Messages.MessageType.OrderUpdateFailed2, T4.Messages.MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Public Sub New(ByVal poUpdate As MsgOrderUpdateFailed)

        MyBase.New(T4.Messages.MessageType.OrderUpdateFailed2, T4.Messages.MessageCategory.Order, mciMessageVersion)

        ' Holds the caller's object itself, so later changes to that object are visible through
        ' Update.
        Update = poUpdate

    End Sub

    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMemoryStream As MemoryStream
        Dim oBinaryWriter As BinaryWriter

        oMemoryStream = New MemoryStream
        oBinaryWriter = New BinaryWriter(oMemoryStream, Encoding.UTF8)

        MsgOrderUpdateBase.BaseBuildMessageBytes2(oBinaryWriter, Update)
        WriteShortString(oBinaryWriter, Update.TagClOrdID)
        oBinaryWriter.Write(Update.SequenceOrder)
        MsgOrderUpdateBase.BaseBuildMessageBytes3(oBinaryWriter, Update)

        Return oMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim oMemoryStream As MemoryStream
        Dim oBinaryReader As BinaryReader

        oMemoryStream = New MemoryStream(pbData)
        oBinaryReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

        Update = New MsgOrderUpdateFailed

        MsgOrderUpdateBase.BaseParseMessageBytes2(oBinaryReader, Update)

        ' The checks use this wrapper's version, not the inner update's, so a version 3 wrapper
        ' yields a tag and a sequence but no third block.
        If (MessageVersion > 1) Then
            Update.TagClOrdID = ReadShortString(oBinaryReader)
        Else
            Update.TagClOrdID = ""
        End If

        If (MessageVersion > 2) Then
            Update.SequenceOrder = oBinaryReader.ReadInt32
        Else
            Update.SequenceOrder = -1
        End If

        If (MessageVersion > 3) Then
            MsgOrderUpdateBase.BaseParseMessageBytes3(oBinaryReader, Update)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Return Update.ToXML

    End Function

End Class
