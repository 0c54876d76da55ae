Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports T4
Imports T4.Connections
Imports T4.Messages

''' <summary>
''' 068: each exchange-gateway connection, made by Connection.CreateConnection, reads a protocol's
''' bytes from a loopback peer: two messages, the second cut across two reads, come out decoded.
''' </summary>
Public Class ExchangeGatewayConnectionTests

    ''' <summary>
    ''' Connects a connection of psType to a local listener, writes pbStream up to piSplit, waits
    ''' for the first message, writes the rest and returns the two messages that came out.
    ''' </summary>
    Private Shared Function ReceiveTwo(psType As String, pbStream() As Byte, piSplit As Integer, Optional poSetup As Action(Of Connection) = Nothing) As List(Of Message)
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim loClient As Connection = Nothing
        Dim loPeer As Socket = Nothing
        Try
            ' No heartbeat timeout: a loaded machine can pass its three 1 s ticks with no data between the connect and the
            ' first send, and the link then drops and connects again, past this one listener's accept.
            Dim loConfig As New Hashtable From {{"Type", psType}, {"HostAddress", "127.0.0.1:" & CType(loListener.LocalEndpoint, IPEndPoint).Port}, {"Timer", "1000"}, {"MaxPendingHeartbeats", "0"}}
            loClient = Connection.CreateConnection(loConfig, False)
            Assert.NotNull(loClient)
            poSetup?.Invoke(loClient)
            Dim loReceived As New BlockingCollection(Of Message)
            AddHandler loClient.Message, Sub(c, m) loReceived.Add(m)
            loClient.ReadyForMessages = True
            loClient.Connect()

            Dim loAccept = loListener.AcceptSocketAsync()
            Assert.True(loAccept.Wait(TimeSpan.FromSeconds(60)), "the connection did not connect")
            loPeer = loAccept.Result
            Dim ldtWait As Date = Date.UtcNow.AddSeconds(60)
            While Not loClient.IsConnected AndAlso Date.UtcNow < ldtWait
                Threading.Thread.Sleep(20)
            End While
            Assert.True(loClient.IsConnected)

            Dim loMessages As New List(Of Message)
            Dim loMsg As Message = Nothing
            loPeer.Send(pbStream, 0, piSplit, SocketFlags.None)
            Assert.True(loReceived.TryTake(loMsg, TimeSpan.FromSeconds(60)), "the first message did not come out")
            loMessages.Add(loMsg)
            loPeer.Send(pbStream, piSplit, pbStream.Length - piSplit, SocketFlags.None)
            Assert.True(loReceived.TryTake(loMsg, TimeSpan.FromSeconds(60)), "the second message did not come out")
            loMessages.Add(loMsg)
            Return loMessages
        Finally
            If loClient IsNot Nothing Then loClient.Disconnect() : loClient.Dispose()
            If loPeer IsNot Nothing Then loPeer.Close()
            loListener.Stop()
        End Try
    End Function

    Private Shared Function Join(ParamArray pbParts()() As Byte) As Byte()
        Return pbParts.SelectMany(Function(b) b).ToArray()
    End Function

    Private Shared Function BigEndian(piValue As Short) As Byte()
        Return BitConverter.GetBytes(IPAddress.HostToNetworkOrder(piValue))
    End Function

    <Fact>
    Public Sub FIX_TwoMessagesComeOutDecoded()
        Dim lbStream As New List(Of Byte)
        For Each lsId As String In {"T1", "T2"}
            Dim loRequest As New MsgFIXTestRequest() With {.MessageVersion = CShort(FIXUtil.FixMessageVersion.CME), .TestReqID = lsId}
            Dim lsBody As String = "35=1" & ChrW(1) & Text.Encoding.ASCII.GetString(loRequest.Bytes)
            Dim lsMsg As String = "8=FIX.4.2" & ChrW(1) & "9=" & lsBody.Length & ChrW(1) & lsBody
            lbStream.AddRange(Text.Encoding.ASCII.GetBytes(lsMsg & "10=" & FIXUtil.CalcChecksum(lsMsg) & ChrW(1)))
        Next
        Dim loMsgs = ReceiveTwo("FIXSocketConnection", lbStream.ToArray(), lbStream.Count - 12,
                                Sub(c) CType(c, FIXSocketConnection).FixMessageVersion = FIXUtil.FixMessageVersion.CME)
        Assert.Equal({"T1", "T2"}, loMsgs.Select(Function(m) Assert.IsType(Of MsgFIXTestRequest)(m).TestReqID))
    End Sub

    <Fact>
    Public Sub ICEImpact_TwoMessagesComeOutDecoded()
        Dim lbStream As New List(Of Byte)
        For Each llTime As Long In {111, 222}
            Dim lbBody() As Byte = New MsgICEImpactHeartbeat() With {.DateTime = llTime}.Bytes
            lbStream.Add(AscW("Q"c))
            lbStream.AddRange(BigEndian(CShort(lbBody.Length)))
            lbStream.AddRange(lbBody)
        Next
        Dim loMsgs = ReceiveTwo("ICEImpactSocketConnection", lbStream.ToArray(), lbStream.Count - 4)
        Assert.Equal({111L, 222L}, loMsgs.Select(Function(m) Assert.IsType(Of MsgICEImpactHeartbeat)(m).DateTime))
    End Sub

    <Fact>
    Public Sub LMESource_HeartbeatAndMessageComeOutDecoded()
        Dim lbReset() As Byte = New MsgLMESourceSequenceReset() With {.NewSeqNo = 42}.Bytes
        Dim loStream As New IO.MemoryStream()
        Dim loWriter As New IO.BinaryWriter(loStream)
        loWriter.Write(CUShort(16)) : loWriter.Write(CByte(0)) : loWriter.Write(CByte(0)) : loWriter.Write(7UI) : loWriter.Write(0UL)
        loWriter.Write(CUShort(20 + lbReset.Length)) : loWriter.Write(CByte(1)) : loWriter.Write(CByte(0)) : loWriter.Write(8UI) : loWriter.Write(0UL)
        loWriter.Write(CUShort(4 + lbReset.Length)) : loWriter.Write(CUShort(100)) : loWriter.Write(lbReset)
        Dim loMsgs = ReceiveTwo("LMESourceSocketConnection", loStream.ToArray(), 16 + 10)
        Assert.Equal(7UI, Assert.IsType(Of MsgLMESourceHeartbeat)(loMsgs(0)).SeqNum)
        Dim loReset = Assert.IsType(Of MsgLMESourceSequenceReset)(loMsgs(1))
        Assert.Equal(8UI, loReset.SeqNum)
        Assert.Equal(42UI, loReset.NewSeqNo)
    End Sub

    <Fact>
    Public Sub LiffeXDP_TwoPacketsComeOutDecoded()
        Dim lbHeartbeat() As Byte = New MsgLiffeXDPHeartbeat().Bytes
        Dim lbResponse() As Byte = New MsgLiffeXDPHeartbeatResponse() With {.SourceID = "SRC1"}.Bytes
        Dim loMsgs = ReceiveTwo("LiffeXDPSocketConnection", Join(lbHeartbeat, lbResponse), lbHeartbeat.Length + 5)
        Assert.IsType(Of MsgLiffeXDPHeartbeat)(loMsgs(0))
        Assert.Equal("SRC1", Assert.IsType(Of MsgLiffeXDPHeartbeatResponse)(loMsgs(1)).SourceID)
    End Sub

    <Fact>
    Public Sub EurexETI_TwoMessagesComeOutDecoded()
        Dim ldtSent As New Date(2024, 3, 4, 5, 6, 7, DateTimeKind.Utc)
        Dim lbNotification() As Byte = New MsgEurexETIHeartbeatNotification() With {.MessageVersion = 50, .SendingTime = ldtSent}.Bytes
        Dim loStream As New IO.MemoryStream()
        Dim loWriter As New IO.BinaryWriter(loStream)
        loWriter.Write(8UI) : loWriter.Write(CUShort(10011)) : loWriter.Write(CUShort(0))
        loWriter.Write(CUInt(8 + lbNotification.Length)) : loWriter.Write(CUShort(10023)) : loWriter.Write(CUShort(0)) : loWriter.Write(lbNotification)
        Dim loMsgs = ReceiveTwo("EurexETISocketConnection", loStream.ToArray(), 8 + 6,
                                Sub(c) CType(c, EurexETISocketConnection).ETIVersion = 5)
        Assert.IsType(Of MsgEurexETIHeartbeat)(loMsgs(0))
        Dim loNotification = Assert.IsType(Of MsgEurexETIHeartbeatNotification)(loMsgs(1))
        Assert.Equal(50S, loNotification.MessageVersion)
        Assert.Equal(ldtSent, loNotification.SendingTime.Value)
    End Sub

    <Fact>
    Public Sub CFEPITCH_TwoUnitsComeOutDecoded()
        Dim lbImage() As Byte = New MsgCFEPITCHSpinOutgoingMessage() With {.Sequence = 1, .PITCHMessage = New MsgCFEPITCHSpinImageAvailable() With {.Sequence = 5}}.Bytes
        Dim lbFinished() As Byte = New MsgCFEPITCHSpinOutgoingMessage() With {.Sequence = 2, .PITCHMessage = New MsgCFEPITCHSpinFinished() With {.Sequence = 9}}.Bytes
        Dim loMsgs = ReceiveTwo("CFEPITCHSpinSocketConnection", Join(lbImage, lbFinished), lbImage.Length + 9)
        Assert.Equal(5UI, Assert.IsType(Of MsgCFEPITCHSpinImageAvailable)(loMsgs(0)).Sequence)
        Assert.Equal(9UI, Assert.IsType(Of MsgCFEPITCHSpinFinished)(loMsgs(1)).Sequence)
    End Sub

    <Fact>
    Public Sub NtKN_TwoMessagesComeOutDecoded()
        Dim lsStatus As String = "{""msg_type"":""STATUS"",""sequence_number"":1,""values"":{""loginID"":""user1"",""status"":""OK"",""feeds"":[""F1"",""F2""]}}"
        Dim lsUpdate As String = "{""msg_type"":""UPDATE"",""sequence_number"":2,""values"":{""data_type"":""INSTRUMENT""}}"
        Dim lsStream As String = String.Format("{0:000000}{1}{2:000000}{3}", lsStatus.Length, lsStatus, lsUpdate.Length, lsUpdate)
        Dim loMsgs = ReceiveTwo("NtKNConnection2", Text.Encoding.UTF8.GetBytes(lsStream), 6 + lsStatus.Length + 10)
        Dim loStatus = Assert.IsType(Of MsgNtKNStatus)(loMsgs(0))
        Assert.Equal("user1", loStatus.LoginID)
        Assert.Equal({"F1", "F2"}, loStatus.Feeds.Cast(Of String)())
        Assert.Equal("INSTRUMENT", Assert.IsType(Of MsgNtKNUpdate)(loMsgs(1)).DataType)
    End Sub

    <Fact>
    Public Sub NtKN_EscapedBackslashesDecodeOnce()
        Dim loMsg = NtKNConnection2.GetMsgXML("{""path"":""C:\\new\\"",""next"":""x""}").FirstChild
        Assert.Equal("C:\new\", loMsg.ChildNodes(0).Attributes("Value").Value)
        Assert.Equal("next", loMsg.ChildNodes(1).Attributes("Key").Value)
    End Sub

End Class
