' Converts a gap-fill notification between its object fields, a version-dependent binary layout
' and an XML trace. BuildMessageBytes and ParseMessageBytes walk the same field order: the
' notification header, ApplIDStatus and RefApplSubID as 32-bit values, a 16-bit text length,
' RefApplID and SessionStatus as single bytes, four pad bytes, and then the text. Both version
' branches use that layout. A MessageVersion that matches no case writes an empty array or reads
' nothing. BuildMessageXML writes the same fields as attributes for tracing.
Imports T4.GenUtil
Imports System.Xml
Imports System.IO
Imports Newtonsoft.Json

<CLSCompliant(False)> _
Public Class MsgEurexETIGapFill
    Inherits MsgEurexETIBase

#Region " Message Data Enums "

#End Region

#Region " Member Variables "

    'Semantic: Application Status Identifier
    Public ApplIDStatus As UInt32?

    'Semantic: Last MsgSeqNum value received
    Public RefApplSubID As UInt32?

    'enum18
    'Semantic: Application Status Indicator
    Public RefApplID As Byte?

    'enum16
    'Semantic: Session Status Indicator
    Public SessionStatus As Byte?
    Public VarText As String

#End Region

    Public Sub New()
        MyBase.New(MessageType.EurexETIGapFill, MessageCategory.Misc)
    End Sub

    Public Sub New( _
        ByVal piMessageVersion As Int16, _
        ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIGapFill, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears each field of this class after the base reset, so no value from an earlier message
    ''' remains.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ApplIDStatus = Nothing
        RefApplSubID = Nothing
        RefApplID = Nothing
        SessionStatus = Nothing
        VarText = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMs As New System.IO.MemoryStream()
        Dim oBw As New System.IO.BinaryWriter(oMs, System.Text.Encoding.UTF8)

        ' A version that matches neither case skips every write, so the method returns a
        ' zero-length array.
        Select Case Me.MessageVersion
            Case 1

                WriteNotifHeader(oBw)
                ETIWriteUInt32(oBw, ApplIDStatus)
                ETIWriteUInt32(oBw, RefApplSubID)
                ' Stays 0 when VarText is Nothing, so the counter then says that no text follows.
                ' An empty string also gives 0, since (8 - 0) Mod 8 is 0.
                Dim VarText_V As UInt16 = 0
                If VarText IsNot Nothing Then
                    VarText_V = Convert.ToUInt16(VarText.Length)
                    ' The stored length is the text length rounded up to a multiple of 8, capped
                    ' at 2000. For example, 13 characters give 13 + 3 = 16, and 2001 characters
                    ' give 2008, which is capped to 2000. A text longer than 65535 characters
                    ' throws OverflowException in Convert.ToUInt16.
                    VarText_V += Convert.ToUInt16((8 - VarText_V Mod 8) Mod 8)
                    VarText_V = Math.Min(VarText_V, Convert.ToUInt16(2000))
                End If
                ' The length is written before the single-byte fields and the pad, while the text
                ' itself comes last, so ParseMessageBytes must read the counter before it knows
                ' how much text to take.
                ETIWriteCounter16(oBw, VarText_V)
                ETIWriteUInt8(oBw, RefApplID)
                ETIWriteUInt8(oBw, SessionStatus)
                ETIWritePad(oBw, 4)
                ' Passes the rounded length rather than the string length, so the text is written
                ' at the size the counter announced.
                ETIWriteString(oBw, VarText, VarText_V)
                Exit Select
            Case 2, 25, 30, 40, 50, 60 To 61, 70 To 71, 80 To 81, 90 To 91, 100 To 101, 110 To 111, 120 To 121, 130 To 131, 140 To 140
                WriteNotifHeader(oBw)
                ETIWriteUInt32(oBw, ApplIDStatus)
                ETIWriteUInt32(oBw, RefApplSubID)
                Dim VarText_V As UInt16 = 0
                If VarText IsNot Nothing Then
                    VarText_V = Convert.ToUInt16(VarText.Length)
                    ' Uses the same rounding to a multiple of 8 and the same cap at 2000 as the
                    ' version 1 branch.
                    VarText_V += Convert.ToUInt16((8 - VarText_V Mod 8) Mod 8)
                    VarText_V = Math.Min(VarText_V, Convert.ToUInt16(2000))
                End If
                ETIWriteCounter16(oBw, VarText_V)
                ETIWriteUInt8(oBw, RefApplID)
                ETIWriteUInt8(oBw, SessionStatus)
                ETIWritePad(oBw, 4)
                ETIWriteString(oBw, VarText, VarText_V)
                Exit Select
        End Select

        Return oMs.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMs As New System.IO.MemoryStream(pbData)
        Dim oBr As New System.IO.BinaryReader(oMs, System.Text.Encoding.UTF8)

        ' A version that matches no case reads nothing and leaves every field as it was.
        Select Case Me.MessageVersion
            Case 1
                ReadNotifHeader(oBr)
                ApplIDStatus = ETIReadUInt32(oBr)
                RefApplSubID = ETIReadUInt32(oBr)
                ' Read here but used only after the pad bytes, because the text sits at the end of
                ' the record.
                Dim VarText_V As UInt16? = ETIReadCounter16(oBr)
                RefApplID = ETIReadUInt8(oBr)
                SessionStatus = ETIReadUInt8(oBr)
                ETIReadPad(oBr, 4)
                ' Comparing a nullable counter gives Nothing when the counter is Nothing.
                ' GetValueOrDefault turns that, and a zero count, into False, so VarText becomes
                ' Nothing rather than an empty string.
                Dim VarText_HasValue As Boolean? = VarText_V > 0
                If VarText_HasValue.GetValueOrDefault Then
                    VarText = ETIReadString(oBr, Convert.ToInt32(VarText_V))
                Else
                    VarText = Nothing
                End If
                Exit Select
            Case 2, 25, 30, 40, 50, 60 To 61, 70 To 71, 80 To 81, 90 To 91, 100 To 101, 110 To 111, 120 To 121, 130 To 131, 140 To 140
                ReadNotifHeader(oBr)
                ApplIDStatus = ETIReadUInt32(oBr)
                RefApplSubID = ETIReadUInt32(oBr)
                Dim VarText_V As UInt16? = ETIReadCounter16(oBr)
                RefApplID = ETIReadUInt8(oBr)
                SessionStatus = ETIReadUInt8(oBr)
                ETIReadPad(oBr, 4)
                Dim VarText_HasValue As Boolean? = VarText_V > 0
                If VarText_HasValue.GetValueOrDefault Then
                    VarText = ETIReadString(oBr, Convert.ToInt32(VarText_V))
                Else
                    VarText = Nothing
                End If
                Exit Select
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        ' The root element is named after the message type, and the fields become its attributes.
        Dim oRoot As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oRoot)

        TraceNotifHeader(oRoot)
        XMLUtil.SaveAttribute(oRoot, "ApplIDStatus", ApplIDStatus)
        XMLUtil.SaveAttribute(oRoot, "RefApplSubID", RefApplSubID)
        XMLUtil.SaveAttribute(oRoot, "RefApplID", RefApplID)
        XMLUtil.SaveAttribute(oRoot, "SessionStatus", SessionStatus)
        XMLUtil.SaveAttribute(oRoot, "VarText", VarText)

        Return oRoot.OuterXml()
    End Function

End Class
