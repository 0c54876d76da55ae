Imports T4

''' <summary>045/075 utilities: zlib round trip, CSV write/read, event queue order, self-thread queue, invariant text under another culture.</summary>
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
        loCsv.NewLine()
        loCsv.Append("YM") : loCsv.Append(1) : loCsv.Append("6"" wide")

        Dim loReader As New CSVReader(loCsv.ToString(), True, True)
        Assert.Equal(New List(Of String) From {"Market", "Price", "Note"}, loReader.Header)
        Assert.Equal(New List(Of String) From {"ES", "4512.25", "a, b"}, loReader.ReadLine())
        Assert.Equal(New List(Of String) From {"NQ", "15000", ""}, loReader.ReadLine())
        Assert.Equal(New List(Of String) From {"YM", "1", "6"" wide"}, loReader.ReadLine())
        Assert.Null(loReader.ReadLine())
    End Sub

    <Fact>
    Public Sub Details_ZeroSettingsRoundTrip()
        Dim loAuto As New AutoLiquidateDetails With {.MaxPosition = 0, .MaintMarginMultiplier = 0D, .TimeBeforeClose = TimeSpan.Zero, .AlertPeriod = TimeSpan.Zero}
        Dim loAutoBack = AutoLiquidateDetails.FromInvariant(AutoLiquidateDetails.ToInvariant(loAuto))
        Assert.Equal(0, loAutoBack.MaxPosition)
        Assert.Equal(0D, loAutoBack.MaintMarginMultiplier)
        Assert.Equal(TimeSpan.Zero, loAutoBack.TimeBeforeClose)
        Assert.Equal(TimeSpan.Zero, loAutoBack.AlertPeriod)
        Dim loMonth As New ActiveMonthDetails With {.AlertTradeDays = 0}
        Assert.Equal(0, ActiveMonthDetails.FromInvariant(ActiveMonthDetails.ToInvariant(loMonth)).AlertTradeDays)
    End Sub

    <Fact>
    Public Sub ActivationDetails_FractionalDelayReadsBack()
        Dim loDetails As New ActivationDetails With {.SubmitDelay = TimeSpan.FromSeconds(1.5)}
        Dim lsText As String = ActivationDetails.ToNonJSONFormat(ActivationType.AtOrAfterTime, loDetails, Nothing)
        Dim ldtBefore As Date = HighResolutionDateTime.Now
        Dim loBack = ActivationDetails.FromNonJSONFormat(ActivationType.AtOrAfterTime, lsText, Nothing)
        Dim ldtAfter As Date = HighResolutionDateTime.Now
        Assert.InRange(loBack.SubmitTime, ldtBefore.AddSeconds(1.5), ldtAfter.AddSeconds(1.5))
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

    <Fact>
    Public Sub ApiCompression_RoundTrips()
        Dim lbData As Byte() = Text.Encoding.UTF8.GetBytes(String.Join(",", Enumerable.Range(0, 5000)))
        Dim loZip As New T4.Messages.FIXUtil.APICompression()
        For Each lbBlocking As Boolean In {True, False}
            Dim lbZip As Byte() = loZip.CompressionZlib(lbData, Compression.CompressionMode.Compress, , lbBlocking)
            Assert.Equal(lbData, loZip.CompressionZlib(lbZip, Compression.CompressionMode.Decompress, , lbBlocking))
        Next
    End Sub

    <Fact>
    Public Sub SelfThreadQueue_CompletedInsideCallback_KeepsDelivering()
        ' The callback finishes each batch before it returns, and the first message queues
        ' another one from inside the callback; that one waits until the batch is complete.
        Dim loReceived As New List(Of Integer)
        Dim liDepth As Integer = 0
        Dim liMaxDepth As Integer = 0
        Dim loQueue As EventQueueSelfThread = Nothing
        loQueue = New EventQueueSelfThread("test", Sub(poMsgs As ICollection)
                                                       liDepth += 1
                                                       liMaxDepth = Math.Max(liMaxDepth, liDepth)
                                                       For Each o In poMsgs
                                                           loReceived.Add(CInt(o))
                                                           If CInt(o) = 1 Then loQueue.Enqueue(10)
                                                       Next
                                                       liDepth -= 1
                                                       loQueue.CallbackComplete(True)
                                                   End Sub)
        For i As Integer = 1 To 3
            loQueue.Enqueue(i)
        Next
        Assert.Equal(New List(Of Integer) From {1, 10, 2, 3}, loReceived)
        Assert.Equal(1, liMaxDepth)

        Dim loReceivedT As New List(Of String)
        Dim loQueueT As EventQueueSelfThread(Of String) = Nothing
        loQueueT = New EventQueueSelfThread(Of String)("test", Sub(poMsgs As IEnumerable(Of String))
                                                                    loReceivedT.AddRange(poMsgs)
                                                                    loQueueT.CallbackComplete(True)
                                                                End Sub)
        loQueueT.Enqueue("a")
        loQueueT.Enqueue("b")
        Assert.Equal(New List(Of String) From {"a", "b"}, loReceivedT)
    End Sub

    <Fact>
    Public Sub InvariantText_RoundTripsUnderCommaCulture()
        Dim loCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim loRisk As New RiskDetails()
            loRisk.GreekDelta = 0.5D
            Assert.Equal(0.5D, New RiskDetails(loRisk.BuildString()).GreekDelta)

            Const lsSchedule As String = "20260601(2=3.6,3=4.5)"
            Assert.Equal(lsSchedule, New TradingSchedule(lsSchedule).ToPackedString())

            Dim loInfo As New Runtime.Serialization.SerializationInfo(GetType(PercentOrNumber), New Runtime.Serialization.FormatterConverter())
            Dim loContext As New Runtime.Serialization.StreamingContext()
            PercentOrNumber.FromInvariant("N0.001").GetObjectData(loInfo, loContext)
            Assert.Equal(0.001D, New PercentOrNumber(loInfo, loContext).Value)

            Assert.Equal(New Price(4512.25D), Price.FromString("4512.25").Value)

            Dim loStrike As New ContractStrikeDetails("R=CME|ES|x;BC=1.5")
            Assert.Equal(1D, loStrike.ReferenceRatio)
            Assert.Equal(1.5, loStrike.BasisCash)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = loCulture
        End Try
    End Sub
End Class
