' Defines trace and trader workstation messages that turn their public fields into a byte payload
' and an XML string, and for the binary ones read the bytes back. The binary classes write fields
' with a UTF-8 BinaryWriter in a fixed order, and their parse methods read them back in exactly
' that order. Newer fields are appended at the end, and each appended block is read only when
' MessageVersion is high enough; otherwise defaults are assigned. The workstation classes instead
' join their string fields with a © separator plus an inherited terminator and encode the text as
' UTF-16. XML forms are a single element named after the message type, with fields as attributes.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Utils

''' <summary>
''' Performance snapshot carrying CPU, memory, network, connection and disk figures at message
''' version 6. Raising the version constant requires a matching new block at the end of both
''' BuildMessageBytes and ParseMessageBytes. Each parse block is guarded by a MessageVersion check
''' one below the version that introduced it.
''' </summary>
Public Class MsgTracePerformance

    Inherits Message

    ' Message version
    Private Const mciMessageVersion As Short = 6
    ''' <summary>
    ''' MachineName and Group pass through IfNull before writing because BinaryWriter.Write(String)
    ''' throws on Nothing.
    ''' </summary>
    Public MachineName As String
    Public Group As String
    Public Connected As Boolean
    ''' <summary>
    ''' Time is sent only as its Ticks, so the Date rebuilt by the parse has Unspecified kind,
    ''' whatever kind the sender set.
    ''' </summary>
    Public Time As Date
    Public NumberOfCPUs As Integer
    Public CPUUsage As Single
    ''' <summary>
    ''' CPUFreqUsage came with version 4; parsing an older payload sets it to -1, so -1 means the
    ''' sender did not supply it.
    ''' </summary>
    Public CPUFreqUsage As Single
    Public MemoryUsage As Single
    Public AvailableMemory As Single
    Public SystemThreads As Single
    Public NICBandwidth As Single
    Public NICUsage As Single
    ''' <summary>
    ''' Connections is set to -1 when parsing a pre-version-5 payload, while MaxConnections and the
    ''' UDP and IP counters are not assigned in that case.
    ''' </summary>
    Public Connections As Long
    Public MaxConnections As Long
    Public UDPDatagramsReceived As Long
    Public UDPDatagramsSent As Long
    Public UDPDatagramsErrors As Long
    Public UDPListeners As Integer
    Public IPReceivedPackets As Long
    Public IPReceivedDiscards As Long
    Public IPSentPackets As Long
    Public IPSentDiscards As Long
    ''' <summary>
    ''' Ping is set to -1 when parsing a payload older than version 3.
    ''' </summary>
    Public Ping As Long
    Public PingStatus As String

    ''' <summary>
    ''' Immutable per-drive entry. PercentFree is never transmitted; the constructor recomputes it
    ''' both for locally built disks and for disks rebuilt by the parse.
    ''' </summary>
    Public Class Disk
        Public ReadOnly Name As String
        Public ReadOnly Size As Decimal
        Public ReadOnly FreeSpace As Decimal
        Public ReadOnly Status As String
        Public ReadOnly PercentFree As Decimal

        Public Sub New(psName As String, pdecSize As Decimal, pdecFreeSpace As Decimal, psStatus As String)
            Me.Name = psName
            Me.Size = pdecSize
            Me.FreeSpace = pdecFreeSpace
            Me.Status = psStatus
            ' Dividing by Math.Max(1, Size) avoids a zero divisor. Size 0 with FreeSpace 0 gives
            ' 0/1*100 = 0%, while Size 200 with FreeSpace 50 gives 50/200*100 = 25%.
            Me.PercentFree = (Me.FreeSpace / Math.Max(1D, Me.Size)) * 100D
        End Sub

        Public Overrides Function ToString() As String
            ' Sizes are divided by 1073741824 (1024^3) to print gigabytes with one decimal, so a
            ' Size of 536870912000 prints as 500.0GB. A PercentFree of 25 prints as 25.0%.
            Return $"Disk [{Me.Name}] Status: [{Me.Status}], Free: {Me.PercentFree:0.0}% Size: {(Me.Size / 1073741824D):#,###,##0.0}GB, FreeSpace: {(Me.FreeSpace / 1073741824D):#,###,##0.0}GB"
        End Function
    End Class
    ''' <summary>
    ''' InitMessageData creates this list, and every parse replaces it with a fresh one, so disks
    ''' from an earlier payload never carry over. BuildMessageBytes reads Disks.Count directly, so
    ''' the list must exist before building.
    ''' </summary>
    Public Disks As List(Of Disk)

    ''' <summary>
    ''' Locally built messages carry the current version constant, so BuildMessageBytes must emit
    ''' every block up to version 6.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.TracePerformance, MessageCategory.Misc, MsgTracePerformance.mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Passes the sender's version, this class's current version and the raw bytes to the base.
    ''' ParseMessageBytes then branches on MessageVersion to decide which appended blocks are
    ''' present.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.TracePerformance, MessageCategory.Misc, piMessageVersion, MsgTracePerformance.mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Only the string fields and the disk list get values here. Numeric fields keep their type
    ''' default of zero, and Time keeps Date.MinValue until assigned.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MachineName = ""
        Group = ""
        PingStatus = ""
        Disks = New List(Of Disk)
    End Sub

    ''' <summary>
    ''' Fields are written strictly in version order, with each new block appended after the last.
    ''' Inserting a field earlier would shift every later offset and misalign the parse for old and
    ''' new payloads alike.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim mem As New MemoryStream
        Dim memWriter As New BinaryWriter(mem, Encoding.UTF8)

        ' BinaryWriter writes a length-prefixed UTF-8 string here, which ReadString reverses on
        ' the other side.
        memWriter.Write(Message.IfNull(MachineName, ""))
        memWriter.Write(Me.Time.Ticks)
        memWriter.Write(Me.NumberOfCPUs)
        memWriter.Write(Me.CPUUsage)
        memWriter.Write(Me.MemoryUsage)
        memWriter.Write(Me.AvailableMemory)
        memWriter.Write(Me.SystemThreads)
        memWriter.Write(Me.NICBandwidth)
        memWriter.Write(Me.NICUsage)

        'Disks 
        memWriter.Write(0) 'obsolete, moved to bottom of message below

        'End of V1
        memWriter.Write(Message.IfNull(Me.Group, ""))

        'End of V2
        memWriter.Write(Me.Ping)

        'End of V3
        memWriter.Write(Me.CPUFreqUsage)

        'End of V4
        Message.WriteBoolean(memWriter, Connected)
        ' PingStatus uses the WriteShortString helper, so the parse must read it with the matching
        ' ReadShortString helper, not ReadString.
        Message.WriteShortString(memWriter, PingStatus)
        memWriter.Write(Me.Connections)
        memWriter.Write(Me.MaxConnections)
        memWriter.Write(Me.UDPDatagramsReceived)
        memWriter.Write(Me.UDPDatagramsSent)
        memWriter.Write(Me.UDPDatagramsErrors)
        memWriter.Write(Me.UDPListeners)
        memWriter.Write(Me.IPReceivedPackets)
        memWriter.Write(Me.IPReceivedDiscards)
        memWriter.Write(Me.IPSentPackets)
        memWriter.Write(Me.IPSentDiscards)

        'End of V5
        Message.WriteInt(memWriter, Disks.Count, Message.IntSize.Byte)
        ' The disk count written just before this loop uses IntSize.Byte, and the parse reads it
        ' with the same size. Each disk then writes its name, Size and FreeSpace as 16-byte
        ' decimals, and its status. PercentFree is omitted because the Disk constructor recomputes
        ' it.
        For Each struDisk As Disk In Me.Disks
            Message.WriteShortString(memWriter, struDisk.Name)
            memWriter.Write(struDisk.Size)
            memWriter.Write(struDisk.FreeSpace)
            Message.WriteShortString(memWriter, struDisk.Status)
        Next

        ' MemoryStream.ToArray returns only the bytes written, not the stream's spare capacity.
        Return mem.ToArray

    End Function

    ''' <summary>
    ''' Reads in exactly the write order. The first nine fields and the obsolete count are present
    ''' in every version. For example, a version 3 payload reads Group and Ping, then sets
    ''' CPUFreqUsage to -1, Connected to True and Connections to -1, and leaves Disks empty.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim mem As New MemoryStream(pbData)
        Dim memReader As New BinaryReader(mem, Encoding.UTF8)

        Me.MachineName = memReader.ReadString
        Me.Time = New Date(memReader.ReadInt64)
        Me.NumberOfCPUs = memReader.ReadInt32
        Me.CPUUsage = memReader.ReadSingle
        Me.MemoryUsage = memReader.ReadSingle
        Me.AvailableMemory = memReader.ReadSingle
        Me.SystemThreads = memReader.ReadSingle
        Me.NICBandwidth = memReader.ReadSingle
        Me.NICUsage = memReader.ReadSingle

        'Disks obsolete
        memReader.ReadInt32() 'amount disks

        ' The Int32 read just above is the obsolete disk-count slot that BuildMessageBytes still
        ' fills with 0. It must be consumed so that Group starts at the offset every version
        ' expects.
        If MessageVersion > 1 Then
            Me.Group = memReader.ReadString
        Else
            Me.Group = ""
        End If

        If MessageVersion > 2 Then
            Me.Ping = memReader.ReadInt64
        Else
            Me.Ping = -1
        End If

        If MessageVersion > 3 Then
            Me.CPUFreqUsage = memReader.ReadSingle
        Else
            Me.CPUFreqUsage = -1
        End If

        ' The version 5 block is read as a whole: a Boolean, a short string, five Int64 counters,
        ' the Int32 listener count, then four more Int64 counters. This matches the write order
        ' exactly.
        If MessageVersion > 4 Then
            Connected = Message.ReadBoolean(memReader)
            PingStatus = Message.ReadShortString(memReader)
            Me.Connections = memReader.ReadInt64
            Me.MaxConnections = memReader.ReadInt64
            Me.UDPDatagramsReceived = memReader.ReadInt64
            Me.UDPDatagramsSent = memReader.ReadInt64
            Me.UDPDatagramsErrors = memReader.ReadInt64
            Me.UDPListeners = memReader.ReadInt32
            Me.IPReceivedPackets = memReader.ReadInt64
            Me.IPReceivedDiscards = memReader.ReadInt64
            Me.IPSentPackets = memReader.ReadInt64
            Me.IPSentDiscards = memReader.ReadInt64
        Else
            ' Senders older than version 5 are treated as connected.
            Me.Connected = True 'default
            Me.Connections = -1
        End If

        ' The list is created before the version check, so payloads older than version 6 yield an
        ' empty list rather than Nothing.
        Disks = New List(Of Disk)
        If MessageVersion > 5 Then
            ' A count of zero makes the loop range 0 To -1, so no disks are read.
            Dim amount = Message.ReadInt(memReader, Message.IntSize.Byte)
            For i As Integer = 0 To amount - 1
                Dim name = Message.ReadShortString(memReader)
                ' ReadDecimal pairs with BinaryWriter.Write(Decimal), consuming the same 16 bytes
                ' per value.
                Dim size As Decimal = memReader.ReadDecimal
                Dim free As Decimal = memReader.ReadDecimal
                Dim status = Message.ReadShortString(memReader)
                Me.Disks.Add(New Disk(name, size, free, status))
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds a root element named after the message type, with one attribute per field. Each disk
    ''' becomes a child Disk element, and PercentFree is left out because it derives from Size and
    ''' FreeSpace.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim mxmlDoc As New XmlDocument
        Dim oNode As XmlNode = mxmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        mxmlDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "MachineName", Me.MachineName)
        XMLUtil.SaveAttribute(oNode, "Group", Me.Group)
        XMLUtil.SaveAttribute(oNode, "Connected", Me.Connected)
        ' Time.ToString and the numeric ToString calls follow the current culture, so date and
        ' decimal text in the XML depends on the machine's regional settings.
        XMLUtil.SaveAttribute(oNode, "Time", Me.Time.ToString)
        XMLUtil.SaveAttribute(oNode, "NumberOfCPUs", Me.NumberOfCPUs.ToString)
        XMLUtil.SaveAttribute(oNode, "CPUUsage", Me.CPUUsage.ToString)
        XMLUtil.SaveAttribute(oNode, "CPUFreqUsage", Me.CPUFreqUsage.ToString)
        XMLUtil.SaveAttribute(oNode, "MemoryUsage", Me.MemoryUsage.ToString)
        XMLUtil.SaveAttribute(oNode, "AvailableMemory", Me.AvailableMemory.ToString)
        XMLUtil.SaveAttribute(oNode, "SystemThreads", Me.SystemThreads.ToString)
        XMLUtil.SaveAttribute(oNode, "NICBandwidth", Me.NICBandwidth.ToString)
        XMLUtil.SaveAttribute(oNode, "NICUsage", Me.NICUsage.ToString)
        XMLUtil.SaveAttribute(oNode, "Ping", Me.Ping.ToString)
        XMLUtil.SaveAttribute(oNode, "PingStatus", Me.PingStatus)
        XMLUtil.SaveAttribute(oNode, "Connections", Me.Connections)
        XMLUtil.SaveAttribute(oNode, "MaxConnections", Me.MaxConnections)
        XMLUtil.SaveAttribute(oNode, "UDPDatagramsReceived", Me.UDPDatagramsReceived)
        XMLUtil.SaveAttribute(oNode, "UDPDatagramsSent", Me.UDPDatagramsSent)
        XMLUtil.SaveAttribute(oNode, "UDPDatagramsErrors", Me.UDPDatagramsErrors)
        XMLUtil.SaveAttribute(oNode, "UDPListeners", Me.UDPListeners)
        XMLUtil.SaveAttribute(oNode, "IPReceivedPackets", Me.IPReceivedPackets)
        XMLUtil.SaveAttribute(oNode, "IPReceivedDiscards", Me.IPReceivedDiscards)
        XMLUtil.SaveAttribute(oNode, "IPSentPackets", Me.IPSentPackets)
        XMLUtil.SaveAttribute(oNode, "IPSentDiscards", Me.IPSentDiscards)

        For Each d In Me.Disks
            Dim diskNode As XmlNode = mxmlDoc.CreateNode(XmlNodeType.Element, "Disk", "")
            oNode.AppendChild(diskNode)
            XMLUtil.SaveAttribute(diskNode, "Name", d.Name)
            XMLUtil.SaveAttribute(diskNode, "Size", d.Size)
            XMLUtil.SaveAttribute(diskNode, "FreeSpace", d.FreeSpace)
            XMLUtil.SaveAttribute(diskNode, "Status", d.Status)
        Next

        Return oNode.OuterXml
    End Function

End Class

''' <summary>
''' Bundles performance messages through MessageArray. The byte layout on both sides is produced by
''' the base helpers; this class only supplies its type and category and opens the streams.
''' </summary>
Public Class MsgTracePerformanceMulti

    Inherits MessageArray

    Public Sub New()
        MyBase.New(MessageType.TracePerformanceMulti, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.TracePerformanceMulti, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' All initialisation is delegated to the base array.
        MyBase.BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim mem As New MemoryStream
        Dim memWriter As New BinaryWriter(mem, Encoding.UTF8)

        'Base
        MyBase.BaseBuildMessageBytes(memWriter)

        Return mem.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' The whole payload is handed to the base parse, which owns the layout.
        Dim mem As New MemoryStream(pbData)
        Dim memReader As New BinaryReader(mem, Encoding.UTF8)

        'Base
        MyBase.BaseParseMessageBytes(memReader)

    End Sub

End Class


''' <summary>
''' Per-port traffic sample at message version 7, with blocks for versions 2 through 7 appended in
''' order after the version 1 fields. When parsing older payloads, missing counters become -1 and
''' missing strings become "".
''' </summary>
Public Class MsgTracePortStatus

    Inherits Message

    'Message version
    Private Const mciMessageVersion As Short = 7
    Public PortName As String
    Public PortDescription As String
    Public Time As Date
    ''' <summary>
    ''' PortStatus is sent as its Integer value. CType back to the enum does not check that the
    ''' integer is a defined member, so unknown values pass through unchanged.
    ''' </summary>
    Public PortStatus As PortStatus
    Public OutOctetsPerSecond As Long
    Public InOctetsPerSecond As Long
    Public OutUPacketsPerSecond As Long
    Public InUPacketsPerSecond As Long
    Public OutMPacketsPerSecond As Long
    Public InMPacketsPerSecond As Long
    ''' <summary>
    ''' OctetPerSecondLimit belongs to the version 1 block and is written right after the two octet
    ''' rates, even though it is declared further down.
    ''' </summary>
    Public OctetPerSecondLimit As Long
    Public OutErrorsPerSecond As Long
    Public InErrorsPerSecond As Long
    Public OutQueueDropsPerSecond As Long
    Public Group As String

    Public Sub New()
        MyBase.New(MessageType.TracePortStatus, MessageCategory.Misc, MsgTracePortStatus.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.TracePortStatus, MessageCategory.Misc, piMessageVersion, MsgTracePortStatus.mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        PortName = ""
        PortDescription = ""
        Group = ""
    End Sub

    ''' <summary>
    ''' Same rule as the performance message: each "V" marker starts the block that parse reads
    ''' under the matching MessageVersion check, so new fields go only at the end.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim mem As New MemoryStream
        Dim memWriter As New BinaryWriter(mem, Encoding.UTF8)

        memWriter.Write(Message.IfNull(Me.PortName, ""))
        memWriter.Write(Me.Time.Ticks)
        ' The enum is widened to Integer so it occupies four bytes, matching ReadInt32 in the
        ' parse.
        memWriter.Write(CType(Me.PortStatus, Integer))
        memWriter.Write(Me.OutOctetsPerSecond)
        memWriter.Write(Me.InOctetsPerSecond)
        memWriter.Write(Me.OctetPerSecondLimit)

        'V2
        memWriter.Write(Message.IfNull(Me.Group, ""))

        'V3
        memWriter.Write(Me.OutErrorsPerSecond)
        memWriter.Write(Me.InErrorsPerSecond)

        'V4
        memWriter.Write(Me.OutUPacketsPerSecond)
        memWriter.Write(Me.InUPacketsPerSecond)

        'V5
        memWriter.Write(Me.OutQueueDropsPerSecond)

        'V6
        memWriter.Write(Me.OutMPacketsPerSecond)
        memWriter.Write(Me.InMPacketsPerSecond)

        'V7
        memWriter.Write(Message.IfNull(Me.PortDescription, ""))

        Return mem.ToArray

    End Function

    ''' <summary>
    ''' A version 4 payload, for example, reads through the unicast packet rates, then sets
    ''' OutQueueDropsPerSecond and both multicast rates to -1 and PortDescription to "".
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim mem As New MemoryStream(pbData)
        Dim memReader As New BinaryReader(mem, Encoding.UTF8)

        Me.PortName = memReader.ReadString
        Me.Time = New Date(memReader.ReadInt64)
        Me.PortStatus = CType(memReader.ReadInt32, PortStatus)
        Me.OutOctetsPerSecond = memReader.ReadInt64
        Me.InOctetsPerSecond = memReader.ReadInt64
        Me.OctetPerSecondLimit = memReader.ReadInt64

        If MessageVersion > 1 Then
            Me.Group = memReader.ReadString
        Else
            Me.Group = ""
        End If

        If MessageVersion > 2 Then
            Me.OutErrorsPerSecond = memReader.ReadInt64
            Me.InErrorsPerSecond = memReader.ReadInt64
        Else
            ' Using -1 for counters absent from an older payload keeps them distinct from a
            ' genuine zero rate.
            Me.OutErrorsPerSecond = -1
            Me.InErrorsPerSecond = -1
        End If

        If MessageVersion > 3 Then
            Me.OutUPacketsPerSecond = memReader.ReadInt64
            Me.InUPacketsPerSecond = memReader.ReadInt64
        Else
            Me.OutUPacketsPerSecond = -1
            Me.InUPacketsPerSecond = -1
        End If

        If MessageVersion > 4 Then
            Me.OutQueueDropsPerSecond = memReader.ReadInt64
        Else
            Me.OutQueueDropsPerSecond = -1
        End If

        If MessageVersion > 5 Then
            Me.OutMPacketsPerSecond = memReader.ReadInt64
            Me.InMPacketsPerSecond = memReader.ReadInt64
        Else
            Me.OutMPacketsPerSecond = -1
            Me.InMPacketsPerSecond = -1
        End If

        ' PortDescription is the last field written, so it is read only for version 7 and above.
        If MessageVersion > 6 Then
            Me.PortDescription = memReader.ReadString
        Else
            Me.PortDescription = ""
        End If

    End Sub

    ''' <summary>
    ''' Attribute order here differs from the byte order and carries no layout meaning; only the
    ''' binary payload is order-sensitive.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim mxmlDoc As New XmlDocument
        Dim oNode As XmlNode = mxmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        mxmlDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "PortName", Me.PortName)
        XMLUtil.SaveAttribute(oNode, "PortDescription", Me.PortDescription)
        XMLUtil.SaveAttribute(oNode, "Time", Me.Time.ToString)
        XMLUtil.SaveAttribute(oNode, "PortStatus", Me.PortStatus.ToString)
        XMLUtil.SaveAttribute(oNode, "OutOctetsPerSecond", Me.OutOctetsPerSecond.ToString)
        XMLUtil.SaveAttribute(oNode, "InOctetsPerSecond", Me.InOctetsPerSecond.ToString)
        XMLUtil.SaveAttribute(oNode, "OutUPacketsPerSecond", Me.OutUPacketsPerSecond.ToString)
        XMLUtil.SaveAttribute(oNode, "InUPacketsPerSecond", Me.InUPacketsPerSecond.ToString)
        XMLUtil.SaveAttribute(oNode, "OutMPacketsPerSecond", Me.OutMPacketsPerSecond.ToString)
        XMLUtil.SaveAttribute(oNode, "InMPacketsPerSecond", Me.InMPacketsPerSecond.ToString)
        XMLUtil.SaveAttribute(oNode, "OctetPerSecondLimit", Me.OctetPerSecondLimit.ToString)
        XMLUtil.SaveAttribute(oNode, "Group", Me.Group)
        XMLUtil.SaveAttribute(oNode, "OutErrorsPerSecond", Me.OutErrorsPerSecond.ToString)
        XMLUtil.SaveAttribute(oNode, "InErrorsPerSecond", Me.InErrorsPerSecond.ToString)
        XMLUtil.SaveAttribute(oNode, "OutQueueDropsPerSecond", Me.OutQueueDropsPerSecond.ToString)
        Return oNode.OuterXml
    End Function

End Class

''' <summary>
''' Sends a time range as two Int64 tick counts at version 1, with no appended blocks.
''' </summary>
Public Class MsgTraceSubscribe

    Inherits Message

    'Message version
    Private Const mciMessageVersion As Short = 1

    Public StartTime As Date
    Public EndTime As Date

    Public Sub New()
        MyBase.New(MessageType.TraceSubscribe, MessageCategory.Misc, MsgTraceSubscribe.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.TraceSubscribe, MessageCategory.Misc, piMessageVersion, MsgTraceSubscribe.mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Nothing to initialise: both fields are Dates and default to Date.MinValue.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim mem As New MemoryStream
        Dim memWriter As New BinaryWriter(mem, Encoding.UTF8)

        ' StartTime is written before EndTime, and the parse reads them in the same order.
        memWriter.Write(Me.StartTime.Ticks)
        memWriter.Write(Me.EndTime.Ticks)

        Return mem.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim mem As New MemoryStream(pbData)
        Dim memReader As New BinaryReader(mem, Encoding.UTF8)

        Me.StartTime = New Date(memReader.ReadInt64)
        Me.EndTime = New Date(memReader.ReadInt64)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim mxmlDoc As New XmlDocument
        Dim oNode As XmlNode = mxmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        mxmlDoc.AppendChild(oNode)
        ' Both times are rendered with the current culture's date format.
        XMLUtil.SaveAttribute(oNode, "StartTime", Me.StartTime.ToString)
        XMLUtil.SaveAttribute(oNode, "EndTime", Me.EndTime.ToString)
        Return oNode.OuterXml
    End Function

End Class

#Region " Trader Workstation "
'Trader workstation-specific message used to allow the T4 server to send a
'refresh to the banner trade grids.  This is in response to the 
'Risk Server completing processing on a trade.
Public Class MsgBannerRefresh

    Inherits Message

    ''' <summary>
    ''' Version 1 payload consisting only of UserID as one length-prefixed string.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    Public UserID As String

    Public Sub New()
        MyBase.New(MessageType.BannerRefresh, MessageCategory.Misc, MsgBannerRefresh.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.BannerRefresh, MessageCategory.Misc, piMessageVersion, MsgBannerRefresh.mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        UserID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim mem As New MemoryStream
        Dim memWriter As New BinaryWriter(mem, Encoding.UTF8)

        ' BinaryWriter.Write(String) throws on Nothing, so UserID must hold a string here;
        ' InitMessageData sets it to "".
        memWriter.Write(UserID)

        Return mem.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim mem As New MemoryStream(pbData)
        Dim memReader As New BinaryReader(mem, Encoding.UTF8)

        UserID = memReader.ReadString()

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim mxmlDoc As New XmlDocument
        Dim oNode As XmlNode = mxmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        mxmlDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "UserID", Me.UserID)
        Return oNode.OuterXml
    End Function

End Class

''' <summary>
''' Account summary for the workstation, sent as six text fields rather than a binary layout.
''' </summary>
Public Class MsgWTAccountDetails

    Inherits WTMessage


    ''' <summary>
    ''' This version constant is handed to the WTMessage base by all three constructors.
    ''' </summary>
    Private Const mciMessageVersion As Short = 2

    Public IDLookup As String
    Public DescriptionLookup As String
    Public Status As String
    Public PL As String
    Public AvailableCash As String
    Public Net As String

    ''' <summary>
    ''' Runs InitMessageData explicitly after the base constructor, so the amount fields start as
    ''' "0" and the text fields as "".
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.WTAccountDetails, MsgWTAccountDetails.mciMessageVersion)
        Me.InitMessageData()
    End Sub


    ''' <summary>
    ''' Assigns all six fields directly from the arguments.
    ''' </summary>
    Public Sub New( _
                    ByVal sID As String, _
                    ByVal sDescription As String, _
                    ByVal sStatus As String, _
                    ByVal sPL As String, _
                    ByVal sAvailCash As String, _
                    ByVal sNet As String)

        MyBase.New(MessageType.WTAccountDetails, MsgWTAccountDetails.mciMessageVersion)

        Me.IDLookup = sID
        Me.DescriptionLookup = sDescription
        Me.Status = sStatus
        Me.PL = sPL
        Me.AvailableCash = sAvailCash
        Me.Net = sNet
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.WTAccountDetails, piMessageVersion, MsgWTAccountDetails.mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

        Me.IDLookup = ""
        Me.DescriptionLookup = ""
        Me.Status = ""
        Me.PL = "0"
        Me.AvailableCash = "0"
        Me.Net = "0"

    End Sub

    ''' <summary>
    ''' Joins the fields with © in this order and ends with the inherited m_sTerminator. For
    ''' example, "A1", "Acct", "Open", "5", "100", "2" become A1©Acct©Open©5©100©2 followed by the
    ''' terminator. Values are not escaped, so a © inside a value is indistinguishable from a
    ''' separator. A field left as Nothing appends nothing, producing an empty segment.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim sbMessage As New StringBuilder
        sbMessage.Append(IDLookup)
        sbMessage.Append("©")
        sbMessage.Append(DescriptionLookup)
        sbMessage.Append("©")
        sbMessage.Append(Status)
        sbMessage.Append("©")
        sbMessage.Append(PL)
        sbMessage.Append("©")
        sbMessage.Append(AvailableCash)
        sbMessage.Append("©")
        sbMessage.Append(Net)
        sbMessage.Append(Me.m_sTerminator)

        ' Encoding.Unicode is little-endian UTF-16 at two bytes per character, and GetBytes adds
        ' no byte-order mark.
        Return Encoding.Unicode.GetBytes(sbMessage.ToString)

    End Function

    ''' <summary>
    ''' Attributes mirror the six text fields as they stand, without the separator or terminator.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim mxmlDoc As New XmlDocument
        Dim oNode As XmlNode = mxmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        mxmlDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "IDLookup", Me.IDLookup)
        XMLUtil.SaveAttribute(oNode, "DescriptionLookup", Me.DescriptionLookup)
        XMLUtil.SaveAttribute(oNode, "Status", Me.Status)
        XMLUtil.SaveAttribute(oNode, "PL", Me.PL)
        XMLUtil.SaveAttribute(oNode, "AvailableCash", Me.AvailableCash)
        XMLUtil.SaveAttribute(oNode, "Net", Me.Net)
        Return oNode.OuterXml
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Throw New Exception("Not implemented")
    End Sub
End Class

''' <summary>
''' Position message carrying nine string fields in the same ©-separated text format.
''' </summary>
Public Class MsgWTAccountPosition

    Inherits WTMessage

    Private Const mciMessageVersion As Short = 2

    Public IDLookup As String
    Public DescriptionLookup As String
    Public Net As String
    Public PL As String
    Public Buys As String
    Public Sells As String
    Public WorkingSells As String
    Public WorkingBuys As String
    Public ThrottleThreshold As String

    Public Sub New()
        MyBase.New(MessageType.WTAccountPosition, MsgWTAccountPosition.mciMessageVersion)
        Me.InitMessageData()
    End Sub

    ''' <summary>
    ''' ThrottleThreshold has no parameter and is always set to "0" by this constructor.
    ''' </summary>
    Public Sub New( _
                    ByVal sID As String, _
                    ByVal sDescription As String, _
                    ByVal sNet As String, _
                    ByVal sPL As String, _
                    ByVal sBuys As String, _
                    ByVal sSells As String, _
                    ByVal sWorkingSells As String, _
                    ByVal sWorkingBuys As String)

        MyBase.New(MessageType.WTAccountPosition, MsgWTAccountPosition.mciMessageVersion)

        Me.IDLookup = sID
        Me.DescriptionLookup = sDescription
        Me.Net = sNet
        Me.PL = sPL
        Me.Buys = sBuys
        Me.Sells = sSells
        Me.WorkingSells = sWorkingSells
        Me.WorkingBuys = sWorkingBuys
        Me.ThrottleThreshold = "0"

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.WTAccountPosition, piMessageVersion, MsgWTAccountPosition.mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

        Me.IDLookup = ""
        Me.DescriptionLookup = ""
        Me.Net = "0"
        Me.PL = "0"
        Me.Buys = "0"
        Me.Sells = "0"
        Me.WorkingSells = "0"
        Me.WorkingBuys = "0"
        Me.ThrottleThreshold = "0"

    End Sub

    ''' <summary>
    ''' The payload puts WorkingBuys before WorkingSells, the reverse of the constructor's parameter
    ''' order, and ends with ThrottleThreshold. A reader must split in exactly this order.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim sbMessage As New StringBuilder
        sbMessage.Append(IDLookup)
        sbMessage.Append("©")
        sbMessage.Append(DescriptionLookup)
        sbMessage.Append("©")
        sbMessage.Append(Net)
        sbMessage.Append("©")
        sbMessage.Append(PL)
        sbMessage.Append("©")
        sbMessage.Append(Buys)
        sbMessage.Append("©")
        sbMessage.Append(Sells)
        sbMessage.Append("©")
        sbMessage.Append(WorkingBuys)
        sbMessage.Append("©")
        sbMessage.Append(WorkingSells)
        sbMessage.Append("©")
        sbMessage.Append(ThrottleThreshold)
        sbMessage.Append(Me.m_sTerminator)

        Return Encoding.Unicode.GetBytes(sbMessage.ToString)

    End Function

    ''' <summary>
    ''' The XML lists WorkingSells before WorkingBuys; attribute order has no bearing on the text
    ''' payload.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim mxmlDoc As New XmlDocument
        Dim oNode As XmlNode = mxmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        mxmlDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "IDLookup", Me.IDLookup)
        XMLUtil.SaveAttribute(oNode, "DescriptionLookup", Me.DescriptionLookup)
        XMLUtil.SaveAttribute(oNode, "Net", Me.Net)
        XMLUtil.SaveAttribute(oNode, "PL", Me.PL)
        XMLUtil.SaveAttribute(oNode, "Buys", Me.Buys)
        XMLUtil.SaveAttribute(oNode, "Sells", Me.Sells)
        XMLUtil.SaveAttribute(oNode, "WorkingSells", Me.WorkingSells)
        XMLUtil.SaveAttribute(oNode, "WorkingBuys", Me.WorkingBuys)
        XMLUtil.SaveAttribute(oNode, "ThrottleThreshold", Me.ThrottleThreshold)
        Return oNode.OuterXml
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Throw New Exception("Not implemented")
    End Sub
End Class

''' <summary>
''' Reduced position message carrying only the identifiers, PL and ThrottleThreshold.
''' </summary>
Public Class MsgWTPositionPLOnly

    Inherits WTMessage


    Private Const mciMessageVersion As Short = 2

    Public IDLookup As String
    Public DescriptionLookup As String
    Public PL As String
    Public ThrottleThreshold As String

    Public Sub New()
        MyBase.New(MessageType.WTPositionPLOnly, MsgWTPositionPLOnly.mciMessageVersion)
        Me.InitMessageData()
    End Sub


    ''' <summary>
    ''' ThrottleThreshold is fixed at "0" because it has no constructor parameter.
    ''' </summary>
    Public Sub New(ByVal sID As String, ByVal sDescription As String, ByVal sPL As String)

        MyBase.New(MessageType.WTPositionPLOnly, MsgWTPositionPLOnly.mciMessageVersion)

        Me.IDLookup = sID
        Me.DescriptionLookup = sDescription
        Me.PL = sPL
        Me.ThrottleThreshold = "0"

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.WTPositionPLOnly, piMessageVersion, MsgWTPositionPLOnly.mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()

        Me.IDLookup = ""
        Me.DescriptionLookup = ""
        Me.PL = "0"
        Me.ThrottleThreshold = "0"

    End Sub

    ''' <summary>
    ''' "A1", "Acct", "10" and "0" produce A1©Acct©10©0, which is 12 characters or 24 bytes in
    ''' UTF-16 before the terminator.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim sbMessage As New StringBuilder
        sbMessage.Append(IDLookup)
        sbMessage.Append("©")
        sbMessage.Append(DescriptionLookup)
        sbMessage.Append("©")
        sbMessage.Append(PL)
        sbMessage.Append("©")
        sbMessage.Append(ThrottleThreshold)
        sbMessage.Append(Me.m_sTerminator)

        Return Encoding.Unicode.GetBytes(sbMessage.ToString)

    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim mxmlDoc As New XmlDocument
        Dim oNode As XmlNode = mxmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        mxmlDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "IDLookup", Me.IDLookup)
        XMLUtil.SaveAttribute(oNode, "DescriptionLookup", Me.DescriptionLookup)
        XMLUtil.SaveAttribute(oNode, "PL", Me.PL)
        XMLUtil.SaveAttribute(oNode, "ThrottleThreshold", Me.ThrottleThreshold)
        Return oNode.OuterXml
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Throw New Exception("Not implemented")
    End Sub
End Class

''' <summary>
''' Carries the same nine fields in the same wire order as MsgWTAccountPosition, but under its own
''' message type and with different defaults.
''' </summary>
Public Class MsgWTPositionUpdate

    Inherits WTMessage


    Private Const mciMessageVersion As Short = 2

    Public IDLookup As String
    Public DescriptionLookup As String
    Public Net As String
    Public PL As String
    Public Buys As String
    Public Sells As String
    Public WorkingSells As String
    Public WorkingBuys As String
    Public ThrottleThreshold As String

    Public Sub New()
        MyBase.New(MessageType.WTPositionUpdate, MsgWTPositionUpdate.mciMessageVersion)
        Me.InitMessageData()
    End Sub


    Public Sub New( _
                    ByVal sID As String, _
                    ByVal sDescription As String, _
                    ByVal sNet As String, _
                    ByVal sPL As String, _
                    ByVal sBuys As String, _
                    ByVal sSells As String, _
                    ByVal sWorkingSells As String, _
                    ByVal sWorkingBuys As String)

        MyBase.New(MessageType.WTPositionUpdate, MsgWTPositionUpdate.mciMessageVersion)

        Me.IDLookup = sID
        Me.DescriptionLookup = sDescription
        Me.Net = sNet
        Me.PL = sPL
        Me.Buys = sBuys
        Me.Sells = sSells
        Me.WorkingSells = sWorkingSells
        Me.WorkingBuys = sWorkingBuys
        Me.ThrottleThreshold = "0"

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.WTPositionUpdate, piMessageVersion, MsgWTPositionUpdate.mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Unlike MsgWTAccountPosition, the amount fields default to "" here. A message built with the
    ''' parameterless constructor therefore sends empty segments for everything except
    ''' ThrottleThreshold, which is "0".
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        Me.IDLookup = ""
        Me.DescriptionLookup = ""
        Me.Net = ""
        Me.PL = ""
        Me.Buys = ""
        Me.Sells = ""
        Me.WorkingSells = ""
        Me.WorkingBuys = ""
        Me.ThrottleThreshold = "0"

    End Sub

    ''' <summary>
    ''' Same field order as MsgWTAccountPosition, including WorkingBuys before WorkingSells and
    ''' ThrottleThreshold last.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim sbMessage As New StringBuilder
        sbMessage.Append(IDLookup)
        sbMessage.Append("©")
        sbMessage.Append(DescriptionLookup)
        sbMessage.Append("©")
        sbMessage.Append(Net)
        sbMessage.Append("©")
        sbMessage.Append(PL)
        sbMessage.Append("©")
        sbMessage.Append(Buys)
        sbMessage.Append("©")
        sbMessage.Append(Sells)
        sbMessage.Append("©")
        sbMessage.Append(WorkingBuys)
        sbMessage.Append("©")
        sbMessage.Append(WorkingSells)
        sbMessage.Append("©")
        sbMessage.Append(ThrottleThreshold)
        sbMessage.Append(Me.m_sTerminator)

        Return Encoding.Unicode.GetBytes(sbMessage.ToString)

    End Function

    ''' <summary>
    ''' The XML carries the raw field strings, so empty defaults appear as empty attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim mxmlDoc As New XmlDocument
        Dim oNode As XmlNode = mxmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        mxmlDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "IDLookup", Me.IDLookup)
        XMLUtil.SaveAttribute(oNode, "DescriptionLookup", Me.DescriptionLookup)
        XMLUtil.SaveAttribute(oNode, "Net", Me.Net)
        XMLUtil.SaveAttribute(oNode, "PL", Me.PL)
        XMLUtil.SaveAttribute(oNode, "Buys", Me.Buys)
        XMLUtil.SaveAttribute(oNode, "Sells", Me.Sells)
        XMLUtil.SaveAttribute(oNode, "WorkingSells", Me.WorkingSells)
        XMLUtil.SaveAttribute(oNode, "WorkingBuys", Me.WorkingBuys)
        XMLUtil.SaveAttribute(oNode, "ThrottleThreshold", Me.ThrottleThreshold)
        Return oNode.OuterXml
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Throw New Exception("Not implemented")
    End Sub
End Class
#End Region
