' Holds one account group's totals (balance, margin, cash, realized and unrealized P&L, fees,
' premium and net equity) plus its status and the IDs of its accounts. BuildMessageBytes writes
' every field in one fixed order. ParseMessageBytes reads them back in the same order without
' checking MessageVersion, so both sides must share the full current layout. BuildMessageXML emits
' the same data as attributes, with one Account child per ID.
Option Strict On
Option Explicit On

''' <summary>
''' This message is sent by the server during log on. It holds the list of accounts in the group
''' </summary>
Public Class MsgAccountGroupSnapshot
    Inherits Message

    ' 1 initial version
    ' 2 Added AvailableCash to the group
    ' 3 Added RPL,UPL,Margin to the main view group
    ' 4 OvernightUPL in the account group
    ' 5 Added FeesAndCommissions 
    Private Const mciMessageVersion As Short = 5

    Public FirmID As String
    Public GroupName As String
    Public Balance As Double
    Public Time As Date
    Public Margin As Double
    ''' <summary>
    ''' Set only by ParseMessageBytes from the transmitted count. BuildMessageBytes writes
    ''' AccountList.Count instead, so a locally filled message never sends this field.
    ''' </summary>
    Public Accounts As Integer
    Public AccountList As List(Of String)
    Public Status As AccountStatus
    Public AvailableCash As Double

    Public RPL As Double
    Public UPL As Double

    Public OvernightUPL As Double

    Public FeesAndCommissions As Double
    Public Premium As Double

    Public NetEquity As Double

    Public Sub New()
        MyBase.New(MessageType.AccountGroupSnapshot, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountGroupSnapshot, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Numeric totals and Time are not reset here. FirmID and GroupName start as empty strings
    ''' because BinaryWriter.Write throws on Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountList = New List(Of String)
        GroupName = ""
        FirmID = ""
        Status = CType(0, AccountStatus)
    End Sub

    Protected Overrides Function BuildMessageBytes() As [Byte]()

        Dim oBuffer As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oBuffer, System.Text.Encoding.UTF8)

        oWriter.Write(FirmID)
        oWriter.Write(GroupName)
        ' Only the ticks are sent, so the DateTimeKind is lost and the reader gets a Date of kind
        ' Unspecified.
        oWriter.Write(Time.Ticks)
        oWriter.Write(Balance)

        ' the next 2 values are new and will break compatibility
        ' if the main view is updated - but since the underlying 
        ' group is from the account group, it is updated also
        ' and immediately some data was updated here
        oWriter.Write(Margin)
        ' The count comes before the IDs, and ParseMessageBytes uses it as its loop bound.
        oWriter.Write(AccountList.Count)
        For Each i As String In AccountList
            oWriter.Write(i)
        Next

        ' Status travels as its Int32 value, and because it is read back with CType, any integer
        ' is accepted.
        oWriter.Write(CInt(Status))
        oWriter.Write(AvailableCash)

        oWriter.Write(RPL)
        oWriter.Write(UPL)

        oWriter.Write(OvernightUPL)
        oWriter.Write(FeesAndCommissions)
        oWriter.Write(Premium)

        oWriter.Write(NetEquity)

        Return oBuffer.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oBuffer As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oBuffer, System.Text.Encoding.UTF8)

        ' Appends to the existing AccountList rather than clearing it, so any IDs already present
        ' stay ahead of the parsed ones.
        If AccountList Is Nothing Then AccountList = New List(Of String)
        FirmID = oReader.ReadString
        GroupName = oReader.ReadString
        Time = New Date(oReader.ReadInt64)
        Balance = oReader.ReadDouble()

        ' broke compatibility
        Margin = oReader.ReadDouble()
        Accounts = oReader.ReadInt32()
        If AccountList Is Nothing Then AccountList = New List(Of String)
        For liIndex As Integer = 0 To Accounts - 1
            AccountList.Add(oReader.ReadString)
        Next

        ' From here on every field is read unconditionally, so a payload that ends early makes
        ' BinaryReader throw EndOfStreamException.
        Status = CType(oReader.ReadInt32, AccountStatus)
        AvailableCash = oReader.ReadDouble()
        RPL = oReader.ReadDouble()
        UPL = oReader.ReadDouble()
        OvernightUPL = oReader.ReadDouble()
        FeesAndCommissions = oReader.ReadDouble()
        Premium = oReader.ReadDouble()
        NetEquity = oReader.ReadDouble()
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oStartDoc As New Xml.XmlDocument
        Dim oNode As Xml.XmlNode
        oNode = oStartDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oStartDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "FirmID", FirmID)
        XMLUtil.SaveAttribute(oNode, "GroupName", GroupName)
        XMLUtil.SaveAttribute(oNode, "Time", Time)
        XMLUtil.SaveAttribute(oNode, "Balance", Balance)
        XMLUtil.SaveAttribute(oNode, "Margin", Margin.ToString)

        For Each i As String In AccountList
            Dim oChild As Xml.XmlNode = oStartDoc.CreateNode(Xml.XmlNodeType.Element, "Account", "")
            oNode.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "AccountID", i)
        Next

        XMLUtil.SaveAttribute(oNode, "Status", Status.ToString)

        XMLUtil.SaveAttribute(oNode, "AvailableCash", AvailableCash)

        XMLUtil.SaveAttribute(oNode, "RPL", RPL)
        XMLUtil.SaveAttribute(oNode, "UPL", UPL)

        XMLUtil.SaveAttribute(oNode, "OvernightUPL", OvernightUPL)
        XMLUtil.SaveAttribute(oNode, "FeesAndCommissions", FeesAndCommissions)
        XMLUtil.SaveAttribute(oNode, "Premium", Premium)
        XMLUtil.SaveAttribute(oNode, "NetEquity", NetEquity)

        Return oNode.OuterXml
    End Function

End Class
