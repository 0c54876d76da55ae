Imports T4.Messages
Imports System.Configuration
Imports System.IO.Compression

Namespace T4.Connections
  ''' <summary>
  ''' Base for listening servers: holds its config and the wanted listening state, and raises
  ''' connection events for subclasses.
  ''' </summary>
  Public MustInherit Class ConnectionSvr
    Implements IDisposable

#Region "Public Interface"

    Public Event Connection(ByVal poConnectionSvr As ConnectionSvr, ByVal poConnection As Connection)
    Public Event ConnectionError(ByVal poConnectionSvr As ConnectionSvr, ByRef Description As String, ByRef Source As String)

    Public MustOverride ReadOnly Property IsListening() As Boolean
    Protected MustOverride Function OnListen() As Boolean
    Protected MustOverride Sub OnStopListening()
#End Region

#Region " Member Variables "
    Private moConfig As ConnectionSvrConfiguration.ConnectionServer
    Private mbShouldBeListening As Boolean
#End Region

    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer)
      moConfig = poConfig
    End Sub

    ' Dispose methods
    Public Sub Dispose() Implements IDisposable.Dispose
      Try

        StopListening()
      Catch ex As Exception

      End Try


    End Sub

    Public Function StartListening() As Boolean
      Try
        ' The flag records intent even if OnListen fails or throws; an exception makes the result
        ' False.
        mbShouldBeListening = True
        Return OnListen()
      Catch ex As Exception
        Trace.WriteLine("ConnectionSvr::StartListening Error: " + ex.ToString(), "Error")
      End Try
    End Function
    Public Sub StopListening()
      Try
        mbShouldBeListening = False
        OnStopListening()
      Catch ex As Exception

      End Try
    End Sub

    Public ReadOnly Property ShouldBeListening() As Boolean
      Get
        Return mbShouldBeListening
      End Get
    End Property

    Protected Sub RaiseConnection(ByVal poConnection As Connection)
      RaiseEvent Connection(Me, poConnection)
    End Sub
    ''' <summary>
    ''' The arguments go ByRef, so changes made by handlers reach the caller.
    ''' </summary>
    Protected Sub RaiseConnectionError(ByRef Description As String, ByRef Source As String)
      RaiseEvent ConnectionError(Me, Description, Source)
    End Sub

    Public ReadOnly Property Config() As ConnectionSvrConfiguration.ConnectionServer
      Get
        Return moConfig
      End Get
    End Property

    ''' <summary>
    ''' The type is matched case-insensitively; an unknown type is traced and Nothing is returned,
    ''' which callers must check.
    ''' </summary>
    Public Shared Function CreateConnectionSvr(ByVal poConSvr As ConnectionSvrConfiguration.ConnectionServer) As ConnectionSvr
      Dim loConSvr As ConnectionSvr = Nothing

      Select Case UCase(poConSvr("Type"))
        Case UCase("SocketConnectionSvr")
          loConSvr = New SocketConnectionSvr(poConSvr)
        Case UCase("SocketConnectionRawSvr")
          loConSvr = New SocketConnectionRawSvr(poConSvr)
        Case UCase("FIXSSLConnectionSvr")
          loConSvr = New FIXSSLConnectionSvr(poConSvr)
        Case UCase("SSLConnectionSvr")
          loConSvr = New SSLConnectionSvr(poConSvr)
        Case UCase("SSLConnectionRawSvr")
          loConSvr = New SSLConnectionRawSvr(poConSvr)
        Case UCase("WebTestConnectionSvr")
          loConSvr = New WebTestConnectionSvr(poConSvr)
        Case UCase("WebRedirectConnectionSvr")
          loConSvr = New WebRedirectConnectionSvr(poConSvr)
        Case Else
          Trace.WriteLine("ConnectionSvr::CreateConnectionSvr Error: Type [" + poConSvr("Type") + "] not recognised", "Error")
      End Select
      Return loConSvr
    End Function

  End Class


End Namespace
