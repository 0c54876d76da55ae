Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports T4
Imports T4.Connections
Imports T4.Messages

''' <summary>068: a message framed by SocketConnection crosses a real loopback socket and is read back.</summary>
Public Class SocketConnectionTests

    <Fact>
    Public Sub SocketConnection_FramesMessageAcrossLoopback()
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim liPort As Integer = CType(loListener.LocalEndpoint, IPEndPoint).Port
        Dim loClient As Connection = Nothing
        Dim loServer As Connection = Nothing
        Try
            Dim loConfig As New Hashtable From {{"Type", "SocketConnection"}, {"HostAddress", "127.0.0.1:" & liPort}, {"Timer", "1000"}}
            loClient = Connection.CreateConnection(loConfig, False)
            Assert.IsType(Of SocketConnection)(loClient)
            loClient.ReadyForMessages = True
            loClient.Connect()

            Dim loAccept = loListener.AcceptSocketAsync()
            Assert.True(loAccept.Wait(TimeSpan.FromSeconds(60)), "the client did not connect")
            Dim loReceived As New BlockingCollection(Of Message)
            loServer = New SocketConnection(loAccept.Result, New ConnectionSvrConfiguration.ConnectionServer(loConfig), False)
            AddHandler loServer.Message, Sub(c, m) loReceived.Add(m)
            loServer.ReadyForMessages = True

            Dim ldtWait As Date = Date.UtcNow.AddSeconds(60)
            While Not loClient.IsConnected AndAlso Date.UtcNow < ldtWait
                Threading.Thread.Sleep(20)
            End While
            Assert.True(loClient.IsConnected)

            Dim loLogin As New MsgLogin() With {.Firm = "FirmA", .Username = "user1", .Password = "secret", .AppName = "SocketTest",
                .AppLicense = Guid.Empty.ToString(), .NewPassword = "", .Mode = LoginMode.Login}
            Assert.True(loClient.SendMessage(loLogin))

            Dim loMsg As Message = Nothing
            Assert.True(loReceived.TryTake(loMsg, TimeSpan.FromSeconds(10)), "no message arrived")
            Dim loBack = Assert.IsType(Of MsgLogin)(loMsg)
            Assert.Equal("FirmA", loBack.Firm)
            Assert.Equal("user1", loBack.Username)
            Assert.Equal("secret", loBack.Password)
            Assert.Equal("SocketTest", loBack.AppName)
        Finally
            If loClient IsNot Nothing Then loClient.Disconnect() : loClient.Dispose()
            If loServer IsNot Nothing Then loServer.Disconnect() : loServer.Dispose()
            loListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SocketConnection_DropsLinkOnNegativeDataLength()
        Dim loListener As New TcpListener(IPAddress.Loopback, 0)
        loListener.Start()
        Dim loPeer As New TcpClient()
        Dim loServer As Connection = Nothing
        Try
            Dim loConfig As New Hashtable From {{"Type", "SocketConnection"}, {"Timer", "1000"}, {"MaxPendingHeartbeats", "0"}}
            loPeer.Connect(IPAddress.Loopback, CType(loListener.LocalEndpoint, IPEndPoint).Port)
            Dim loAccept = loListener.AcceptSocketAsync()
            Assert.True(loAccept.Wait(TimeSpan.FromSeconds(60)), "the peer did not connect")
            Dim loDropped As New Threading.ManualResetEventSlim(False)
            loServer = New SocketConnection(loAccept.Result, New ConnectionSvrConfiguration.ConnectionServer(loConfig), False)
            AddHandler loServer.Disconnected, Sub() loDropped.Set()
            loServer.ReadyForMessages = True

            ' A whole header whose data length is -5, then four more bytes.
            Dim loFrame As New IO.MemoryStream()
            Dim loWriter As New IO.BinaryWriter(loFrame)
            loWriter.Write(Text.Encoding.ASCII.GetBytes("8=T4|")) : loWriter.Write(0L) : loWriter.Write(0S) : loWriter.Write(0S) : loWriter.Write(-5) : loWriter.Write(0)
            loPeer.GetStream().Write(loFrame.ToArray(), 0, CInt(loFrame.Length))

            Assert.True(loDropped.Wait(TimeSpan.FromSeconds(30)), "the link was not dropped")
        Finally
            If loServer IsNot Nothing Then loServer.Disconnect() : loServer.Dispose()
            loPeer.Close()
            loListener.Stop()
        End Try
    End Sub
End Class
