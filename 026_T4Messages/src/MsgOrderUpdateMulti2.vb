' Wraps a MsgOrderUpdateMulti in a layout that uses short strings for the header and a typed,
' length-prefixed record for each list entry. Before writing, each known plain update type is
' converted into its 2 wrapper, and reading unwraps those wrappers again, so Update ends up
' holding the plain update objects. Entries of any other type pass through unchanged in both
' directions. Update stays Nothing until the wrapping constructor or ParseMessageBytes sets it,
' and building dereferences it.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageCategory

<Obsolete("Not needed when all clients are running 4.7.14")>
Public Class MsgOrderUpdateMulti2
    Inherits Message
    Private Const mciMessageVersion As Short = 1

    Public Update As MsgOrderUpdateMulti


    Public Sub New()

        MyBase.New(T4.Messages.MessageType.OrderUpdateMulti2, T4.Messages.MessageCategory.Order, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())

        MyBase.New(T4.Messages.MessageType.OrderUpdateMulti2, T4.Messages.MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Public Sub New(ByVal poUpdate As MsgOrderUpdateMulti)

        MyBase.New(T4.Messages.MessageType.OrderUpdateMulti2, T4.Messages.MessageCategory.Order, mciMessageVersion)

        Update = poUpdate

    End Sub

    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMemoryStream As MemoryStream
        Dim oBinaryWriter As BinaryWriter

        Dim omsg As Message = Nothing
        Dim omsg2 As Message

        Dim i As Integer

        oMemoryStream = New MemoryStream
        oBinaryWriter = New BinaryWriter(oMemoryStream, Encoding.UTF8)

        WriteShortString(oBinaryWriter, Update.MarketID)
        WriteShortString(oBinaryWriter, Update.AccountID)
        WriteBoolean(oBinaryWriter, Update.Historical)

        ' An error ends the loop, is traced and then rethrown, so no partly written bytes are
        ' returned.
        Try
            ' The count goes out as a short-sized integer, and ParseMessageBytes reads it back
            ' with the same IntSize.
            Message.WriteInt(oBinaryWriter, Update.Count, Message.IntSize.Short)

            For i = 0 To Update.Count - 1
                omsg = Update.Item(i)

                ' Worked case: a MsgOrderUpdateFailed entry is written as a MsgOrderUpdateFailed2
                ' record with that wrapper's type, version 4 and bytes; reading builds the wrapper
                ' and adds its Update, so the list holds a MsgOrderUpdateFailed again.
                Select Case omsg.MessageType
                  Case T4.Messages.MessageType.OrderUpdate
                    omsg2 = New MsgOrderUpdate2(CType(omsg, MsgOrderUpdate))
                  Case T4.Messages.MessageType.OrderUpdateFailed
                    omsg2 = New MsgOrderUpdateFailed2(CType(omsg, MsgOrderUpdateFailed))
                  Case T4.Messages.MessageType.OrderUpdateStatus
                    omsg2 = New MsgOrderUpdateStatus2(CType(omsg, MsgOrderUpdateStatus))
                  Case T4.Messages.MessageType.OrderUpdateTrade
                    omsg2 = New MsgOrderUpdateTrade2(CType(omsg, MsgOrderUpdateTrade))
                  Case T4.Messages.MessageType.OrderUpdateTradeLeg
                    omsg2 = New MsgOrderUpdateTradeLeg2(CType(omsg, MsgOrderUpdateTradeLeg))
                  Case Else
                    omsg2 = omsg
                End Select

                ' The read side takes the type and version as Int16 and the length as Int32, so
                ' these writes must keep those widths.
                oBinaryWriter.Write(CShort(omsg2.MessageType))
                oBinaryWriter.Write(omsg2.MessageVersion)
                oBinaryWriter.Write(omsg2.Bytes.Length)
                oBinaryWriter.Write(omsg2.Bytes)
            Next

        Catch ex As Exception
            ' The trace records the count, the index reached and whether an entry had been
            ' fetched, which locates the failing item.
            Trace.WriteLine(String.Format("MsgOrderUpdateMulti2::BuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", _
                                            Update.Count, i, (omsg Is Nothing), ex.ToString, "Error"))
            Throw
        End Try


        Return oMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim oMemoryStream As MemoryStream
        Dim oBinaryReader As BinaryReader

        oMemoryStream = New MemoryStream(pbData)
        oBinaryReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

        Update = New MsgOrderUpdateMulti
        Update.MarketID = ReadShortString(oBinaryReader)
        ' Because of UCase here, an account ID read through this message always comes back
        ' upper-case.
        Update.AccountID = UCase(ReadShortString(oBinaryReader))
        Update.Historical = ReadBoolean(oBinaryReader)

        Dim iMessageType As Short
        Dim iVersion As Short
        Dim iLen As Integer
        Dim msg As Message
        Dim bytes() As Byte

        For i As Integer = 0 To (ReadInt(oBinaryReader, Message.IntSize.Short) - 1)
            iMessageType = oBinaryReader.ReadInt16
            iVersion = oBinaryReader.ReadInt16
            iLen = oBinaryReader.ReadInt32
            ' The length prefix lets each entry be cut out exactly before it is decoded by type.
            bytes = oBinaryReader.ReadBytes(iLen)

            msg = Message.GetMessageFromMessageType(iMessageType, iVersion, bytes)

            ' Each wrapper type is unwrapped to its inner update, undoing the conversion done in
            ' BuildMessageBytes.
            Select Case msg.MessageType
                Case T4.Messages.MessageType.OrderUpdate2
                    Update.Add(CType(msg, MsgOrderUpdate2).Update)

                Case T4.Messages.MessageType.OrderUpdateFailed2
                    Update.Add(CType(msg, MsgOrderUpdateFailed2).Update)

                Case T4.Messages.MessageType.OrderUpdateStatus2
                    Update.Add(CType(msg, MsgOrderUpdateStatus2).Update)

                Case T4.Messages.MessageType.OrderUpdateTrade2
                    Update.Add(CType(msg, MsgOrderUpdateTrade2).Update)

                Case T4.Messages.MessageType.OrderUpdateTradeLeg2
                    Update.Add(CType(msg, MsgOrderUpdateTradeLeg2).Update)

                ' Entries that were not wrapped when written are added as decoded.
                Case Else
                    Update.Add(msg)

            End Select
        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Return Update.ToXML

    End Function

End Class
