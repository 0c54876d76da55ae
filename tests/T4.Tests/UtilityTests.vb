Imports T4

''' <summary>045/075 utilities: zlib round trip, CSV write/read, event queue order.</summary>
Public Class UtilityTests

    <Fact>
    Public Sub Zip_RoundTrips()
        Dim lbData As Byte() = Text.Encoding.UTF8.GetBytes(String.Join(",", Enumerable.Range(0, 500)))
        Dim lbZip As Byte() = ZipUtil.CompressBytes(lbData, lbData.Length)
        Assert.NotNull(lbZip)
        Assert.True(lbZip.Length < lbData.Length)
        Assert.Equal(lbData, ZipUtil.UncompressBytes(lbZip, lbData.Length))
    End Sub

    <Fact>
    Public Sub Csv_RoundTrips()
        Dim loCsv As New CSVBuilder(True, True)
        loCsv.NewLine()
        loCsv.Append("Market") : loCsv.Append("Price") : loCsv.Append("Note")
        loCsv.NewLine()
        loCsv.Append("ES") : loCsv.Append(4512.25D) : loCsv.Append("a, b")
        loCsv.NewLine()
        loCsv.Append("NQ") : loCsv.Append(15000) : loCsv.Append("")

        Dim loReader As New CSVReader(loCsv.ToString(), True, True)
        Assert.Equal(New List(Of String) From {"Market", "Price", "Note"}, loReader.Header)
        Assert.Equal(New List(Of String) From {"ES", "4512.25", "a, b"}, loReader.ReadLine())
        Assert.Equal(New List(Of String) From {"NQ", "15000", ""}, loReader.ReadLine())
        Assert.Null(loReader.ReadLine())
    End Sub

    <Fact>
    Public Sub EventQueue_DeliversInOrder()
        Dim loReceived As New List(Of Integer)
        Dim loQueue As New EventQueueThread("test", Sub(poMsgs As ICollection)
                                                        For Each o In poMsgs
                                                            loReceived.Add(CInt(o))
                                                        Next
                                                    End Sub)
        For i As Integer = 1 To 500
            loQueue.Enqueue(i)
        Next
        loQueue.EnqueueRange(New Integer() {501, 502, 503})
        loQueue.JoinAndDispose()
        Assert.Equal(Enumerable.Range(1, 503).ToList(), loReceived)
    End Sub
End Class
