Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Net
Imports System.Net.Sockets

Namespace T4.T4NameResolver
Public Class NameResolver

  Private Class ReverseDnsCacheEntry
    Public ReadOnly Property MachineName As String
    Public ReadOnly Property Successful As Boolean
    Public ReadOnly Property Created As Date = Date.UtcNow
    Public ReadOnly Property IsValid As Boolean
      Get
        ' An entry is served for five minutes after creation. One created at time t is valid until
        ' just before t + 5 min.
        Return Me.Created.AddMinutes(5) > Date.UtcNow
      End Get
    End Property
    Public Sub New(machineName As String, successful As Boolean)
      Me.MachineName = machineName
      Me.Successful = successful
    End Sub
  End Class

  Private Shared ReadOnly _reverseDnsCache As New ConcurrentDictionary(Of String, ReverseDnsCacheEntry)
  Private Shared ReadOnly _dnsCache As New ConcurrentDictionary(Of String, DNSCacheEntry)

  Private Class DNSCacheEntry
    Public ReadOnly Property HostName As String
    Public ReadOnly Property IPAddresses As IPAddress()
    Public ReadOnly Property Created As Date = Date.UtcNow
    Public ReadOnly Property IsValid As Boolean
      Get
        Return Me.Created.AddMinutes(5) > Date.UtcNow
      End Get
    End Property

    ''' <summary>
    ''' Starting at -1 means the first NextIPAddress call returns the first address.
    ''' </summary>
    Private _currentIndex As Integer = -1

    Public Sub New(hostName As String, ipAddresses As IPAddress())
      Me.HostName = hostName
      Me.IPAddresses = ipAddresses
    End Sub

    Friend Function NextIPAddress() As IPAddress
      If Me.IPAddresses.Length = 0 Then
        Return Nothing
      End If
      SyncLock Me
      Me._currentIndex += 1
      ' Wraps round-robin. With three addresses, successive calls return indexes 0, 1, 2, 0, 1 and
      ' so on.
      If Me._currentIndex >= Me.IPAddresses.Length Then
        Me._currentIndex = 0
      End If
      Return Me.IPAddresses(Me._currentIndex)
      End SyncLock
    End Function
  End Class

  ''' <summary>
  ''' Gets the host name for a given IP address.
  ''' </summary>
  ''' <param name="ipAddress">The incoming (source) IP address.</param>
  ''' <returns>The hostname or machine name or IP address.</returns>
  Public Shared Function GetHostName(ipAddress As String) As String
    ' This blocks the calling thread until the lookup finishes. The awaits inside use
    ' ConfigureAwait(False), so they do not need the caller's context to resume.
    Return GetHostNameAsync(ipAddress).GetAwaiter.GetResult()
  End Function

  ''' <summary>
  ''' Gets the IP addresses of a given DNS name/hostname.
  ''' </summary>
  ''' <param name="nameOrIp">The name or IP address. If an IP Address is passed
  ''' it will be simply returned.</param>
  ''' <returns>The IPAddress.</returns>
  Public Shared Function GetHostIPAddresses(nameOrIp As String) As ReadOnlyCollection(Of IPAddress)
    Return GetHostIPAddressesAsync(nameOrIp).GetAwaiter.GetResult
  End Function

  ''' <summary>
  ''' Gets the IP address of a given DNS name/hostname.
  ''' </summary>
  ''' <param name="nameOrIp">The name or IP address. If an IP Address is passed
  ''' it will be simply returned.</param>
  ''' <returns>The IPAddress.</returns>
  Public Shared Function GetHostIPAddress(nameOrIp As String) As IPAddress
    Return GetHostIPAddressAsync(nameOrIp).GetAwaiter.GetResult
  End Function

  Private Shared Function IsPrivate(ip As IPAddress) As Boolean
    ' The first octet selects the private range, and the second octet narrows the 172 and 192
    ' cases.
    Select Case ip.GetAddressBytes()(0)
      Case 10 ' 10.0.0.0 - 10.255.255.255  
        Return True
      Case 172 ' 172.16.0.0 – 172.31.255.255
        Return ip.GetAddressBytes()(1) >= 16 AndAlso ip.GetAddressBytes()(1) <= 31
      Case 192 ' 192.168.0.0 - 192.168.255.255
        Return ip.GetAddressBytes()(1) = 168
      Case Else
        Return False
    End Select
  End Function

  ''' <summary>
  ''' Gets the IP address of a given DNS name/hostname asynchronously.
  ''' Caches and returns IP addresses in a round-robin fashion.
  ''' </summary>
  ''' <param name="nameOrIp">The name or IP address. If an IP Address is passed
  ''' it will be simply returned.</param>
  ''' <returns>The IPAddress (selected round-robin from cache).</returns>
  Public Shared Async Function GetHostIPAddressAsync(nameOrIp As String) As Task(Of IPAddress)
    Dim cacheEntry = Await GetHostIPAddressesCoreAsync(nameOrIp).ConfigureAwait(False)
    Return cacheEntry.NextIPAddress()
  End Function

  Private Shared Async Function GetHostIPAddressesCoreAsync(nameOrIp As String) As Task(Of DNSCacheEntry)
    '  try from cache
    Dim entry As DNSCacheEntry = Nothing
    ' Expired entries fall through and are overwritten below, not removed.
    If _dnsCache.TryGetValue(nameOrIp, entry) AndAlso entry.IsValid Then
      Return entry
    End If
    ' try parse ip
    Dim ip As IPAddress = Nothing
    ' IP literals skip DNS but are still cached under their own text.
    If IPAddress.TryParse(nameOrIp, ip) Then
      entry = New DNSCacheEntry(nameOrIp, New IPAddress() {ip})
      _dnsCache(nameOrIp) = entry
      Return entry
    End If
    Try
      Dim allAddresses = Await Dns.GetHostAddressesAsync(nameOrIp).ConfigureAwait(False)
      Dim ipv4List As New List(Of IPAddress)()
      For Each addr In allAddresses
        ' Only IPv4 addresses are kept, and DNS order is preserved for round-robin.
        If addr.AddressFamily = AddressFamily.InterNetwork Then
          ipv4List.Add(addr)
        End If
      Next
      Dim ipv4Array = ipv4List.ToArray()
      If ipv4Array.Length = 0 Then
        ' no IPv4 found, fallback to input or empty
        Tracing.Trace($"NameResolver.GetHostIPAddressesCoreAsync(), no IPv4 for '{nameOrIp}', falling back to input")
        ' A name without IPv4 results is cached like a success, so it is not looked up again for
        ' five minutes.
        entry = If(IPAddress.TryParse(nameOrIp, ip),
                    New DNSCacheEntry(nameOrIp, New IPAddress() {ip}),
                    New DNSCacheEntry(nameOrIp, New IPAddress() {}))
        _dnsCache(nameOrIp) = entry
        Return entry
      End If
      entry = New DNSCacheEntry(nameOrIp, ipv4Array)
      _dnsCache(nameOrIp) = entry
      Return entry
    Catch ex As Exception
      Tracing.Trace($"NameResolver.GetHostIPAddressesCoreAsync(), error resolving '{nameOrIp}', falling back to input: {ex}")
      ' Resolution errors are cached too, so a failing name is retried at most once per five
      ' minutes.
      entry = If(IPAddress.TryParse(nameOrIp, ip),
                  New DNSCacheEntry(nameOrIp, New IPAddress() {ip}),
                  New DNSCacheEntry(nameOrIp, New IPAddress() {}))
      _dnsCache(nameOrIp) = entry
      Return entry
    End Try
  End Function

  ''' <summary>
  ''' Gets the host name for a given IP address.
  ''' </summary>
  ''' <param name="ipAddress">The incoming (source) IP address.</param>
  ''' <returns>The hostname or machine name or IP address.</returns>
  Public Shared Async Function GetHostNameAsync(ipAddress As String) As Task(Of String)
    ' try from cache
    Dim existing As ReverseDnsCacheEntry = Nothing
    If _reverseDnsCache.TryGetValue(ipAddress, existing) Then
      ' cached and not expired; return immediately
      If Not existing.IsValid Then
        ' cached but expired; trigger asynchronous refresh
        _reverseDnsCache(ipAddress) = New ReverseDnsCacheEntry(existing.MachineName, False)
        ' Fire-and-forget: this call returns the old name at once, and the refreshed name is used
        ' only by later calls.
        Task.Run(Async Function()
                   Try
                     Dim refreshed = Await GetHostNameCoreAsync(ipAddress).ConfigureAwait(False)
                     _reverseDnsCache(ipAddress) = New ReverseDnsCacheEntry(refreshed.Item1, refreshed.Item2)
                   Catch ex As Exception
                     Tracing.ErrorTrace($"NameResolver.GetHostNameAsync(), Error refreshing cache for '{ipAddress}': {ex}")
                   End Try
                 End Function)
      End If
      Return existing.MachineName
    End If
    ' only private addresses are looked up; everything else is returned as is
    Dim ip As IPAddress = Nothing
    ' Unparsable text, broadcast, any, and non-private addresses are cached as themselves and
    ' never sent to DNS.
    If Not System.Net.IPAddress.TryParse(ipAddress, ip) OrElse ip.Equals(System.Net.IPAddress.Broadcast) OrElse ip.Equals(System.Net.IPAddress.Any) OrElse Not IsPrivate(ip) Then
      existing = New ReverseDnsCacheEntry(ipAddress, True)
      _reverseDnsCache(ipAddress) = existing
      Return ipAddress
    End If
    ' continue to dns and cache
    Dim entry = Await GetHostNameCoreAsync(ipAddress).ConfigureAwait(False)
    existing = New ReverseDnsCacheEntry(entry.Item1, entry.Item2)
    _reverseDnsCache(ipAddress) = existing
    Return existing.MachineName
  End Function

  Private Shared Async Function GetHostNameCoreAsync(nameOrIp As String) As Task(Of (String, Boolean))
    Try
      Dim entry = Await Dns.GetHostEntryAsync(nameOrIp).ConfigureAwait(False)
      If entry IsNot Nothing AndAlso Not String.IsNullOrEmpty(entry.HostName) Then
        ' Only the first label is kept, for example "pc1.lan.example" becomes "pc1".
        Dim computerName = entry.HostName.Split("."c)(0)
        Return (computerName, True)
      End If
    Catch ex As Exception
      Tracing.Trace($"NameResolver.GetHostNameCoreAsync(), failed resolving '{nameOrIp}', falling back to input: {ex}")
    End Try
    ' A failed lookup returns the input address as the name, still flagged successful.
    Return (nameOrIp, True)
  End Function


  ''' <summary>
  ''' Gets the IP addresses of a given DNS name/hostname asynchronously.
  ''' </summary>
  Public Shared Async Function GetHostIPAddressesAsync(nameOrIp As String) As Task(Of ReadOnlyCollection(Of IPAddress))
    Dim entry = Await NameResolver.GetHostIPAddressesCoreAsync(nameOrIp).ConfigureAwait(False)
    ' This returns a read-only view over the cached array, and it reflects that entry until the
    ' entry is replaced.
    Return Array.AsReadOnly(entry.IPAddresses)
  End Function

End Class
End Namespace
