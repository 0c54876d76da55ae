#Region "Usings"

Imports System.Text
Imports System.IO
Imports T4.Utils
#End Region

''' <summary>
''' Request for order-book depth on one market, named by exchange, contract and market IDs. The
''' payload holds three short strings followed by two one-byte enum values.
''' </summary>
Public Class MsgRTDMarketDepthSubscribe
    Inherits Message

    'Implementation of "MarketDepth" message.
    'version 1:
    '-ExchangeID string
    '-ContractID string
    '-MarketID string
    '-DepthBuffer byte
    '-DepthLevels byte


#Region "Constants"
    ''' <summary>
    ''' Passed to the base constructor. ParseMessageBytes reads only the layout listed above, so
    ''' changing that layout means changing this number as well.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1
#End Region


#Region "Members"
    Private msExchangeID As String
    Private msContractID As String
    Private msMarketID As String
    Private meDepthBuffer As DepthBuffer
    Private meDepthLevels As DepthLevels
#End Region

#Region " Constructors "
    'Create a message.
    Public Sub New()
        MyBase.New(MessageType.RTDMarketSubscription, MessageCategory.RTD, mciMessageVersion)
    End Sub

    'Parse Message From Bytes.
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        ' Hands the base both the version read from the wire and this class's own version,
        ' together with the raw payload bytes.
        MyBase.New(MessageType.RTDMarketSubscription, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    'Create a message.
    Public Sub New(ByVal exchangeid As String, ByVal contractid As String, ByVal marketid As String, ByVal depthbuffer As DepthBuffer, ByVal depthlevels As DepthLevels)
        MyBase.New(MessageType.RTDMarketSubscription, MessageCategory.RTD, mciMessageVersion)
        msExchangeID = exchangeid
        msContractID = contractid
        msMarketID = marketid
        meDepthBuffer = depthbuffer
        meDepthLevels = depthlevels
    End Sub
#End Region

#Region " Data "

    ''' <summary>
    ''' Default values: empty IDs, no depth buffer, and best price only.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        msExchangeID = ""
        msContractID = ""
        msMarketID = ""
        meDepthBuffer = DepthBuffer.None
        meDepthLevels = DepthLevels.BestOnly
    End Sub
#End Region

    Public ReadOnly Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return msContractID
        End Get
    End Property

    Public ReadOnly Property MarketID() As String
        Get
            Return msMarketID
        End Get
    End Property

    Public ReadOnly Property DepthBuffer() As DepthBuffer
        Get
            Return meDepthBuffer
        End Get
    End Property

    Public ReadOnly Property DepthLevels() As DepthLevels
        Get
            Return meDepthLevels
        End Get
    End Property



    ''' <summary>
    ''' Field order here is the wire contract, and ParseMessageBytes must read fields in exactly
    ''' this order. The payload carries no field tags, so reordering or inserting a field shifts
    ''' every later read.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lMS As New MemoryStream
        Dim lBW As New BinaryWriter(lMS, Encoding.UTF8)

        Try

            WriteShortString(lBW, msExchangeID)
            WriteShortString(lBW, msContractID)
            WriteShortString(lBW, Me.MarketID)
            WriteInt(lBW, meDepthBuffer, IntSize.Byte)
            ' The depth field is a single byte. A DepthLevels of 255 is sent as 10, so a
            ' parsed copy of this message reports 10, not 255. Building and then parsing does
            ' not give back the same value for this case.
            If meDepthLevels = 255 Then
                WriteInt(lBW, 10, IntSize.Byte)
            Else
                WriteInt(lBW, meDepthLevels, IntSize.Byte)
            End If

            Return lMS.ToArray
        Catch lEx As Exception
            ' The new exception's message is this message's ToXML text, and the original
            ' failure is kept as InnerException. The error therefore shows which field values
            ' were being written.
            Throw New Exception(ToXML, lEx)

        End Try
    End Function


    ''' <summary>
    ''' Reads the layout written by BuildMessageBytes, in the same order. A payload that is too
    ''' short makes BinaryReader throw; that exception is not caught here.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim lMS As New MemoryStream(pbData)
        Dim lBR As New BinaryReader(lMS, Encoding.UTF8)

        msExchangeID = ReadShortString(lBR)
        msContractID = ReadShortString(lBR)
        msMarketID = ReadShortString(lBR)
        ' Each byte is assigned straight to the enum. No check is made that the value names a
        ' defined member.
        meDepthBuffer = ReadInt(lBR, IntSize.Byte)
        meDepthLevels = ReadInt(lBR, IntSize.Byte)

    End Sub

    ''' <summary>
    ''' Builds a description for logging. A failure while adding attributes is not thrown.
    ''' Instead it becomes an Exception child element, and any attributes already added are
    ''' kept.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim lDoc As New System.Xml.XmlDocument
        Dim lRoot As System.Xml.XmlNode = lDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        lDoc.AppendChild(lRoot)

        Try
            XMLUtil.SaveAttribute(lRoot, "ExchangeID", ExchangeID)
            XMLUtil.SaveAttribute(lRoot, "ContractID", ContractID)
            XMLUtil.SaveAttribute(lRoot, "MarketID", MarketID)
            ' Enums are written by name here, unlike MsgRTDMarketDetails, which writes its
            ' enums as integers.
            XMLUtil.SaveAttribute(lRoot, "DepthBuffer", Me.DepthBuffer.ToString)
            XMLUtil.SaveAttribute(lRoot, "DepthLevels", Me.DepthLevels.ToString)
        Catch lEx As Exception
            Dim lElement As System.Xml.XmlNode = lDoc.CreateNode(System.Xml.XmlNodeType.Element, "Exception", "")
            lRoot.AppendChild(lElement)
            XMLUtil.SaveAttribute(lElement, "Exception", lEx.ToString)
        End Try

        Return lRoot.OuterXml
    End Function

End Class
