' A compact order-update list for one market and account whose entries are the D forms derived
' from MsgOrderUpdateBaseD. A conversion constructor maps each entry of a MsgOrderUpdateMulti,
' plain or wrapped 2 form, to its D counterpart, unwrapping the wrapper first. Building writes the
' short-string header, then the count, then each entry's type, version and byte length as
' Write7BitInt values followed by its bytes. Parsing reads the same sequence and decodes each
' slice by type. The XML puts the header and the count on the root element, with each entry's XML
' inside it.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Messages.MessageCategory

Public Class MsgOrderUpdateMultiD
    Inherits Message
    Private Const mciMessageVersion As Short = 1

    Public MarketID As String
    Public AccountID As String
    Public Historical As Boolean 'TRUE = the request shouldn't be listed on market maps
    '       Shouldn't update the last tick time
    '       Shouldn't add to notifications
    '       Shouldn't calculate postionsm etc...

    Public List As List(Of MsgOrderUpdateBaseD)


    Public Sub New()

        MyBase.New(T4.Messages.MessageType.OrderUpdateMultiD, T4.Messages.MessageCategory.Order, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())

        MyBase.New(T4.Messages.MessageType.OrderUpdateMultiD, T4.Messages.MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    <Obsolete("Not needed when all clients are running 4.7.14")>
    Public Sub New(ByVal poMessage As MsgOrderUpdateMulti)
        MyBase.New(T4.Messages.MessageType.OrderUpdateMultiD, T4.Messages.MessageCategory.Order, mciMessageVersion)

        TagDataCopyFrom(poMessage)
        MarketID = poMessage.MarketID
        AccountID = poMessage.AccountID
        Historical = poMessage.Historical

        List = New List(Of MsgOrderUpdateBaseD)
        Dim omessage As Message
        ' Entries are matched by MessageType, so a MsgOrderUpdateFailed2 and a
        ' MsgOrderUpdateFailed both end up as a MsgOrderUpdateFailedD built from the plain update.
        For Each omessage In poMessage
            Select Case omessage.MessageType
                Case MessageType.OrderUpdate
                    List.Add(New MsgOrderUpdateD(CType(omessage, MsgOrderUpdate)))

                Case MessageType.OrderUpdate2
                    List.Add(New MsgOrderUpdateD(CType(omessage, MsgOrderUpdate2).Update))

                Case MessageType.OrderUpdateFailed
                    List.Add(New MsgOrderUpdateFailedD(CType(omessage, MsgOrderUpdateFailed)))

                Case MessageType.OrderUpdateFailed2
                    List.Add(New MsgOrderUpdateFailedD(CType(omessage, MsgOrderUpdateFailed2).Update))

                Case MessageType.OrderUpdateStatus
                    List.Add(New MsgOrderUpdateStatusD(CType(omessage, MsgOrderUpdateStatus)))

                Case MessageType.OrderUpdateStatus2
                    List.Add(New MsgOrderUpdateStatusD(CType(omessage, MsgOrderUpdateStatus2).Update))

                Case MessageType.OrderUpdateTrade
                    List.Add(New MsgOrderUpdateTradeD(CType(omessage, MsgOrderUpdateTrade)))

                Case MessageType.OrderUpdateTrade2
                    List.Add(New MsgOrderUpdateTradeD(CType(omessage, MsgOrderUpdateTrade2).Update))

                Case MessageType.OrderUpdateTradeLeg
                    List.Add(New MsgOrderUpdateTradeLegD(CType(omessage, MsgOrderUpdateTradeLeg)))

                Case MessageType.OrderUpdateTradeLeg2
                    List.Add(New MsgOrderUpdateTradeLegD(CType(omessage, MsgOrderUpdateTradeLeg2).Update))

                ' Order history requests are skipped, and since there is no Case Else any other
                ' type is dropped too, so List.Count can be smaller than the source's count.
                Case MessageType.OrderHistoryRequest

                Case MessageType.OrderHistoryRequestD

            End Select
        Next
    End Sub

    Protected Overrides Sub InitMessageData()

        MarketID = ""
        AccountID = ""
        Historical = False

        List = New List(Of MsgOrderUpdateBaseD)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMemoryStream As MemoryStream
        Dim oBinaryWriter As BinaryWriter

        Dim omsg As MsgOrderUpdateBaseD = Nothing
        Dim i As Integer

        oMemoryStream = New MemoryStream
        oBinaryWriter = New BinaryWriter(oMemoryStream, Encoding.UTF8)

        WriteShortString(oBinaryWriter, MarketID)
        WriteShortString(oBinaryWriter, AccountID)
        WriteBoolean(oBinaryWriter, Historical)

        ' As in MsgOrderUpdateMulti2, an error is traced and then rethrown, so no partly
        ' written bytes are returned.
        Try
            ' Every number in this layout, the count included, goes through Write7BitInt, unlike
            ' the fixed Int16 and Int32 fields of MsgOrderUpdateMulti2.
            Write7BitInt(oBinaryWriter, List.Count)

            For i = 0 To List.Count - 1
                omsg = List(i)
                ' Type, version and length precede each entry's bytes, and ParseMessageBytes reads
                ' the same four items in the same order.
                Write7BitInt(oBinaryWriter, CInt(omsg.MessageType))
                Write7BitInt(oBinaryWriter, omsg.MessageVersion)
                Write7BitInt(oBinaryWriter, omsg.Bytes.Length)
                oBinaryWriter.Write(omsg.Bytes)
            Next

        Catch ex As Exception
            Trace.WriteLine(String.Format("MsgOrderUpdateMultiD::BuildMessageBytes Count: {0}, i: {1}, omsg=nothing: {2}, Error: {3}", _
                                            List.Count, i, (omsg Is Nothing), ex.ToString, "Error"))
            Throw
        End Try


        Return oMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim oMemoryStream As MemoryStream
        Dim oBinaryReader As BinaryReader

        oMemoryStream = New MemoryStream(pbData)
        oBinaryReader = New BinaryReader(oMemoryStream, Encoding.UTF8)

        MarketID = ReadShortString(oBinaryReader)
        AccountID = UCase(ReadShortString(oBinaryReader))
        Historical = ReadBoolean(oBinaryReader)

        List = New List(Of MsgOrderUpdateBaseD)

        Dim iMessageType As Integer
        Dim iVersion As Integer
        Dim iLen As Integer
        Dim omsg As Message
        Dim bytes() As Byte

        ' The loop bound is read once, before any record, which matches BuildMessageBytes writing
        ' the count ahead of the entries.
        For i As Integer = 0 To Read7BitInt(oBinaryReader) - 1
            iMessageType = Read7BitInt(oBinaryReader)
            iVersion = Read7BitInt(oBinaryReader)
            iLen = Read7BitInt(oBinaryReader)
            bytes = oBinaryReader.ReadBytes(iLen)


            ' The values are narrowed back to Short, the widths the message factory takes.
            omsg = Message.GetMessageFromMessageType(CShort(iMessageType), CShort(iVersion), bytes)

            ' If a decoded entry is not a MsgOrderUpdateBaseD, this cast throws and the parse
            ' ends.
            List.Add(CType(omsg, MsgOrderUpdateBaseD))

            omsg = Nothing
        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oXmlDoc As XmlDocument
        Dim oMessage As XmlNode
        Dim omsg As Message

        oXmlDoc = New XmlDocument
        oMessage = oXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oMessage)

        XMLUtil.SaveAttribute(oMessage, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oMessage, "AccountID", AccountID)
        XMLUtil.SaveAttribute(oMessage, "Historical", Historical)
        ' The Count attribute repeats List.Count alongside the child elements.
        XMLUtil.SaveAttribute(oMessage, "Count", List.Count)

        Dim osb As StringBuilder = New StringBuilder
        For i As Integer = 0 To List.Count - 1
            omsg = List(i)

            osb.Append(omsg.ToXML)
        Next
        ' The joined entry XML is assigned as InnerXml, which parses it into child nodes of the
        ' root element rather than escaping it as text.
        oMessage.InnerXml = osb.ToString

        Return oMessage.OuterXml
    End Function

End Class
