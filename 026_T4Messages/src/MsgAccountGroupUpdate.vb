' Sends the summed figures of one account group, together with its firm, server, a
' GroupEmptyOnServer flag and the member account IDs. The binary layout grew by appending fields,
' and ParseMessageBytes reads each later block only when MessageVersion is high enough.
' BuildMessageBytes always writes the full version-5 layout. BuildMessageXML mirrors most of the
' fields as attributes, with one Account child per ID.
Option Strict On
Option Explicit On

''' <summary>
''' This message contains a total of all of the values from the accounts 
''' (that are not yet closed) within a particular account group
''' </summary>
Public Class MsgAccountGroupUpdate
    Inherits Message

    ' 1 initial version
    ' 2 Added Account List
    ' 3 Added AvailableCash
    ' 4 Added NetEquity
    ' 5 Added Firm (account.parentfirm)
    Private Const mciMessageVersion As Short = 5

    Public FirmID As String
    Public Firm As String        ' account.parentfirm = GroupID
    Public GroupName As String
    Public Server As String
    Public GroupEmptyOnServer As Boolean ' if GroupEmptyOnServer, deleted on client
    Public Balance As Double
    Public Time As Date
    Public UPL As Double
    Public RPL As Double
    Public Margin As Double
    Public Premium As Double
    Public NetEquity As Double
    Public OvernightUPL As Double
    Public FeesAndCommissions As Double

    Public AvailableCash As Double

    ''' <summary>
    ''' Filled only by ParseMessageBytes, since the build writes AccountList.Count instead. The XML
    ''' reports this field, so on a locally built message its Accounts attribute is whatever was
    ''' assigned here.
    ''' </summary>
    Public Accounts As Integer
    Public AccountList As List(Of String)

    Public Sub New()
        MyBase.New(MessageType.AccountGroupUpdate, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountGroupUpdate, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        AccountList = New List(Of String)
        GroupName = ""
        Server = ""
        FirmID = ""
        Firm = ""
    End Sub

    ''' <summary>
    ''' The layout is FirmID, GroupName, Server, flag, Time ticks, Int32 count, Balance, RPL, UPL,
    ''' Margin, Premium, OvernightUPL, FeesAndCommissions, the IDs, AvailableCash, NetEquity, Firm.
    ''' The count sits well before the IDs it describes, and the parser depends on exactly this
    ''' order.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As [Byte]()
        Dim oBuffer As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oBuffer, System.Text.Encoding.UTF8)

        ' Guards against the list having been set to Nothing after construction, since the count
        ' and the loop below dereference it.
        If AccountList Is Nothing Then AccountList = New List(Of String)

        ' The string fields go through BinaryWriter.Write(String), which throws on Nothing;
        ' InitMessageData sets each of them to an empty string.
        oWriter.Write(FirmID)
        oWriter.Write(GroupName)
        oWriter.Write(Server)
        oWriter.Write(GroupEmptyOnServer)
        oWriter.Write(Time.Ticks)
        oWriter.Write(AccountList.Count)
        oWriter.Write(Balance)
        oWriter.Write(RPL)
        oWriter.Write(UPL)
        oWriter.Write(Margin)
        oWriter.Write(Premium)
        oWriter.Write(OvernightUPL)
        oWriter.Write(FeesAndCommissions)

        For Each i As String In AccountList
            oWriter.Write(i)
        Next
        oWriter.Write(AvailableCash)
        oWriter.Write(NetEquity)
        oWriter.Write(Firm)

        Return oBuffer.ToArray
    End Function

    ''' <summary>
    ''' Version 1 stops after FeesAndCommissions, 2 adds the IDs, 3 adds AvailableCash, 4 adds
    ''' NetEquity and 5 adds Firm. For a version-3 payload the IDs and AvailableCash are read, while
    ''' NetEquity and Firm keep their previous values.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oBuffer As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oBuffer, System.Text.Encoding.UTF8)

        FirmID = oReader.ReadString
        GroupName = oReader.ReadString
        Server = oReader.ReadString
        GroupEmptyOnServer = oReader.ReadBoolean
        Time = New Date(oReader.ReadInt64)
        Accounts = oReader.ReadInt32
        Balance = oReader.ReadDouble
        RPL = oReader.ReadDouble
        UPL = oReader.ReadDouble
        Margin = oReader.ReadDouble
        Premium = oReader.ReadDouble
        OvernightUPL = oReader.ReadDouble
        FeesAndCommissions = oReader.ReadDouble

        ' A version-1 payload still carries the count, so Accounts can be nonzero while
        ' AccountList stays empty.
        If MessageVersion > 1 Then
            If AccountList Is Nothing Then AccountList = New List(Of String)

            For liIndex As Integer = 0 To Accounts - 1
                AccountList.Add(oReader.ReadString)
            Next
        End If

        If MessageVersion > 2 Then
            AvailableCash = oReader.ReadDouble
        End If
        If MessageVersion > 3 Then
            NetEquity = oReader.ReadDouble
        End If
        If MessageVersion > 4 Then
            Firm = oReader.ReadString
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oStartDoc As New Xml.XmlDocument
        Dim oNode As Xml.XmlNode

        oNode = oStartDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oStartDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "FirmID", FirmID)
        XMLUtil.SaveAttribute(oNode, "Firm", Firm)
        XMLUtil.SaveAttribute(oNode, "GroupName", GroupName)
        XMLUtil.SaveAttribute(oNode, "Server", Server)
        ' In the XML, GroupEmptyOnServer appears under the attribute name ServerNoAccounts.
        XMLUtil.SaveAttribute(oNode, "ServerNoAccounts", GroupEmptyOnServer)
        XMLUtil.SaveAttribute(oNode, "Time", Time)
        XMLUtil.SaveAttribute(oNode, "Accounts", Accounts)
        XMLUtil.SaveAttribute(oNode, "Balance", Balance)
        XMLUtil.SaveAttribute(oNode, "RPL", RPL.ToString)
        XMLUtil.SaveAttribute(oNode, "UPL", UPL.ToString)
        XMLUtil.SaveAttribute(oNode, "Margin", Margin.ToString)
        XMLUtil.SaveAttribute(oNode, "Premium", Premium.ToString)

        XMLUtil.SaveAttribute(oNode, "OvernightUPL", OvernightUPL.ToString)
        XMLUtil.SaveAttribute(oNode, "FeesAndCommissions", FeesAndCommissions.ToString)


        For Each i As String In AccountList
            Dim oChild As Xml.XmlNode = oStartDoc.CreateNode(Xml.XmlNodeType.Element, "Account", "")
            oNode.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "AccountID", i)
        Next

        XMLUtil.SaveAttribute(oNode, "AvailableCash", AvailableCash)
        XMLUtil.SaveAttribute(oNode, "NetEquity", NetEquity)

        Return oNode.OuterXml
    End Function

End Class
