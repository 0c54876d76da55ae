Imports System.Net.Sockets
Imports T4.Messages


Namespace T4.Connections

#Region "CFE PITCH Socket Connections"
    ''' ---------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The CFEPITCH Spin Socket Connection connects to a CFE PITCH Spin server and sends
    ''' prebuilt PITCH messages.
    ''' </summary>
    ''' ---------------------------------------------------------------------------------------------
    Public Class CFEPITCHSpinSocketConnection
        Inherits BaseSocketConnection

        Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, _
                       ByVal pbUseReceiveQueue As Boolean)
            ' The two numeric arguments are passed to the base class unchanged and are the same
            ' for every non-SSL venue connection in this namespace except FIX.
            MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue, 250000, 100000)

            Me.Batching = Connection.BatchSetting.None

        End Sub

        ''' ------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Send a prebuilt PITCH message to the server.
        ''' </summary>
        ''' <param name="poMessage">The message to send.</param>
        ''' ------------------------------------------------------------------------------------------
        Protected Overrides Function OnSendMessage(ByVal poMessage As Messages.Message) As Boolean

            Try
                ' The bytes are sent as they are, with no framing added, so the message must
                ' already be a complete PITCH packet.
                Dim lpbyPacket() As Byte = poMessage.Bytes

                Return Me.OnSendMessageImp(lpbyPacket)
            Catch eConvert As InvalidCastException
                Tracing.ErrorTrace("CFEPITCHSpinSocketConnection.OnSendMessage(), [{0}], Message type {1} ({2}) failed to cast to MsgCFEPITCH. This connection can only send/recieve PITCH messages.", Me.GetDescription, poMessage.MessageType, poMessage.GetType)
                ' Either failure disconnects. The function then returns False, the Visual Basic
                ' default for a Boolean function that has no Return.
                Me.StandardDisconnectOnError("CFEPITCHSpinSocketConnection.OnSendMessage()", "Error", eConvert)

            Catch ex As Exception
                Me.StandardDisconnectOnError("CFEPITCHSpinSocketConnection.OnSendMessage()", "Error", ex)
            End Try
        End Function

    End Class

#End Region


End Namespace
