' Carries the reply to a market-creation request: the request's ID, a CreateMarketResult status
' with free-text detail, and the exchange, contract, market and reference values. It has a
' version-1 constructor for outgoing replies and a byte-array constructor for received ones, with
' overrides that define the binary and XML forms. The binary layout places the status, written
' through Write7BitInt, between BinaryWriter strings, so the build and parse sequences must change
' together.
Option Explicit On
Option Strict On

''' <summary>
''' API to Client (Application) - Market creation response
''' </summary>
Public Class MsgCreateMarketResponse
    Inherits Message

#Region "constants"
    Private Const mciMessageVersion As Short = 1
#End Region

#Region " Declarations "

    Public RequestID As String
    Public Status As CreateMarketResult
    Public StatusDetail As String
    Public ExchangeID As String
    Public ContractID As String
    Public MarketID As String
    Public MarketRef As String

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.CreateMarketResponse, T4.Messages.MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.CreateMarketResponse, T4.Messages.MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
    End Sub

#End Region

#Region " Property Data Storage "

    Protected Overrides Sub InitMessageData()

        RequestID = ""
        ' Status starts at whichever CreateMarketResult member has the value 0.
        Status = CType(0, CreateMarketResult)
        StatusDetail = ""
        ExchangeID = ""
        ContractID = ""
        MarketID = ""
        MarketRef = ""

    End Sub

#End Region

#Region " Message Data Handling "

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMS As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)

        oWriter.Write(RequestID)
        ' Read7BitInt in ParseMessageBytes must consume exactly what this writes, because every
        ' later string is read straight after it.
        Write7BitInt(oWriter, Status)
        oWriter.Write(StatusDetail)
        oWriter.Write(ExchangeID)
        oWriter.Write(ContractID)
        oWriter.Write(MarketID)
        oWriter.Write(MarketRef)

        Return oMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' This function should be called from the message constructor

        Dim oMS As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMS, System.Text.Encoding.UTF8)

        ' Upper-casing keeps a parsed RequestID in the same case as the GUID-based IDs
        ' MsgCreateMarket generates, whatever case the sender used.
        RequestID = oReader.ReadString.ToUpper
        Status = CType(Read7BitInt(oReader), CreateMarketResult)
        StatusDetail = oReader.ReadString
        ExchangeID = oReader.ReadString
        ContractID = oReader.ReadString
        MarketID = oReader.ReadString
        MarketRef = oReader.ReadString

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oNode As System.Xml.XmlNode

        oNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "RequestID", RequestID)
        ' Enum ToString emits the member name, or the bare number when the value matches no
        ' member.
        XMLUtil.SaveAttribute(oNode, "Status", Status.ToString)
        XMLUtil.SaveAttribute(oNode, "StatusDetail", StatusDetail)
        XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(oNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oNode, "MarketRef", MarketRef)

        Return oNode.OuterXml

    End Function

#End Region

End Class
