' Holds the connection server settings, built from the element children of an XML node or added
' one at a time, and orders those servers by internet provider. Each ConnectionServer keeps its
' settings as strings in a Hashtable, and every constructor fills it with the same keys and
' defaults; callers read the settings by key. GetRandomizedBestInternetProviderList groups servers
' by their InternetProvider value. It emits the groups in the order BestInternetProvider reports,
' then appends every group that order does not name. GetEnumerator lets For Each walk the servers
' directly, as ConnectionSvrList.Init does.
Imports System.Collections.Generic
Imports Microsoft.VisualBasic
Imports System

Namespace T4.Connections
    Public Class ConnectionSvrConfiguration

        ''' <summary>
        ''' Starts empty; servers are then added through Add.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Reads one ConnectionServer per element child of poNode, in document order.
        ''' </summary>
        Public Sub New(ByVal poNode As Xml.XmlNode)
            MyBase.New()
            LoadConnections(poNode)
        End Sub

        Private Sub LoadConnections(ByVal poNode As Xml.XmlNode)
            ' Comments, text and whitespace children are skipped, so only element nodes become
            ' servers, and each element's name becomes that server's Description.
            For Each oNode As Xml.XmlNode In poNode.ChildNodes
                If oNode.NodeType = Xml.XmlNodeType.Element Then
                    Dim oConnection As New ConnectionSvrConfiguration.ConnectionServer(oNode)
                    moList.Add(oConnection)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Creates a server with every setting at its default and appends it; the caller can then
        ''' override settings through ConnectionServer.Add on the returned object.
        ''' </summary>
        Public Function Add( _
            ByVal psDescription As String, _
            ByVal pbEnabled As Boolean) As ConnectionSvrConfiguration.ConnectionServer

            Dim oConnection As New ConnectionServer(psDescription, pbEnabled)
            moList.Add(oConnection)
            Return oConnection
        End Function

        ''' <summary>
        ''' Backing list in insertion order; LoadConnections and Add append to it, and the indexer,
        ''' enumerator and ordering method read it.
        ''' </summary>
        Private moList As New List(Of ConnectionSvrConfiguration.ConnectionServer)
        Default Public ReadOnly Property Item(ByVal index As Integer) As ConnectionSvrConfiguration.ConnectionServer
            Get
                ' An out-of-range index does not throw: with 3 servers, index 5 traces an error
                ' and returns item 0, and with no servers it returns Nothing, so callers must
                ' check for Nothing.
                Try
                    Return moList.Item(index)
                Catch ex As Exception
                    If moList.Count > 0 Then
                        Trace.WriteLine(String.Format("ConnectionSvrConfiguration::Item Error accessing item [{0}], Count [{1}], returning item 0 instead, Error: {2}", index, moList.Count, ex.ToString), "Error")
                        Return moList.Item(0)

                    Else
                        Trace.WriteLine(String.Format("ConnectionSvrConfiguration::Item Error accessing item [{0}], Count [{1}], returning nothing, Error: {2}", index, moList.Count, ex.ToString), "Error")
                        Return Nothing
                    End If
                End Try
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moList.Count
            End Get
        End Property

        ''' <summary>
        ''' Exposes the list's enumerator so For Each can iterate this class even though it does not
        ''' implement IEnumerable.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator
            Return moList.GetEnumerator()
        End Function

        ''' <summary>
        ''' Returns every server exactly once, ordered by provider preference.
        ''' </summary>
        Public Function GetRandomizedBestInternetProviderList() As List(Of ConnectionSvrConfiguration.ConnectionServer)

            Trace.WriteLine(NameOf(ConnectionSvrConfiguration) & "::" & NameOf(GetRandomizedBestInternetProviderList), "T4Connection")

            Dim oRet As New List(Of ConnectionSvrConfiguration.ConnectionServer)

            Dim oDict As New Dictionary(Of String, RandomArrayList(Of ConnectionSvrConfiguration.ConnectionServer))
            For Each oItem In moList
                ' Keys are the lower-cased InternetProvider value, and a Nothing value is mapped
                ' to the empty string, so all servers without a provider share one group.
                Dim oIPName As String = If(oItem.Item("InternetProvider"), "").ToLower
                Dim oIPList As RandomArrayList(Of ConnectionSvrConfiguration.ConnectionServer) = Nothing
                If oDict.TryGetValue(oIPName, oIPList) = False Then
                    oIPList = New RandomArrayList(Of ConnectionSvrConfiguration.ConnectionServer)
                    oDict.Add(oIPName, oIPList)
                End If
                oIPList.Add(oItem)
            Next

            ' Provider order comes from BestInternetProvider, and each entry's Name is used as is
            ' to look up the group key.
            Dim oBIPList = BestInternetProvider.GetInternetProviderList(False)

            Dim oUsedIPList As New List(Of String)
            ' Example: servers A and B have provider x, C has y and D has none, and the provider
            ' list is y then x. The result is C, then A and B, then D from the unused pass. A
            ' listed provider with no servers adds nothing but is still marked used.
            For Each oIP In oBIPList
                Dim oIPList As RandomArrayList(Of ConnectionSvrConfiguration.ConnectionServer) = Nothing
                If oDict.TryGetValue(oIP.Name, oIPList) = True Then
                    oRet.AddRange(oIPList)
                End If
                oUsedIPList.Add(oIP.Name)
            Next

            ' Groups the provider list did not name, including the empty-provider group, are
            ' merged into one RandomArrayList and placed after all preferred groups.
            Dim oUnusedList As New RandomArrayList(Of ConnectionSvrConfiguration.ConnectionServer)
            For Each oKV In oDict
                If oUsedIPList.Contains(oKV.Key) = False Then
                    For Each oItem In oKV.Value
                        oUnusedList.Add(oItem)
                    Next
                End If
            Next
            oRet.AddRange(oUnusedList)

            ' Each server appears here through its ToString, as [Description, InternetProvider].
            Trace.WriteLine(NameOf(ConnectionSvrConfiguration) & "::" & NameOf(GetRandomizedBestInternetProviderList) & ": " & String.Join(", ", oRet), "T4Connection")

            Return oRet

        End Function

        ''' <summary>
        ''' One server's settings: a Description, an Enabled flag and a string-keyed table of
        ''' settings.
        ''' </summary>
        Public Class ConnectionServer

            Public ReadOnly Description As String
            Public ReadOnly Enabled As Boolean
            ''' <summary>
            ''' Every constructor fills the same key set, so Item(key) finds each standard setting
            ''' however the server was made.
            ''' </summary>
            Private moHash As System.Collections.Hashtable = New System.Collections.Hashtable

            ''' <summary>
            ''' Builds from a dictionary; Description is a new upper-case GUID and Enabled is always
            ''' True, because neither is read from the dictionary.
            ''' </summary>
            Public Sub New( _
                ByVal poConfig As System.Collections.IDictionary)
                MyBase.New()
                '<Node Enabled="True">
                Description = System.Guid.NewGuid.ToString.ToUpper
                Enabled = True

                ' A missing key or blank value converts to an empty string and falls back to the
                ' default shown, so a dictionary with no Timer entry gives "30000".
                moHash.Add("Type", CStr(IIf(CStr(poConfig("Type")) <> "", poConfig("Type"), "SSLConnection")))
                moHash.Add("HostAddress", CStr(IIf(CStr(poConfig("HostAddress")) <> "", poConfig("HostAddress"), "")))
                moHash.Add("Compress", CStr(IIf(CStr(poConfig("Compress")) <> "", poConfig("Compress"), "False")))
                moHash.Add("Timer", CStr(IIf(CStr(poConfig("Timer")) <> "", poConfig("Timer"), "30000")))
                moHash.Add("MaxPendingHeartbeats", CStr(IIf(CStr(poConfig("MaxPendingHeartbeats")) <> "", poConfig("MaxPendingHeartbeats"), "3")))
                moHash.Add("MaxNotReadyMessages", CStr(IIf(CStr(poConfig("MaxNotReadyMessages")) <> "", poConfig("MaxNotReadyMessages"), "100")))

                moHash.Add("Log", CStr(IIf(CStr(poConfig("Log")) <> "", poConfig("Log"), "False")))
                moHash.Add("LogPath", CStr(IIf(CStr(poConfig("LogPath")) <> "", poConfig("LogPath"), "")))
                moHash.Add("LogMaxFileSize", CStr(IIf(CStr(poConfig("LogMaxFileSize")) <> "", poConfig("LogMaxFileSize"), "5")))
                moHash.Add("LogCompress", CStr(IIf(CStr(poConfig("LogCompress")) <> "", poConfig("LogCompress"), "False")))
                moHash.Add("LogOrders", CStr(IIf(CStr(poConfig("LogOrders")) <> "", poConfig("LogOrders"), "False")))
                moHash.Add("LogAccounts", CStr(IIf(CStr(poConfig("LogAccounts")) <> "", poConfig("LogAccounts"), "False")))
                moHash.Add("LogDepth", CStr(IIf(CStr(poConfig("LogDepth")) <> "", poConfig("LogDepth"), "False")))
                moHash.Add("LogMisc", CStr(IIf(CStr(poConfig("LogMisc")) <> "", poConfig("LogMisc"), "False")))

                moHash.Add("MaxReceiveQueueDelay", CStr(IIf(CStr(poConfig("MaxReceiveQueueDelay")) <> "", poConfig("MaxReceiveQueueDelay"), "30000")))
                moHash.Add("MaxSendQueueDelay", CStr(IIf(CStr(poConfig("MaxSendQueueDelay")) <> "", poConfig("MaxSendQueueDelay"), "10000")))
                moHash.Add("MaxSendQueueMessages", CStr(IIf(CStr(poConfig("MaxSendQueueMessages")) <> "", poConfig("MaxSendQueueMessages"), "50000")))
                moHash.Add("MaxSendQueueMemory", CStr(IIf(CStr(poConfig("MaxSendQueueMemory")) <> "", poConfig("MaxSendQueueMemory"), "100000000")))

                ' InternetProvider gets no default, so an absent entry stays blank, and the
                ' ordering method maps a Nothing value to the empty provider group.
                moHash.Add("InternetProvider", CStr(poConfig("InternetProvider")))
                '</Node>
                If goSwitchTrace.TraceVerbose = True Then
                    TraceDetails()
                End If
            End Sub

            ''' <summary>
            ''' Builds from an XML element whose attributes carry the settings and whose name
            ''' becomes Description.
            ''' </summary>
            Public Sub New( _
                ByVal poNode As Xml.XmlNode)
                MyBase.New()
                '<Node Enabled="True">
                Description = poNode.Name
                ' Enabled defaults to True; CBool accepts True, False or a number, and any other
                ' text throws, which aborts the whole load.
                Enabled = CBool(XMLUtil.GetAttribute(poNode, "Enabled", "True"))

                ' Each attribute is read with the same default as in the dictionary constructor.
                moHash.Add("Type", XMLUtil.GetAttribute(poNode, "Type", "SSLConnection"))
                moHash.Add("HostAddress", XMLUtil.GetAttribute(poNode, "HostAddress", ""))
                moHash.Add("Compress", XMLUtil.GetAttribute(poNode, "Compress", "False"))
                moHash.Add("Timer", XMLUtil.GetAttribute(poNode, "Timer", "30000"))
                moHash.Add("MaxPendingHeartbeats", XMLUtil.GetAttribute(poNode, "MaxPendingHeartbeats", "3"))
                moHash.Add("MaxNotReadyMessages", XMLUtil.GetAttribute(poNode, "MaxNotReadyMessages", "100"))

                moHash.Add("Log", XMLUtil.GetAttribute(poNode, "Log", "False"))
                moHash.Add("LogPath", XMLUtil.GetAttribute(poNode, "LogPath", ""))
                moHash.Add("LogMaxFileSize", XMLUtil.GetAttribute(poNode, "LogMaxFileSize", "5"))
                moHash.Add("LogCompress", XMLUtil.GetAttribute(poNode, "LogCompress", "False"))
                moHash.Add("LogOrders", XMLUtil.GetAttribute(poNode, "LogOrders", "False"))
                moHash.Add("LogAccounts", XMLUtil.GetAttribute(poNode, "LogAccounts", "False"))
                moHash.Add("LogDepth", XMLUtil.GetAttribute(poNode, "LogDepth", "False"))
                moHash.Add("LogMisc", XMLUtil.GetAttribute(poNode, "LogMisc", "False"))

                moHash.Add("MaxReceiveQueueDelay", XMLUtil.GetAttribute(poNode, "MaxReceiveQueueDelay", "30000"))
                moHash.Add("MaxSendQueueDelay", XMLUtil.GetAttribute(poNode, "MaxSendQueueDelay", "10000"))
                moHash.Add("MaxSendQueueMessages", XMLUtil.GetAttribute(poNode, "MaxSendQueueMessages", "50000"))
                moHash.Add("MaxSendQueueMemory", XMLUtil.GetAttribute(poNode, "MaxSendQueueMemory", "100000000"))

                moHash.Add("InternetProvider", XMLUtil.GetAttribute(poNode, "InternetProvider", ""))
                '</Node>
                If goSwitchTrace.TraceVerbose = True Then
                    TraceDetails()
                End If
            End Sub

            ''' <summary>
            ''' Builds a server with all settings at their defaults; only Description and Enabled
            ''' come from the caller.
            ''' </summary>
            Friend Sub New( _
                ByVal psDescription As String, _
                ByVal pbEnabled As Boolean)
                MyBase.New()
                '<Node Enabled="True">
                Description = psDescription
                Enabled = pbEnabled

                moHash.Add("Type", "SSLConnection")
                moHash.Add("HostAddress", "")
                moHash.Add("Compress", "False")
                moHash.Add("Timer", "30000")
                moHash.Add("MaxPendingHeartbeats", "3")
                moHash.Add("MaxNotReadyMessages", "100")

                moHash.Add("Log", "False")
                moHash.Add("LogPath", "")
                moHash.Add("LogMaxFileSize", "5")
                moHash.Add("LogCompress", "False")
                moHash.Add("LogOrders", "False")
                moHash.Add("LogAccounts", "False")
                moHash.Add("LogDepth", "False")
                moHash.Add("LogMisc", "False")

                moHash.Add("MaxReceiveQueueDelay", "30000")
                moHash.Add("MaxSendQueueDelay", "10000")
                moHash.Add("MaxSendQueueMessages", "50000")
                moHash.Add("MaxSendQueueMemory", "100000000")

                moHash.Add("InternetProvider", "")
                '</Node>
                If goSwitchTrace.TraceVerbose = True Then
                    TraceDetails()
                End If
            End Sub

            ''' <summary>
            ''' Writes every setting as an attribute on a throwaway ConnectionServer element, then
            ''' traces that element's formatted XML.
            ''' </summary>
            Private Sub TraceDetails()
                Dim oXML As New Xml.XmlDocument
                Dim oNode As Xml.XmlNode = oXML.CreateNode(Xml.XmlNodeType.Element, "ConnectionServer", "")
                oXML.AppendChild(oNode)

                For Each oPair As DictionaryEntry In Me.moHash
                    XMLUtil.SaveAttribute(oNode, CStr(oPair.Key), CStr(oPair.Value))
                Next
                Trace.WriteLine(NameOf(ConnectionSvrConfiguration) & "::" & NameOf(ConnectionServer) & "::" & NameOf(TraceDetails) & " " & XMLUtil.FormatXML(oNode.OuterXml), "T4Connection")
            End Sub

            ''' <summary>
            ''' Replaces an existing tag instead of letting Hashtable.Add throw on the duplicate
            ''' key.
            ''' </summary>
            Public Sub Add(ByVal psTag As String, ByVal poValue As Object)
                If moHash.Contains(psTag) Then
                    moHash.Remove(psTag)
                End If
                moHash.Add(psTag, poValue)
            End Sub

            Default Public ReadOnly Property Item(ByVal index As Integer) As String
                Get
                    Return CStr(moHash.Item(index))
                End Get
            End Property

            ''' <summary>
            ''' Values come back through CStr, so a non-string value stored by Add is returned
            ''' converted, and an unknown key yields Nothing.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal key As String) As String
                Get
                    Return CStr(moHash.Item(key))
                End Get
            End Property
            Public ReadOnly Property Count() As Integer
                Get
                    Return moHash.Count
                End Get
            End Property

            ''' <summary>
            ''' Enumerates values only, not keys, in Hashtable order, which need not follow
            ''' insertion order.
            ''' </summary>
            Public Function GetEnumerator() As IEnumerator
                Return moHash.Values.GetEnumerator
            End Function

            ''' <summary>
            ''' Acts as an equality test, not an ordering: it returns 0 only when both tables have
            ''' the same count and every key's value matches as a string, and 1 otherwise.
            ''' Description and Enabled are not compared.
            ''' </summary>
            Public Function CompareTo(ByVal poServer As ConnectionServer) As Integer
                If poServer Is Nothing Then
                    Return 1
                ElseIf moHash.Count <> poServer.moHash.Count Then
                    Return 1
                Else
                    For Each oKey As String In moHash.Keys
                        If Me.Item(oKey) <> poServer(oKey) Then
                            Return 1
                        End If
                    Next
                    Return 0
                End If
            End Function

            ''' <summary>
            ''' Example: a server from element Primary with InternetProvider x prints [Primary, x].
            ''' </summary>
            Public Overrides Function ToString() As String
                Return String.Format("[{0}, {1}]", Description, moHash("InternetProvider"))
            End Function
        End Class

    End Class
End Namespace
