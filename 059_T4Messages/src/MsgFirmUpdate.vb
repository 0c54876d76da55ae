''' <summary>
''' Current status for a firm
''' </summary>
Public Class MsgFirmUpdate : Inherits Message

    ''' <summary>
    ''' Premium, OvernightUPL and FeesAndCommissions are written every time, but each is read only
    ''' above version 1, 2 and 3 respectively.
    ''' </summary>
    Const mciMessageVersion = 4                ' Current implimented message version

    ' Version 1:  5 Aug 2009
    ' Version 2:  8 Apr 2013,   Add OTC Premium
    ' Version 3:  28 Aug 2013, Add OvernightUPL
    ' Version 4:  4 Jun 2018, Add Fees & Commissions

    ''' <summary>
    ''' FirmID
    ''' </summary>
    Public FirmID As String

    ''' <summary>
    ''' Server
    ''' </summary>
    Public Server As String

    ''' <summary>
    ''' Timestamp
    ''' </summary>
    Public Time As DateTime

    ''' <summary>
    ''' Total number of accounts
    ''' </summary>
    Public Accounts As Int32

    ''' <summary>
    ''' Total cash balance
    ''' </summary>
    Public TotalBalance As Double

    ''' <summary>
    ''' Total UPL
    ''' </summary>
    Public UPL As Double

    ''' <summary>
    ''' Total RPL
    ''' </summary>
    Public RPL As Double

    ''' <summary>
    ''' Total Margin
    ''' </summary>
    Public Margin As Double

    ''' <summary>
    ''' Total OTC Premium
    ''' </summary>
    Public Premium As Double

    ''' <summary>
    ''' Overnight UPL
    ''' </summary>
    Public OvernightUPL As Double

    ''' <summary>
    ''' Added in version 4; payloads older than that parse it as 0.
    ''' </summary>
    Public FeesAndCommissions As Double

#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.FirmUpdate, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, _
                   pbData As Byte())
        ' The sender's version is kept apart from mciMessageVersion, so ParseMessageBytes can skip
        ' fields the sender did not write.
        MyBase.New(MessageType.FirmUpdate, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

#End Region


    ''' <summary>
    ''' Only the two strings are set here; ParseMessageBytes assigns every numeric field, including
    ''' 0 for those an older version lacks.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.FirmID = ""
        Me.Server = ""
    End Sub


    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As IO.MemoryStream
        Dim oWriter As IO.BinaryWriter

        oStream = New IO.MemoryStream
        oWriter = New IO.BinaryWriter(oStream, Text.Encoding.UTF8)

        ' Both strings use the short-string helper and must be read with ReadShortString.
        WriteShortString(oWriter, Me.FirmID)
        WriteShortString(oWriter, Me.Server)

        ' Time travels as its Int64 tick count and comes back through New Date(ticks) with
        ' DateTimeKind.Unspecified.
        oWriter.Write(Me.Time.Ticks)

        oWriter.Write(Me.Accounts)

        oWriter.Write(Me.TotalBalance)
        ' RPL comes before UPL on the wire, unlike the field order above; ParseMessageBytes reads
        ' them in the same order as here.
        oWriter.Write(Me.RPL)
        oWriter.Write(Me.UPL)
        oWriter.Write(Me.Margin)
        oWriter.Write(Me.Premium)
        oWriter.Write(Me.OvernightUPL)
        oWriter.Write(Me.FeesAndCommissions)

        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oStream As IO.MemoryStream
        Dim oReader As IO.BinaryReader

        oStream = New IO.MemoryStream(pbData)
        oReader = New IO.BinaryReader(oStream, Text.Encoding.UTF8)

        Me.FirmID = ReadShortString(oReader)
        Me.Server = ReadShortString(oReader)
        Me.Time = New Date(oReader.ReadInt64)
        Me.Accounts = oReader.ReadInt32
        Me.TotalBalance = oReader.ReadDouble
        Me.RPL = oReader.ReadDouble
        Me.UPL = oReader.ReadDouble
        Me.Margin = oReader.ReadDouble

        ' Version 2 payload: Premium is read, while OvernightUPL and FeesAndCommissions are set to
        ' 0.
        If MessageVersion > 1 Then
            Me.Premium = oReader.ReadDouble
        Else
            Me.Premium = 0
        End If

        If MessageVersion > 2 Then
            Me.OvernightUPL = oReader.ReadDouble
        Else
            Me.OvernightUPL = 0
        End If

        If MessageVersion > 3 Then
            Me.FeesAndCommissions = oReader.ReadDouble
        Else
            Me.FeesAndCommissions = 0
        End If
    End Sub


    Protected Overrides Function BuildMessageXML() As String
        Dim oXML As Xml.XmlDocument
        Dim oNode As Xml.XmlNode

        oXML = New Xml.XmlDocument
        oNode = oXML.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXML.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "FirmID", Me.FirmID)
        XMLUtil.SaveAttribute(oNode, "Server", Me.Server)
        ' ToString without a format uses the current culture, so the date and number text in these
        ' attributes depends on the machine's locale.
        XMLUtil.SaveAttribute(oNode, "Time", Me.Time.ToString)
        XMLUtil.SaveAttribute(oNode, "Accounts", Me.Accounts.ToString)
        XMLUtil.SaveAttribute(oNode, "TotalBalance", Me.TotalBalance.ToString)
        XMLUtil.SaveAttribute(oNode, "RPL", Me.RPL.ToString)
        XMLUtil.SaveAttribute(oNode, "UPL", Me.UPL.ToString)
        XMLUtil.SaveAttribute(oNode, "Margin", Me.Margin.ToString)
        XMLUtil.SaveAttribute(oNode, "Premium", Me.Premium.ToString)
        XMLUtil.SaveAttribute(oNode, "OvernightUPL", Me.OvernightUPL.ToString)
        XMLUtil.SaveAttribute(oNode, "FeesAndCommissions", Me.FeesAndCommissions.ToString)

        Return oNode.OuterXml
    End Function

End Class
