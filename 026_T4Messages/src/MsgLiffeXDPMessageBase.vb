' Shared base for the derivatives-feed packets. It holds the 16-byte common header fields and
' supplies big-endian encoders and decoders for shorts, integers, bytes and fixed-width
' zero-padded strings. A subclass builds a packet by seeking to offset 16, writing its body, then
' calling WriteHeader, which rewinds and fills in the header using the stream's total length.
' Parsing runs the other way: ParseHeader goes first and leaves the reader at the body.
Imports System.IO
Imports System.Net

Public Class MsgLiffeXDPMessageBase
    Inherits Message

    Private Const mciMessageVersion As Short = 1
    Public PacketType As Short
    Public PacketSeqNum As Integer
    Public SendTime As Integer
    Public ServiceID As Short
    Public DeliveryFlag As Byte
    Public NumberMsgEntries As Byte


    Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory, mciMessageVersion)
    End Sub


    Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piMessageVersion As Short, pbData() As Byte)
        MyBase.New(penMsgType, penCatagory, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub


    ''' <summary>
    ''' Resets five of the header fields to zero; NumberMsgEntries is not among them.
    ''' </summary>
    Protected Overridable Sub BaseInitMessageData()
        PacketType = 0
        PacketSeqNum = 0
        SendTime = 0
        ServiceID = 0
        DeliveryFlag = 0
    End Sub


    '''  <summary>
    '''      Write the common header to the beginning of the messsage
    '''  </summary>
    '''  <param name="poWriter"></param>
    '''  <remarks></remarks>
    Protected Sub WriteHeader(poWriter As BinaryWriter)
        ' Rewinds to overwrite the first 16 bytes the caller left free, so the header must be
        ' written after the body.
        poWriter.Seek(0, SeekOrigin.Begin)

        ' Length covers the whole packet, header included: 16 + 28 = 44 for a refresh response,
        ' written as bytes 00 2C. CShort throws OverflowException once the stream passes 32767
        ' bytes.
        EncodeShortValue(CShort(poWriter.BaseStream.Length), poWriter) ' Length
        EncodeShortValue(PacketType, poWriter)      ' PacketType
        EncodeIntegerValue(PacketSeqNum, poWriter)  ' PacketSeqNum
        EncodeIntegerValue(SendTime, poWriter)      ' SendTime
        EncodeShortValue(ServiceID, poWriter)       ' ServiceID
        EncodeByteValue(DeliveryFlag, poWriter)     ' Delivery Flag
        EncodeByteValue(NumberMsgEntries, poWriter) ' Number of Message Enties
    End Sub


    '''  <summary>
    '''      Parse the common header from the beginning of the message
    '''  </summary>
    '''  <param name="poReader"></param>
    '''  <remarks></remarks>
    Protected Sub ParseHeader(poReader As BinaryReader)
        Dim liLength As Integer

        ' The length field is read only to move the reader on to PacketType; its value is not
        ' kept.
        liLength = DecodeShortValue(poReader) ' Length
        PacketType = DecodeShortValue(poReader) ' PacketType
        PacketSeqNum = DecodeIntegerValue(poReader) ' PacketSeqNum
        SendTime = DecodeIntegerValue(poReader) ' SendTime
        ServiceID = DecodeShortValue(poReader) ' ServiceID
        DeliveryFlag = DecodeByteValue(poReader) ' Delivery Flag
        ' After these 16 bytes the reader sits at the first body field.
        NumberMsgEntries = DecodeByteValue(poReader) ' Number of Message Enties
    End Sub


    ''' <summary>
    '''     Encode common header elements appropriate for the delivery method
    ''' </summary>
    Protected Sub HeaderToXML(poRoot As Xml.XmlNode)
        XMLUtil.SaveAttribute(poRoot, "PacketType", PacketType.ToString())
        XMLUtil.SaveAttribute(poRoot, "PacketSeqNum", PacketSeqNum.ToString())
        XMLUtil.SaveAttribute(poRoot, "SendTime", SendTime.ToString())
        XMLUtil.SaveAttribute(poRoot, "ServiceID", ServiceID.ToString())
        XMLUtil.SaveAttribute(poRoot, "DeliveryFlag", DeliveryFlag.ToString())
        XMLUtil.SaveAttribute(poRoot, "NumberMsgEntries", NumberMsgEntries)
    End Sub

    Protected Sub EncodeStringValue(psValue As String, piLength As Integer, poWriter As BinaryWriter)
        Dim i As Integer

        ' Always writes exactly piLength chars: longer values are cut and shorter ones padded with
        ' zero chars, so "AB" with length 4 gives A B 0 0. BinaryWriter encodes each Char in its
        ' encoding (UTF-8 by default), so the byte width matches piLength only for ASCII text.
        ' psValue must not be Nothing, since its Length is read.
        For i = 0 To piLength - 1
            If (i < psValue.Length) Then
                poWriter.Write(psValue.Chars(i))
            Else
                poWriter.Write(Convert.ToChar(0))
            End If
        Next
    End Sub

    Protected Sub EncodeByteValue(piValue As Byte, poWriter As BinaryWriter)
        poWriter.Write(piValue)
    End Sub

    Protected Sub EncodeShortValue(piValue As Short, poWriter As BinaryWriter)
        ' The feed is big-endian, so on little-endian hosts the bytes are swapped: 20 (0x0014)
        ' goes out as 00 14.
        If BitConverter.IsLittleEndian Then
            poWriter.Write(IPAddress.HostToNetworkOrder(piValue))
        Else
            poWriter.Write(piValue)
        End If
    End Sub

    Protected Sub EncodeIntegerValue(piValue As Integer, poWriter As BinaryWriter)
        If BitConverter.IsLittleEndian Then
            poWriter.Write(IPAddress.HostToNetworkOrder(piValue))
        Else
            poWriter.Write(piValue)
        End If
    End Sub

    Protected Function DecodeStringValue(poReader As BinaryReader, piLength As Integer) As String
        Dim lbArr() As Byte
        Dim i As Integer
        Dim liNullPos As Integer

        liNullPos = piLength
        ' A zero byte ends the text early, so bytes 41 42 00 00 give "AB". With no zero byte, the
        ' whole width is decoded as ASCII.
        lbArr = poReader.ReadBytes(piLength)
        For i = 0 To lbArr.Length - 1
            If (lbArr(i) = 0) Then
                liNullPos = i
                Exit For
            End If
        Next

        Return System.Text.Encoding.ASCII.GetString(lbArr, 0, liNullPos)
    End Function

    Protected Function DecodeByteValue(poReader As BinaryReader) As Byte
        Return poReader.ReadByte()
    End Function

    Protected Function DecodeShortValue(poReader As BinaryReader) As Short
        Dim liValue As Short

        ' Undoes EncodeShortValue's swap on little-endian hosts.
        If BitConverter.IsLittleEndian = True Then
            liValue = IPAddress.NetworkToHostOrder(poReader.ReadInt16())
        Else
            liValue = poReader.ReadInt16()
        End If

        Return liValue
    End Function

    Protected Function DecodeIntegerValue(poReader As BinaryReader) As Integer
        Dim liValue As Integer

        If BitConverter.IsLittleEndian = True Then
            liValue = IPAddress.NetworkToHostOrder(poReader.ReadInt32())
        Else
            liValue = poReader.ReadInt32()
        End If

        Return liValue
    End Function


End Class
