Imports System.Text
Imports System.Management
Imports System.Security.Cryptography

Namespace T4

''' <summary>
''' Fingerprint Class
''' This class is used to produce a hash string from various hardware identifiers
''' In particular we use it to generate a unique serial number based on details of this
''' computers processor, BIOS and base board
''' </summary>
Public Class FingerPrint

  ''' <summary>
  ''' Empty means not yet computed or the last attempt failed, so Value tries again on every call
  ''' while it stays empty.
  ''' </summary>
  Private Shared msfingerPrint As String = String.Empty
  ''' <summary>Synchronization object used to control one thread at a time being within locks</summary>
  Private Shared ReadOnly moSyncLockFingerPrint As New SyncController("FingerPrint")

  ''' <summary>
  ''' Nothing means not yet decided. Once it holds True or False, IsVirtualMachine never queries
  ''' again.
  ''' </summary>
  Private Shared mbIsVirtualMachine As Boolean? = Nothing
  ''' <summary>Synchronization object used to control one thread at a time being within locks</summary>
  Private Shared ReadOnly moSyncLockVirtualMachine As New SyncController("VirtualMachine")
#Region " Public Methods"

  ''' <summary>Method to obtain the fingerprint id for this system</summary>
  ''' <returns>The id string, read only</returns>
  ''' <remarks>
  ''' Will generate a fingerprint if not already generated.
  ''' </remarks>
  Public Shared Function Value() As String
    ' The lock is held across all the WMI reads, so only one caller builds the fingerprint and
    ' later callers get the cached string.
    moSyncLockFingerPrint.EnterLock(NameOf(FingerPrint))
    Try
      If String.IsNullOrEmpty(msfingerPrint) Then
        Trace.WriteLine($"{NameOf(FingerPrint)}::{NameOf(FingerPrint)} Starting")
        Dim loDuration As New PerformanceTimer(True)
        ' The labels and line feeds are part of the hashed text, so changing them changes every
        ' fingerprint. A part with no value adds an empty string rather than failing.
        Dim s As String = "CPU >> " + cpuId() + vbLf + "BIOS >> " + biosId() + vbLf + "BASE >> " + baseId()
        msfingerPrint = GetHash(s)
        Trace.WriteLine($"{NameOf(FingerPrint)}::{NameOf(FingerPrint)} duration: {loDuration.StopMilliseconds():#,##0.0}ms")
      End If
    Catch ex As Exception
      Trace.WriteLine($"{NameOf(FingerPrint)}::{NameOf(FingerPrint)} Error generating fingerprint: {ex.ToString()}", "Error")
      ' On failure callers get an empty string instead of an exception, and the next call retries.
      msfingerPrint = ""
    Finally
      moSyncLockFingerPrint.ExitLock(NameOf(FingerPrint))
    End Try
    Return msfingerPrint
  End Function

  ''' <summary>Calculate the fingerprint on a background thread</summary>
  ''' <remarks>
  ''' Considers the machine to be vertual if we dont get a result back
  ''' </remarks>
  Public Shared Sub CalcFingerPrint(Optional pbBackground As Boolean = True, Optional pbVM As Boolean = True)
    If pbBackground Then
      ' pbVM travels as the boxed state object and is read back with CBool in CalcFingerPrintImp.
      System.Threading.ThreadPool.QueueUserWorkItem(New System.Threading.WaitCallback(AddressOf CalcFingerPrintImp), pbVM)
    Else
      CalcFingerPrintImp(pbVM)
    End If
  End Sub
  ''' <summary>Calculate the fingerprint, used as a thread start function, state object is a boolean to say if we are to test for a VM</summary>
  Private Shared Sub CalcFingerPrintImp(state As Object)
    Value()
    ' When VM detection is skipped the cached result is set to False, so later IsVirtualMachine
    ' calls return False without querying.
    If CBool(state) Then
      IsVirtualMachine()
    Else
      mbIsVirtualMachine = False
    End If
  End Sub

#End Region

#Region " Private methods"

  ''' <summary>MD5 Hash function</summary>
  ''' <param name="s">Input string</param>
  ''' <returns>Hashed String</returns>
  Private Shared Function GetHash(s As String) As String
    ' ASCII encoding turns any non-ASCII character in a WMI value into '?' before hashing.
    Return GetHexString(New MD5CryptoServiceProvider().ComputeHash(New ASCIIEncoding().GetBytes(s)))
  End Function

  ''' <summary>Convert a byte array to an Alphanumeric string</summary>
  ''' <param name="bt">Byte Array</param>
  ''' <returns>String</returns>
  Private Shared Function GetHexString(bt As Byte()) As String
    Dim s As String = String.Empty
    For i As Integer = 0 To bt.Length - 1
      Dim b As Byte = bt(i)
      Dim n, n1, n2 As Integer
      n = CInt(b)
      ' n1 is the low nibble and n2 the high nibble. The high nibble is written first, so byte
      ' 0xAF gives "AF". &H41 makes the letters uppercase.
      n1 = n And 15
      n2 = (n >> 4) And 15
      If n2 > 9 Then
        s += ChrW(n2 - 10 + &H41).ToString()
      Else
        s += n2.ToString()
      End If
      If n1 > 9 Then
        s += ChrW(n1 - 10 + &H41).ToString()
      Else
        s += n1.ToString()
      End If
      ' A dash follows every second byte except the last, so 16 bytes give 8 groups of 4
      ' characters: 39 characters in all.
      If (i + 1) <> bt.Length AndAlso (i + 1) Mod 2 = 0 Then
        s += "-"
      End If
    Next
    Return s
  End Function

  ''' <summary>Return the first available hardware identifier</summary>
  ''' <param name="wmiClass">
  ''' The WMI Class, e.g. "Win32_Processor", "Win32_BIOS", "Win32_BaseBoard"
  ''' </param>
  ''' <param name="wmiProperty">
  ''' WMI Property, e.g. "UniqueId", "ProcessorId", "Name", "Manufacturer"
  ''' </param>
  ''' <returns></returns>
  Private Shared Function identifier(wmiClass As String, wmiProperty As String) As String
    Dim result As String = ""
    Using mc As New ManagementClass(wmiClass)
    Using moc As ManagementObjectCollection = mc.GetInstances()
    For Each mo As ManagementObject In moc
      ' The first non-null value wins and later instances are ignored. An empty result means no
      ' instance had the property or every read threw.
      If result = "" Then
        Try
          If mo(wmiProperty) IsNot Nothing Then
            result = mo(wmiProperty).ToString()
          End If
        Catch
        End Try
      End If
    Next
    End Using
    End Using
    Return result
  End Function

  ''' <summary>Get the CPU ID Information</summary>
  ''' <returns>Alphanumeric string, empty if not available</returns>
  Private Shared Function cpuId() As String
    ' The order is UniqueId, then ProcessorId, then Name (or Manufacturer) plus MaxClockSpeed. The
    ' source that wins decides the hash, so reordering changes fingerprints.
    Dim retVal As String = identifier("Win32_Processor", "UniqueId")
    If retVal = "" Then
      retVal = identifier("Win32_Processor", "ProcessorId")
      If retVal = "" Then
        retVal = identifier("Win32_Processor", "Name")
        If retVal = "" Then
          retVal = identifier("Win32_Processor", "Manufacturer")
        End If
        ' Clock speed is appended only on the name or manufacturer fallback.
        retVal += identifier("Win32_Processor", "MaxClockSpeed")
      End If
    End If
    Return retVal
  End Function

  ''' <summary>Get the BIOS data</summary>
  ''' <returns>Alphanumeric string, empty if not available</returns>
  Private Shared Function biosId() As String
    Return (identifier("Win32_BIOS", "Manufacturer") + identifier("Win32_BIOS", "SerialNumber"))
  End Function

  ''' <summary>Get the Base Board ID</summary>
  ''' <returns>Alphanumeric string, empty if not available</returns>
  Private Shared Function baseId() As String
    Return (identifier("Win32_BaseBoard", "Model") + identifier("Win32_BaseBoard", "Manufacturer") + identifier("Win32_BaseBoard", "Name") + identifier("Win32_BaseBoard", "SerialNumber"))
  End Function

  ''' <summary>Return whether we are running on a VM or on a Real Machine</summary>
  ''' <returns>True if we detect a VM</returns>
  Public Shared Function IsVirtualMachine() As Boolean
    ' If the lock is not obtained, detection is skipped and the cached value is returned, or False
    ' if there is none.
    If moSyncLockVirtualMachine.TryEnterLock(NameOf(IsVirtualMachine)) Then
      Try
        If Not mbIsVirtualMachine.HasValue Then
          Trace.WriteLine($"{NameOf(FingerPrint)}::{NameOf(IsVirtualMachine)} Starting")
          Dim loDuration As New PerformanceTimer(True)
          ' Set before the scan so that a scan which finds nothing caches False.
          mbIsVirtualMachine = False
          ' Only the listed classes that exist on this machine are probed. A class that is not
          ' present is never visited.
          Using moSearch As New ManagementObjectSearcher("Select * from meta_class") ' All WMI classes
          Using loClasses As ManagementObjectCollection = moSearch.Get
          For Each manObj As ManagementObject In loClasses
            Dim namespaceProperty As PropertyData = manObj.Properties("__CLASS") ' meta_class is the meta class of everything - need to route down to the individual namespace, e.g. method, property level
            If namespaceProperty.Type = CimType.String Then
              Dim sClass As String = CStr(namespaceProperty.Value)

              ' Specific management classes containing VM identifiers
              Select Case sClass
                Case "Win32_ComputerSystem", "Win32_DiskDrive", "Win32_CDROMDrive", "Win32_BIOS", "Win32_BaseBoard", "Win32_NetworkAdapter", "MSFT_NetAdapter", "Win32_VideoController"
                  If CheckForVMIdentifiers(sClass) Then
                    mbIsVirtualMachine = True
                    ' The first match ends the scan.
                    Exit For
                  End If
              End Select
            End If
          Next
          End Using
          End Using
          Trace.WriteLine($"{NameOf(FingerPrint)}::{NameOf(IsVirtualMachine)} duration: {loDuration.StopMilliseconds():#,##0.0}ms")
        End If
      Catch ex As Exception
        Trace.WriteLine($"{NameOf(FingerPrint)}::{NameOf(IsVirtualMachine)} Error determining virtual machine: {ex.ToString()}", "Error")
        'Assume this is a VM if we cant tell because of a problem reading it
        mbIsVirtualMachine = True
      Finally
        moSyncLockVirtualMachine.ExitLock(NameOf(IsVirtualMachine))
      End Try
    Else
      Trace.WriteLine($"{NameOf(FingerPrint)}::{NameOf(IsVirtualMachine)} Timeout obtaining lock", "Warning")
    End If
    ' Still Nothing only when the lock was not obtained and nothing is cached yet. That case
    ' reports False.
    If mbIsVirtualMachine.HasValue Then
      Return mbIsVirtualMachine.Value
    Else
      Return False
    End If
  End Function

  ''' <summary>Run a WMI query to detect hardware named like a VM</summary>
  ''' <param name="psManagementClass">WMI ManagementClass to run query against</param>
  Private Shared Function CheckForVMIdentifiers(psManagementClass As String) As Boolean
    Try
      Using loSearch As New ManagementObjectSearcher("Select * from " + psManagementClass)
      Using loResults As ManagementObjectCollection = loSearch.Get
      For Each lo As ManagementObject In loResults
        For Each loProp As PropertyData In lo.Properties
          ' Only string-typed properties are examined. String arrays are checked element by
          ' element.
          If loProp.Type = CimType.String Then
            ' Check for a VM identifiers as a string, e.g. "VMWARE" etc.
            Try
              Dim loValue As Object = lo(loProp.Name)
              If IsArray(loValue) Then
                ' Any exception here is traced, and the loop moves on to the next property.
                For Each lsValue As String In DirectCast(loValue, String())
                  If HasVMIdentifier(lsValue, psManagementClass, loProp.Name) Then
                    Return True
                  End If
                Next
              ElseIf loValue IsNot Nothing Then
                If HasVMIdentifier(CStr(loValue), psManagementClass, loProp.Name) Then
                  Return True
                End If
              End If
            Catch ex As Exception
              Trace.WriteLine(ex.ToString())
            End Try
          End If
        Next
      Next
      End Using
      End Using
    Catch oME As ManagementException
      'Do Nothing
    Catch ex As Exception
      ' Any failure reading the class counts as no VM identifier found.
      Trace.WriteLine($"{NameOf(FingerPrint)}::{NameOf(CheckForVMIdentifiers)} [{psManagementClass}] Error: {ex.ToString()}")
    End Try
    Return False
  End Function

  Private Shared Function HasVMIdentifier(psValue As String, psManagementClass As String, psPropertyName As String) As Boolean
    ' Matching is a case-insensitive substring test, so "VMware Virtual Platform" matches, and so
    ' does any value that merely contains "xen".
    Dim lsValue As String = psValue.ToLower()
    Dim lbIsVM As Boolean = False
    If lsValue.Contains("vmware") Then
      lbIsVM = True
    ElseIf lsValue.Contains("virtualbox") Then
      lbIsVM = True
    ElseIf lsValue.Contains("vbox") Then
      'Beta versions of Virtualbox return "vbox", final release returns the full name virtualbox
      lbIsVM = True
    ElseIf lsValue.Contains("virtual pc") Then
      lbIsVM = True
    ElseIf lsValue.Contains("virtualpc") Then
      lbIsVM = True
    ElseIf lsValue.Contains("vmware") Then
      lbIsVM = True
    ElseIf lsValue.Contains("qemu") Then
      lbIsVM = True
    ElseIf lsValue.Contains("xen") Then
      lbIsVM = True
    ElseIf lsValue.Contains("parallels") Then
      lbIsVM = True
    End If
    If lbIsVM Then
      ' The lowered value is traced, not the original.
      Trace.WriteLine($"{NameOf(FingerPrint)}::{NameOf(HasVMIdentifier)} [{psManagementClass}], [{psPropertyName}], [{lsValue}]")
    End If
    Return lbIsVM
  End Function

#End Region

End Class

End Namespace
