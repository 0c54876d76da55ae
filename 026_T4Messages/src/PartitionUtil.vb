''' <summary>
''' Reassembles messages that arrive split into MsgPartitioned parts, grouped by MessageID.
''' AddMessage puts each part into a PartitionMessages bucket for its ID. Once the bucket holds
''' TotalParts parts, it joins their PartData, drops the bucket and builds the result with
''' Message.GetMessageFromMessageType. While a message is still incomplete, each call also discards
''' every bucket that has received nothing for more than five seconds. All state lives in one plain
''' Dictionary with no locking.
''' </summary>
Public Class PartitionUtil
    Private moPartMessages As New Dictionary(Of String, PartitionMessages)

    Public Function AddMessage(ByVal poMsg As MsgPartitioned) As Message
        Dim oPartMsg As PartitionMessages = Nothing

        If Not Me.moPartMessages.TryGetValue(poMsg.MessageID, oPartMsg) Then
            oPartMsg = New PartitionMessages _
            With {.MessageID = poMsg.MessageID, _
                  .Parts = New List(Of MsgPartitioned), _
                  .LastReceive = DateTime.Now}

            Me.moPartMessages.Add(poMsg.MessageID, oPartMsg)
        End If

        oPartMsg.Add(poMsg)

        ' Completion is judged by count alone, using the TotalParts of the part just received.
        ' Parts are joined in the order they were added, with no reordering here.
        If oPartMsg.Count = poMsg.TotalParts Then
            Dim sortedParts As New MsgRawData
            Dim messageStream As New IO.MemoryStream

            oPartMsg.Parts.ForEach(Sub(msg) messageStream.Write(msg.PartData, 0, msg.PartData.Length))
            ' The bucket is removed before decoding, so a later part reusing this MessageID starts
            ' a fresh bucket.
            Me.moPartMessages.Remove(poMsg.MessageID)

            Return Message.GetMessageFromMessageType(poMsg.PartitionedMessageType, _
                                                     poMsg.PartitionedMessageVer, _
                                                     messageStream.ToArray())
        Else
            ' The sweep runs only on calls that do not complete a message. ToList snapshots the
            ' stale buckets first, because removing from the dictionary while enumerating its
            ' Values would throw. A bucket last fed 6 s ago is dropped; one at exactly 5 s stays,
            ' since the test is strictly greater.
            Call (From parts As PartitionMessages _
             In Me.moPartMessages.Values _
             Where DateTime.Now.Subtract(parts.LastReceive).TotalSeconds > 5).ToList() _
            .ForEach(Sub(parts As PartitionMessages)
                         Me.moPartMessages.Remove(parts.MessageID)
                         Tracing.ErrorTrace(String.Format("PartitionUtil.AddMessage(), MessageID: {0}, " +
                                                   "orphaned for {1} s. Abandoning message.",
                                                      parts.MessageID,
                                                      DateTime.Now.Subtract(parts.LastReceive).TotalSeconds))
                     End Sub)
        End If
        ' Nothing means no message is complete yet.
        Return Nothing
    End Function

    Private Class PartitionMessages
        Public Property MessageID As String
        Public Property Parts As List(Of MsgPartitioned)
        Public Property LastReceive As DateTime

        Public ReadOnly Property Count As Integer
            Get
                Return Me.Parts.Count
            End Get
        End Property

        Public Sub Add(ByVal poMsg As MsgPartitioned)
            Me.Parts.Add(poMsg)
            ' LastReceive is refreshed on every part, so the five-second limit counts from the
            ' latest part, not the first.
            Me.LastReceive = DateTime.Now
        End Sub
    End Class
End Class
