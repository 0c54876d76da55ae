' Encodes, decodes and traces the three session-logout messages: a request, a notification that
' may carry text, and a response. Each class picks one header kind (request, notification or
' response) and handles it before any body fields. BuildMessageBytes and ParseMessageBytes walk
' the same field order for the current MessageVersion, so the two must stay mirrored. The
' parameterless constructor is for building an outgoing message, and the version-and-bytes
' constructor passes received data to the base class. BuildMessageXML renders the same content as
' one XML element for tracing.
Imports System.IO

<System.CLSCompliant(False)> _
Public Class MsgEurexETISessionLogout
    Inherits MsgEurexETIBase

#Region " Member Variables "

    ' no member variables

#End Region

#Region " Constructors "

    '/ <summary>
    '/ MessageCategory = MessageCategory.Misc
    '/ </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogout, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETISessionLogout, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Public Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ' no member variables

    End Sub

    ''' <summary>
    ''' The logout request has no body, so the result is just the request header, and versions 1 and
    ''' 2 through 140 share that layout. A MessageVersion listed in neither Case writes nothing and
    ''' yields an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRequestHeader(oBW)

                ' no member variables

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteRequestHeader(oBW)

                ' no member variables

        End Select

        Return oMS.ToArray()
    End Function

    ''' <summary>
    ''' Only the request header is read; for an unlisted version nothing is consumed from pbData.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadRequestHeader(oBR)

                ' no member variables

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadRequestHeader(oBR)

                ' no member variables

        End Select
    End Sub

    ''' <summary>
    ''' The trace element is named after MessageType and holds only the request header, because this
    ''' message has no body fields.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oXT As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oXT)

        TraceRequestHeader(oXT)

        ' no member variables

        Return oXT.OuterXml
    End Function

    ''' <summary>
    ''' Overridden to True here; the notification class below does not override it and keeps
    ''' whatever the base class returns.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

End Class

<System.CLSCompliant(False)> _
Public Class MsgEurexETISessionLogoutNotification
    Inherits MsgEurexETIBase

#Region " Member Variables "

    ''' <summary>
    ''' Free text of the notification; Nothing stands for absent text, and it is also what a zero
    ''' length counter parses back to.
    ''' </summary>
    Public VarText As String

#End Region

#Region " Constructors "

    '/ <summary>
    '/ MessageCategory = MessageCategory.Misc
    '/ </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogoutNotification, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETISessionLogoutNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Public Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        VarText = Nothing

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteNotifHeader(oBW)

                ' nLen is both the 16-bit counter sent ahead of the text and the width given to
                ' ETIWriteString, so the counter always equals the text field's width. Example: 13
                ' characters gives 13 Mod 8 = 5, (8 - 5) Mod 8 = 3, nLen 16; 16 characters stays
                ' 16 because the outer Mod turns 8 into 0; 2001 characters gives 2008, capped to
                ' 2000, itself a multiple of 8; Nothing leaves 0.
                Dim nLen As UInt16 = 0
                If VarText IsNot Nothing Then
                    ' Convert.ToUInt16 throws OverflowException for a string longer than 65535
                    ' characters, before the 2000 cap is reached.
                    nLen = Convert.ToUInt16(VarText.Length)
                    ' round up to 8 bytes
                    nLen = nLen + Convert.ToUInt16((8 - nLen Mod 8) Mod 8)
                    ' limit of 2000 imposed by Eurex
                    nLen = Math.Min(nLen, Convert.ToUInt16(2000))
                End If
                ' The 2-byte counter plus 6 pad bytes make one 8-byte block ahead of the text.
                ETIWriteCounter16(oBW, nLen)
                ETIWritePad(oBW, 6)
                ETIWriteString(oBW, VarText, nLen)

            ' Same layout and length rules as version 1.
            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteNotifHeader(oBW)

                Dim nLen As UInt16 = 0
                If VarText IsNot Nothing Then
                    nLen = Convert.ToUInt16(VarText.Length)
                    ' round up to 8 bytes
                    nLen = nLen + Convert.ToUInt16((8 - nLen Mod 8) Mod 8)
                    ' limit of 2000 imposed by Eurex
                    nLen = Math.Min(nLen, Convert.ToUInt16(2000))
                End If
                ETIWriteCounter16(oBW, nLen)
                ETIWritePad(oBW, 6)
                ETIWriteString(oBW, VarText, nLen)

        End Select

        Return oMS.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadNotifHeader(oBR)

                ' The counter decides whether text follows: zero, which is what Nothing or an
                ' empty string produces on the build side, parses back as Nothing, so an empty
                ' string does not come back as empty.
                Dim nLen = ETIReadCounter16(oBR)
                ETIReadPad(oBR, 6)
                If nLen > 0 Then
                    ' The counter is used as the read width, and on the build side it already
                    ' includes the rounding up to a multiple of 8.
                    VarText = ETIReadString(oBR, Convert.ToInt32(nLen))
                Else
                    VarText = Nothing
                End If

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadNotifHeader(oBR)

                Dim nLen = ETIReadCounter16(oBR)
                ETIReadPad(oBR, 6)
                If nLen > 0 Then
                    VarText = ETIReadString(oBR, Convert.ToInt32(nLen))
                Else
                    VarText = Nothing
                End If

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oXT As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oXT)

        ' Notification header first, then VarText as an attribute.
        TraceNotifHeader(oXT)

        XMLUtil.SaveAttribute(oXT, "VarText", VarText)

        Return oXT.OuterXml
    End Function

#End Region

End Class

<System.CLSCompliant(False)> _
Public Class MsgEurexETISessionLogoutResponse
    Inherits MsgEurexETIBase

#Region " Member Variables "

    ' no member variables

#End Region

#Region " Constructors "

    '/ <summary>
    '/ MessageCategory = MessageCategory.Misc
    '/ </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogoutResponse, MessageCategory.Misc)
    End Sub

    Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETISessionLogoutResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Public Overrides "

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ' no member variables

    End Sub

    ''' <summary>
    ''' Body-less like the request: only the response header for each listed version, and an empty
    ''' array for any other.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteResponseHeader(oBW)

                ' no member variables

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                WriteResponseHeader(oBW)

                ' no member variables

        End Select

        Return oMS.ToArray()
    End Function

    ''' <summary>
    ''' Reads only the response header, mirroring BuildMessageBytes.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadResponseHeader(oBR)

                ' no member variables

            Case 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100, 101, 110, 111, 120, 121, 130, 131, 140
                ReadResponseHeader(oBR)

                ' no member variables

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oXT As System.Xml.XmlNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oXT)

        TraceResponseHeader(oXT)

        ' no member variables

        Return oXT.OuterXml
    End Function

    ''' <summary>
    ''' True, as for the logout request.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

#End Region

End Class
