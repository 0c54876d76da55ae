Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Math

#Region "Misc"

''' <summary>
''' A session reject carries a reason, a text-length counter, the status, one pad byte, and then
''' the text.
''' </summary>
<CLSCompliant(False)>
Public Class MsgEurexETIReject
    Inherits MsgEurexETIBase

    Public SessionRejectReason As UInteger?
    Public SessionStatus As Byte?
    Public VarText As String

    Sub New()
        MyBase.New(MessageType.EurexETIReject, MessageCategory.Misc)
    End Sub

    Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.EurexETIReject, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        SessionRejectReason = Nothing
        SessionStatus = Nothing
        VarText = Nothing
    End Sub

    ''' <summary>
    ''' The counter is computed from VarText before it is written, so counter and text always
    ''' agree in size.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim vstream As New MemoryStream
        Dim vwriter As New BinaryWriter(vstream, Encoding.UTF8)
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.WriteResponseHeader(vwriter)
                ETIWriteUInt32(vwriter, Me.SessionRejectReason)
                ' A Nothing text leaves the counter at 0. An empty string also gives 0, so no
                ' text bytes follow the pad in either case.
                Dim vCounter As UInt16 = 0
                If Me.VarText IsNot Nothing Then
                    vCounter = Me.VarText.Length
                    ' The counter is the text length rounded up to a multiple of 8: 13
                    ' characters give 16, 16 give 16 and 5 give 8. The same value sizes both the
                    ' counter field and the string written after the pad.
                    vCounter += (8 - vCounter Mod 8) Mod 8
                    ' The counter never exceeds 2000: 1999 characters (1999 + 1 = 2000) give
                    ' 2000.
                    vCounter = Math.Min(vCounter, 2000)
                End If
                ETIWriteCounter16(vwriter, vCounter)
                ETIWriteUInt8(vwriter, Me.SessionStatus)
                ETIWritePad(vwriter, 1)
                ETIWriteString(vwriter, Me.VarText, vCounter)

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short), CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                ' From version 2 the reject uses the NR response header in place of the plain
                ' response header of version 1. ParseMessageBytes and BuildMessageXML split on
                ' the same versions, so a new version must be added to all three Select
                ' blocks.
                Me.WriteNRResponseHeaderME(vwriter)
                ETIWriteUInt32(vwriter, Me.SessionRejectReason)
                Dim vCounter As UInt16 = 0
                If Me.VarText IsNot Nothing Then
                    vCounter = Me.VarText.Length
                    vCounter += (8 - vCounter Mod 8) Mod 8
                    vCounter = Math.Min(vCounter, 2000)
                End If
                ETIWriteCounter16(vwriter, vCounter)
                ETIWriteUInt8(vwriter, Me.SessionStatus)
                ETIWritePad(vwriter, 1)
                ETIWriteString(vwriter, Me.VarText, vCounter)

        End Select

        Return vstream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim vstream As New MemoryStream(pbData)
        Dim vreader As New BinaryReader(vstream, Encoding.UTF8)
        Select Case Me.MessageVersion
            Case CType(1, Short)
                Me.ReadResponseHeader(vreader)
                Me.SessionRejectReason = ETIReadUInt32(vreader)
                ' The counter comes before SessionStatus and the pad on the wire, so it is
                ' held here until the text is read.
                Dim vSize As UInt16? = ETIReadCounter16(vreader)
                Me.SessionStatus = ETIReadUInt8(vreader)
                ETIReadPad(vreader, 1)
                ' A zero counter sets VarText to Nothing, so an empty string written by
                ' BuildMessageBytes reads back as Nothing, not "".
                If vSize > 0 Then
                    Me.VarText = ETIReadString(vreader, vSize)
                Else
                    Me.VarText = Nothing
                End If

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short), CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                Me.ReadNRResponseHeaderME(vreader)
                Me.SessionRejectReason = ETIReadUInt32(vreader)
                Dim vSize As UInt16? = ETIReadCounter16(vreader)
                Me.SessionStatus = ETIReadUInt8(vreader)
                ETIReadPad(vreader, 1)
                If vSize > 0 Then
                    Me.VarText = ETIReadString(vreader, vSize)
                Else
                    Me.VarText = Nothing
                End If

        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim vDoc As New XmlDocument
        Dim vNode As XmlNode = vDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        vDoc.AppendChild(vNode)
        ' The traced header must match the header the version reads and writes, so this split
        ' mirrors the one in BuildMessageBytes.
        Select Case Me.MessageVersion
            Case CType(1, Short)
                TraceResponseHeader(vNode)

            Case CType(2, Short), CType(25, Short), CType(30, Short), CType(40, Short), CType(50, Short), CType(60, Short), CType(61, Short), CType(70, Short), CType(71, Short), CType(80, Short), CType(81, Short), CType(90, Short), CType(91, Short), CType(100, Short), CType(101, Short), CType(110, Short), CType(111, Short), CType(120, Short), CType(121, Short), CType(130, Short), CType(131, Short), CType(140, Short)
                TraceNRResponseHeaderME(vNode)

        End Select
        XMLUtil.SaveAttribute(vNode, "SessionRejectReason", Me.SessionRejectReason)
        XMLUtil.SaveAttribute(vNode, "SessionStatus", Me.SessionStatus)
        XMLUtil.SaveAttribute(vNode, "VarText", Me.VarText)
        Return vNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

#End Region
