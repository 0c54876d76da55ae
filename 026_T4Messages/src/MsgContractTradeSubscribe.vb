Imports System.Xml

''' <summary>
''' Asks to start or stop trade updates for one contract. Older message versions lack the trailing
''' fields.
''' </summary>
Public Class MsgContractTradeSubscribe
    Inherits Message
    ' Make sure to increment CalculateMessageLength() with size of new 
    ' field(s) when adding new instance variables!
    Const mciMessageVersion As Short = 3

    Public ExchangeID As String

    Public ContractID As String

    Public Subscribe As Boolean

    Public Group As String

    Public Delayed As Boolean

    ''' <summary>
    ''' Initialises a new instance of the <see cref="MsgContractTradeSubscribe"/> class.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.ContractTradeSubscribe, MessageCategory.Depth, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Initialises a new instance of the <see cref="MsgContractTradeSubscribe"/> class.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ContractTradeSubscribe, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Initialise all variables belonging to this class
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        ' Nothing assigned to a Boolean is False.
        Subscribe = Nothing
        Group = ""
        Delayed = Nothing

        ' Remember to INCREMENT number off bytes if ADDING any variables here... 
        ' (i.e to MessageLength below) and in CalculateMessageLength() below
    End Sub

    ''' <summary>
    ''' Builds the message data bytes that will be sent over the network
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loStream As New IO.MemoryStream ' 0 bytes
        Dim loWriter As New IO.BinaryWriter(loStream, System.Text.Encoding.UTF8) ' Strings should be UTF8
        ' Write data to stream here using BinaryWriter object (loWriter)
        ' Up to 255 characters in ExchangeID (1 byte)
        Message.WriteShortString(loWriter, ExchangeID)
        ' Up to 255 characters in ContractID (1 byte)
        Message.WriteShortString(loWriter, ContractID)
        ' Fields are always written in current-version layout. A new field must go at the end and
        ' be gated on a higher MessageVersion when parsing.
        Message.WriteBoolean(loWriter, Subscribe)
        Message.WriteShortString(loWriter, Group)
        Message.WriteBoolean(loWriter, Delayed)
        Return loStream.ToArray
    End Function

    ''' <summary>
    ''' Populates this message from the give message data read from the exchange.
    ''' </summary>
    ''' <param name="pbData"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loStream As New IO.MemoryStream(pbData)
        Dim loReader As New IO.BinaryReader(loStream, System.Text.Encoding.UTF8)
        ' Set/read data from stream here using BinaryReader object (loReader)
        ExchangeID = Message.ReadShortString(loReader)
        ContractID = Message.ReadShortString(loReader)
        Subscribe = Message.ReadBoolean(loReader)
        ' Group exists only from version 2 and Delayed only from version 3. Earlier messages stop
        ' before them, so defaults are filled in instead of read.
        If MessageVersion > 1 Then
            Group = Message.ReadShortString(loReader)
        Else
            ' Gives version 1 messages an empty Group, matching InitMessageData.
            Group = ""
        End If
        If MessageVersion > 2 Then
            Delayed = Message.ReadBoolean(loReader)
        Else
            Delayed = False
        End If
    End Sub

    ''' <summary>
    ''' Builds a string describing the message content in xml format.
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode
        loNode = loXmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDoc.AppendChild(loNode)
        XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(loNode, "ContractID", ContractID)
        XMLUtil.SaveAttribute(loNode, "Group", Group)
        XMLUtil.SaveAttribute(loNode, "Delayed", Delayed)
        XMLUtil.SaveAttribute(loNode, "Subscribe", Subscribe)
        Return loNode.OuterXml
    End Function

End Class
