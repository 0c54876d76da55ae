Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Eurex ETI News response message
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETINews
    Inherits MsgEurexETIBase

#Region "Member Variables"

    ''' <summary>
    ''' These three fields form the whole News body that follows the RBC header.
    ''' </summary>
    Public OrigTime As Date?
    Public Headline As String
    Public VarText As String

#End Region

#Region "Constructors"

    Public Sub New()
        MyBase.New(MessageType.EurexETINews, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETINews, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Initialize member variables
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' All three fields start empty. A parse with a zero counter sets VarText back to
        ' Nothing as well.
        OrigTime = Nothing
        Headline = Nothing
        VarText = Nothing
    End Sub

    ''' <summary>
    ''' Build Message Data
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMemStream As New MemoryStream()
        Dim oWriter As New BinaryWriter(oMemStream, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRBCHeader(oWriter)
                ETIWriteUTCTimestamp(oWriter, OrigTime)
                Dim length As UInt16 = 0
                ' A null VarText leaves the counter at 0 and writes a zero-width field. An
                ' empty string does the same, and both read back as Nothing.
                If Not VarText Is Nothing Then
                    ' A VarText longer than 65535 characters makes Convert.ToUInt16 throw an
                    ' OverflowException before the cap is reached.
                    length = Convert.ToUInt16(VarText.Length)
                    ' Rounds up to a multiple of 8.
                    ' So 13 characters give 13 + 3 = 16, 16 characters stay 16, and 1997 give
                    ' 1997 + 3 = 2000, which the cap leaves at 2000.
                    length += Convert.ToUInt16((8 - length Mod 8) Mod 8)
                    length = Math.Min(length, Convert.ToUInt16(2000))
                End If
                ' The counter comes before the headline and pad, so the reader knows the
                ' VarText width before reaching it. Moving it breaks ParseMessageBytes.
                ETIWriteCounter16(oWriter, length)
                ETIWriteString(oWriter, Headline, 256)
                ETIWritePad(oWriter, 6)
                ' The field is written at the width held in the counter, not at the text
                ' length, so the reader can consume exactly that many bytes after the pad.
                ETIWriteString(oWriter, VarText, length)
            ' Version 1 and these versions share one layout. Any other version matches no case
            ' and yields an empty byte array.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131,
                 140
                WriteRBCHeader(oWriter)
                ETIWriteUTCTimestamp(oWriter, OrigTime)
                Dim length As UInt16 = 0
                If Not VarText Is Nothing Then
                    length = Convert.ToUInt16(VarText.Length)
                    length += Convert.ToUInt16((8 - length Mod 8) Mod 8)
                    length = Math.Min(length, Convert.ToUInt16(2000))
                End If
                ETIWriteCounter16(oWriter, length)
                ETIWriteString(oWriter, Headline, 256)
                ETIWritePad(oWriter, 6)
                ETIWriteString(oWriter, VarText, length)
        End Select
        Return oMemStream.ToArray()

    End Function

    ''' <summary>
    ''' Parse Message Data
    ''' </summary>
    ''' <param name="pbData">Message data to parse</param>
    ''' <remarks></remarks>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())

        Dim oMemStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMemStream, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadRBCHeader(oReader)
                OrigTime = ETIReadUTCTimestamp(oReader)
                ' This is the width of the VarText field in bytes, as written by
                ' BuildMessageBytes. It is not a character count of the original text.
                Dim length As UInt16? = ETIReadCounter16(oReader)
                ' The headline always occupies 256 bytes, so the pad and VarText start at the
                ' same place whatever its content.
                Headline = ETIReadString(oReader, 256)
                ETIReadPad(oReader, 6)
                ' A counter of 0, or one read as Nothing, fails this test, so VarText comes
                ' back as Nothing even when an empty string was sent.
                If length > 0 Then
                    VarText = ETIReadString(oReader, Convert.ToInt32(length))
                Else
                    VarText = Nothing
                End If
            ' Same layout as version 1. A version not listed here reads nothing and leaves
            ' every field as it was before the call.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131,
                 140
                ReadRBCHeader(oReader)
                OrigTime = ETIReadUTCTimestamp(oReader)
                Dim length As UInt16? = ETIReadCounter16(oReader)
                Headline = ETIReadString(oReader, 256)
                ETIReadPad(oReader, 6)
                If length > 0 Then
                    VarText = ETIReadString(oReader, Convert.ToInt32(length))
                Else
                    VarText = Nothing
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Build XML Data
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function BuildMessageXML() As String

        Dim oXMLDocument As New System.Xml.XmlDocument
        Dim oXMLNode As System.Xml.XmlNode = oXMLDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
        oXMLDocument.AppendChild(oXMLNode)

        TraceRBCHeader(oXMLNode)
        XMLUtil.SaveAttribute(oXMLNode, "OrigTime", OrigTime)
        XMLUtil.SaveAttribute(oXMLNode, "Headline", Headline)
        XMLUtil.SaveAttribute(oXMLNode, "VarText", VarText)
        Return oXMLNode.OuterXml

    End Function

#End Region

End Class
