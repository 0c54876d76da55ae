' Two request messages are defined here; each turns its public fields into a byte payload and back
' again. BuildMessageBytes writes the fields in a fixed order with a UTF-8 BinaryWriter over a
' MemoryStream, and ParseMessageBytes reads them back in exactly that order. Fields added in later
' versions sit at the end of the payload and are read only when MessageVersion is high enough, so
' payloads of older versions still parse and the missing fields take defaults. BuildMessageXML
' renders the same fields as a single XML element for debugging and has no effect on the wire
' format.
Option Strict On
Option Explicit On

Imports System.Net.Sockets
Imports System.Text
Imports System.Runtime.InteropServices

''' ----------------------------------------------------------------------------------------------------------------
''' <summary>
''' Message used to request for historical data (TickLast) for specified contract, specified expiry Date and time range
''' </summary>
''' ----------------------------------------------------------------------------------------------------------------
Public Class MsgUserContractDataHistoryRequest
    Inherits Message
    ''' <summary>
    ''' Current layout version. BuildMessageBytes always writes the full version-3 layout, while
    ''' ParseMessageBytes checks MessageVersion to decide how many trailing fields it reads.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 3

    ' General properties
    Public UserID As String
    Public UniqueID As String

    ' ID properties
    Public ExchangeID As String
    Public ContractID As String
    Public ExpiryDate As Integer
    Public StartDate As Date
    Public EndDate As Date

    Public Username As String
    ''' <summary>
    ''' Present on the wire only from version 3 onward; parsing an older payload sets it to False.
    ''' </summary>
    Public LastRecordForEachExpiryOnly As Boolean

    '-------------------------------------------------------------------------------------------------------------
    ' Create a normal variable-length message, with fixed MessageType
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New(MessageType.UserContractDataHistoryRequest, MessageCategory.Misc, _
                    mciMessageVersion)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Construct By Parsing the Data given in the <pbData> byte-array which was received from a network stream
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        ' Both the received version and the current version constant go to the base constructor,
        ' which leaves ParseMessageBytes able to branch on the version that actually arrived.
        MyBase.New(MessageType.UserContractDataHistoryRequest, MessageCategory.Misc, piMessageVersion, _
                    mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Only the string fields are reset here. ExpiryDate, StartDate, EndDate and the flag keep
    ''' their type defaults (0, Date.MinValue, False) until they are set or parsed.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        UserID = ""
        UniqueID = ""
        ExchangeID = ""
        ContractID = ""
        Username = ""
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Converts The Message variables into a form that can be sent as an array of Bytes
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream
        Dim oBinWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)

        ' UserID and UniqueID come first, before the contract identity fields, in both the writer
        ' and the reader.
        Message.WriteShortString(oBinWriter, UserID)
        Message.WriteShortString(oBinWriter, UniqueID)

        Message.WriteShortString(oBinWriter, ExchangeID)
        Message.WriteShortString(oBinWriter, ContractID)

        ' ExpiryDate is a fixed 4-byte Int32, and each date is sent as its 8-byte Int64 tick
        ' count. The DateTimeKind is not carried, so a parsed date comes back with Kind
        ' Unspecified.
        oBinWriter.Write(ExpiryDate)
        oBinWriter.Write(StartDate.Ticks)
        oBinWriter.Write(EndDate.Ticks)

        ' These two fields trail every version-1 field, so a version-1 payload ends after EndDate
        ' and a version-2 payload ends after Username.
        Message.WriteShortString(oBinWriter, Username)
        Message.WriteBoolean(oBinWriter, LastRecordForEachExpiryOnly)

        Return oMemStream.ToArray
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' Populates the Message Variables by parsing an array of bytes that is Received from a network
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oBinReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        ' The reads must mirror BuildMessageBytes field for field. Swapping or inserting a read
        ' shifts every later field and misreads the rest of the payload.
        UserID = Message.ReadShortString(oBinReader)
        UniqueID = Message.ReadShortString(oBinReader)

        ExchangeID = Message.ReadShortString(oBinReader)
        ContractID = Message.ReadShortString(oBinReader)

        ExpiryDate = oBinReader.ReadInt32
        StartDate = New Date(oBinReader.ReadInt64)
        EndDate = New Date(oBinReader.ReadInt64)

        ' Worked case: a version-2 payload reads Username here and skips the next block, leaving
        ' the flag False. A version-1 payload skips both, so Username is "" and the flag is False.
        If MessageVersion > 1 Then
            Username = Message.ReadShortString(oBinReader)
        Else
            Username = ""
        End If

        ' A new field belongs after this block, behind a new version check and a raised
        ' mciMessageVersion, so that older payloads still parse.
        If MessageVersion > 2 Then
            LastRecordForEachExpiryOnly = Message.ReadBoolean(oBinReader)
        Else
            LastRecordForEachExpiryOnly = False
        End If
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Create an XML representation of the message for debugging
    '------------------------------------------------------------------------------------------------------------- 
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNode As Xml.XmlNode

        ' The element is named after MessageType. Attribute order (Username is second here)
        ' follows no rule and does not need to match the byte order.
        oXmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlNode)

        XMLUtil.SaveAttribute(oXmlNode, "UserID", UserID)
        XMLUtil.SaveAttribute(oXmlNode, "Username", Username)
        XMLUtil.SaveAttribute(oXmlNode, "UniqueID", UniqueID)

        XMLUtil.SaveAttribute(oXmlNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oXmlNode, "ContractID", ContractID)

        XMLUtil.SaveAttribute(oXmlNode, "ExpiryDate", ExpiryDate)
        XMLUtil.SaveAttribute(oXmlNode, "StartDate", StartDate)
        XMLUtil.SaveAttribute(oXmlNode, "EndDate", EndDate)

        XMLUtil.SaveAttribute(oXmlNode, "LastRecordForEachExpiryOnly", LastRecordForEachExpiryOnly)

        Return oXmlNode.OuterXml
    End Function
End Class

''' ----------------------------------------------------------------------------------------------------------------
''' <summary>
''' Message used to request for historical data (TickLast) for specified contract and specified expiry Date
''' </summary>
''' ----------------------------------------------------------------------------------------------------------------
Public Class MsgUserContractDataRequest
    Inherits Message
    ''' <summary>
    ''' Version 2 adds only the trailing Username. A version-1 payload stops after MinExpiryDate.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 2

    ' General properties
    Public UserID As String
    Public UniqueID As String
    ' ID properties
    Public ExchangeID As String
    Public ContractID As String
    ''' <summary>
    ''' Unlike the history request, this message carries one Int32 expiry value and no start or end
    ''' date.
    ''' </summary>
    Public MinExpiryDate As Integer
    Public Username As String

    '-------------------------------------------------------------------------------------------------------------
    ' Create a normal variable-length message, with fixed MessageType
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New()
        MyBase.New(MessageType.UserContractDataRequest, MessageCategory.Misc, mciMessageVersion)
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Construct By Parsing the Data given in the <pbData> byte-array which was received from a network stream
    '-------------------------------------------------------------------------------------------------------------
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        ' As with the history request, the version that arrived is handed on so that
        ' ParseMessageBytes can skip the fields the sender did not write.
        MyBase.New(MessageType.UserContractDataRequest, MessageCategory.Misc, piMessageVersion, _
                   mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Strings start as "" rather than Nothing. MinExpiryDate stays 0 unless it is set.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        UserID = ""
        UniqueID = ""
        ExchangeID = ""
        ContractID = ""
        Username = ""
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Converts The Message variables into a form that can be sent as an array of Bytes
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemStream As New System.IO.MemoryStream
        Dim oBinWriter As New System.IO.BinaryWriter(oMemStream, System.Text.Encoding.UTF8)

        Message.WriteShortString(oBinWriter, UserID)
        Message.WriteShortString(oBinWriter, UniqueID)

        Message.WriteShortString(oBinWriter, ExchangeID)
        Message.WriteShortString(oBinWriter, ContractID)

        ' Written as a fixed 4-byte Int32 between ContractID and Username, and read back with
        ' ReadInt32 in the same position.
        oBinWriter.Write(MinExpiryDate)

        Message.WriteShortString(oBinWriter, Username)
        Return oMemStream.ToArray
    End Function

    '-------------------------------------------------------------------------------------------------------------
    ' Populates the Message Variables by parsing an array of bytes that is Received from a network
    '-------------------------------------------------------------------------------------------------------------
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemStream As New System.IO.MemoryStream(pbData)
        Dim oBinReader As New System.IO.BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        ' The read order matches BuildMessageBytes: UserID, UniqueID, ExchangeID, ContractID,
        ' MinExpiryDate, then Username when the version allows it.
        UserID = Message.ReadShortString(oBinReader)
        UniqueID = Message.ReadShortString(oBinReader)

        ExchangeID = Message.ReadShortString(oBinReader)
        ContractID = Message.ReadShortString(oBinReader)

        MinExpiryDate = oBinReader.ReadInt32

        ' Username is read only for versions above 1. A version-1 payload ends after
        ' MinExpiryDate, so Username falls back to "".
        If MessageVersion > 1 Then
            Username = Message.ReadShortString(oBinReader)
        Else
            Username = ""
        End If
    End Sub

    '-------------------------------------------------------------------------------------------------------------
    ' Create an XML representation of the message for debugging
    '------------------------------------------------------------------------------------------------------------- 
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlNode As Xml.XmlNode

        ' Debug rendering only. Each field becomes an attribute on one element named after
        ' MessageType, and this output is never parsed back into the message.
        oXmlNode = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlNode)

        XMLUtil.SaveAttribute(oXmlNode, "UserID", UserID)
        XMLUtil.SaveAttribute(oXmlNode, "Username", Username)
        XMLUtil.SaveAttribute(oXmlNode, "UniqueID", UniqueID)

        XMLUtil.SaveAttribute(oXmlNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oXmlNode, "ContractID", ContractID)

        XMLUtil.SaveAttribute(oXmlNode, "MinExpiryDate", MinExpiryDate)

        Return oXmlNode.OuterXml
    End Function
End Class
