' Carries an executing group ID and an ordered list of executing login IDs, exposed through Add,
' Count, the default Item indexer and GetEnumerator. The binary form is the group ID, an Int32
' count, and each login ID in list order. ParseMessageBytes rebuilds the list from that count, and
' BuildMessageXML writes one Item child per entry.
Option Strict On
Option Explicit On

Public Class MsgAccountExecutingGroupList
    Inherits Message

    ' 1 initial version
    Private Const mciMessageVersion As Short = 1

    Public ExecutingGroupID As String
    ''' <summary>
    ''' Holds only Strings added through Add or ParseMessageBytes, which lets Item cast each entry
    ''' with CStr. Duplicates are kept.
    ''' </summary>
    Private moCol As ArrayList

    Public Sub New()
        MyBase.New(MessageType.AccountExecutingGroupList, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountExecutingGroupList, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Public Sub Add(ByVal psExecutingLoginID As String)
        moCol.Add(psExecutingLoginID)
    End Sub

    Public ReadOnly Property Count() As Integer
        Get
            Return moCol.Count
        End Get
    End Property

    ''' <summary>
    ''' An index outside 0 to Count - 1 makes ArrayList throw ArgumentOutOfRangeException.
    ''' </summary>
    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As String
        Get
            Return CStr(moCol(index))
        End Get
    End Property

    Public Overloads Function GetEnumerator() As IEnumerator
        Return (moCol.GetEnumerator)
    End Function

    Protected Overrides Sub InitMessageData()
        ExecutingGroupID = ""
        moCol = New ArrayList
    End Sub

    ''' <summary>
    ''' For group "G" with logins "a" and "b", the stream is "G", 2, "a", "b", with each string
    ''' length-prefixed by BinaryWriter.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As [Byte]()
        Dim oBuffer As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oBuffer, System.Text.Encoding.UTF8)

        oWriter.Write(Message.IfNull(ExecutingGroupID, ""))
        oWriter.Write(moCol.Count)
        For liIndex As Integer = 0 To moCol.Count - 1
            oWriter.Write(Item(liIndex))
        Next

        Return oBuffer.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oBuffer As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oBuffer, System.Text.Encoding.UTF8)

        moCol = New ArrayList

        ' Only the group ID is uppercased; login IDs keep the case they were sent in.
        ExecutingGroupID = UCase(oReader.ReadString())

        Dim count As Integer = oReader.ReadInt32()

        ' A count of zero leaves the list empty. Otherwise the count must match the number of
        ' strings that follow, because each loop pass calls ReadString once.
        For liIndex As Integer = 0 To count - 1
            moCol.Add(oReader.ReadString)
        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oStartDoc As New Xml.XmlDocument
        Dim oNode As Xml.XmlNode
        oNode = oStartDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oStartDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "ExecutingGroupID", ExecutingGroupID)
        XMLUtil.SaveAttribute(oNode, "Count", moCol.Count.ToString)
        For liIndex As Integer = 0 To moCol.Count - 1

            Dim oChild As Xml.XmlNode = oStartDoc.CreateNode(Xml.XmlNodeType.Element, "Item", "")
            oNode.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "ExecutingLoginID", Item(liIndex))

        Next

        Return oNode.OuterXml
    End Function

End Class
