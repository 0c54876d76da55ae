' Encodes and decodes the user logon, logout, unsubscribe and logout notification messages, each
' as a class deriving from MsgEurexETIBase. Every class follows one pattern: InitMessageData
' clears its fields, BuildMessageBytes writes a header and then the body fields into a
' MemoryStream, ParseMessageBytes reads the same fields back in the same order, and
' BuildMessageXML renders the header and fields as one XML element. Request classes use the
' request header helpers, response classes carry only a response header, and the notification uses
' the notification header. The layout is chosen by MessageVersion, and a version not listed in a
' Select Case writes nothing and reads nothing.
Imports System.Xml
Imports T4.Messages.MsgSpec


''' <summary>
''' Logon request: a request header, a numeric Username, a Password held in a terminable string
''' field of width 32, then 4 pad bytes.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUserLogon
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Nothing marks it unset; InitMessageData puts it back to Nothing, and BuildMessageBytes
    ''' passes the nullable value straight to ETIWriteUInt32.
    ''' </summary>
    Public Username As UInt32?
    ''' <summary>
    ''' Held in clear text on the object, but BuildMessageXML never puts the text into the trace;
    ''' see the masking there.
    ''' </summary>
    Public Password As String

    ''' <summary>
    ''' Creates an empty logon to be filled in and sent.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIUserLogon, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Takes a message version and raw received bytes for the base; the build and parse methods
    ''' below switch their layout on MessageVersion.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, _
                    ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUserLogon, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Calls the base first so its own reset runs before this class clears its fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Username = CType(Nothing, UInt32?)
        Password = Nothing          ' (*PNT_ALPHANUM) Char(32)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lmsBlock As New IO.MemoryStream
        Dim lbwWriter As New IO.BinaryWriter(lmsBlock, System.Text.Encoding.UTF8)

        ' All versions listed here share one layout; any other version falls through without a
        ' Case Else, so the returned array is empty.
        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteRequestHeader(lbwWriter)
                ETIWriteUInt32(lbwWriter, Username)
                ' Width 32 must match the width given to ETIReadTerminableString in
                ' ParseMessageBytes, or every field after it would be read from the wrong
                ' position.
                ETIWriteTerminableString(lbwWriter, Password, 32)
                ' Trailing pad; its count has to equal the ETIReadPad count on the parse side.
                ETIWritePad(lbwWriter, 4)
        End Select

        Return lmsBlock.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim lmsBlock As New IO.MemoryStream(pbData)
        Dim lbrReader As New IO.BinaryReader(lmsBlock, System.Text.Encoding.UTF8)

        ' Reads the fields in the exact order BuildMessageBytes writes them; for an unlisted
        ' version nothing is read and the fields are left as they were.
        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadRequestHeader(lbrReader)
                Username = ETIReadUInt32(lbrReader)
                Password = ETIReadTerminableString(lbrReader, 32)
                ETIReadPad(lbrReader, 4)
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim lxdMessageDoc As New XmlDocument
        Dim lxnMessageNode As XmlNode

        ' The element is named after the message type, so each class's output appears under its
        ' own tag.
        lxnMessageNode = lxdMessageDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdMessageDoc.AppendChild(lxnMessageNode)

        TraceRequestHeader(lxnMessageNode)

        XMLUtil.SaveAttribute(lxnMessageNode, "Username", Username)
        ' A set password is replaced by eight asterisks and an unset one stays Nothing, so the
        ' output shows whether a password was given without revealing it.
        XMLUtil.SaveAttribute(lxnMessageNode, "Password", If(Password Is Nothing, CType(Nothing, String), "********"))

        Return lxnMessageNode.OuterXml

    End Function

    ''' <summary>
    ''' Every class in this file answers True here.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class


''' <summary>
''' Logon response: it has no body fields, so only the response header is written and read.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUserLogonResponse
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETIUserLogonResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, _
                    ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUserLogonResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lmsBlock As New IO.MemoryStream
        Dim lbwWriter As New IO.BinaryWriter(lmsBlock, System.Text.Encoding.UTF8)

        ' Same version list as the request; an unlisted version yields an empty array.
        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteResponseHeader(lbwWriter)
        End Select

        Return lmsBlock.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim lmsBlock As New IO.MemoryStream(pbData)
        Dim lbrReader As New IO.BinaryReader(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadResponseHeader(lbrReader)
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim lxdMessageDoc As New XmlDocument
        Dim lxnMessageNode As XmlNode

        lxnMessageNode = lxdMessageDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdMessageDoc.AppendChild(lxnMessageNode)

        ' Uses the response header trace, matching WriteResponseHeader and ReadResponseHeader.
        TraceResponseHeader(lxnMessageNode)

        Return lxnMessageNode.OuterXml

    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class


''' <summary>
''' Logout request: the logon layout without the password, that is, a request header, Username, then
''' 4 pad bytes.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUserLogout
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Nothing marks it unset; InitMessageData resets it.
    ''' </summary>
    Public Username As UInt32?

    Public Sub New()
        MyBase.New(MessageType.EurexETIUserLogout, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, _
                    ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUserLogout, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Username = CType(Nothing, UInt32?)      ' (*PNT_NUM) Micro unsigned Integer
    End Sub

    ''' <summary>
    ''' Same version list as the logon; an unlisted version returns an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lmsBlock As New IO.MemoryStream
        Dim lbwWriter As New IO.BinaryWriter(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteRequestHeader(lbwWriter)
                ETIWriteUInt32(lbwWriter, Username)
                ETIWritePad(lbwWriter, 4)
        End Select

        Return lmsBlock.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim lmsBlock As New IO.MemoryStream(pbData)
        Dim lbrReader As New IO.BinaryReader(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadRequestHeader(lbrReader)
                Username = ETIReadUInt32(lbrReader)
                ETIReadPad(lbrReader, 4)
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim lxdMessageDoc As New XmlDocument
        Dim lxnMessageNode As XmlNode

        lxnMessageNode = lxdMessageDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdMessageDoc.AppendChild(lxnMessageNode)

        ' Uses the request header trace, matching the request header written in BuildMessageBytes.
        TraceRequestHeader(lxnMessageNode)

        XMLUtil.SaveAttribute(lxnMessageNode, "Username", Username)

        Return lxnMessageNode.OuterXml

    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property


End Class


''' <summary>
''' Logout response, header only, with the same structure as MsgEurexETIUserLogonResponse.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUserLogoutResponse
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETIUserLogoutResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUserLogoutResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lmsBlock As New IO.MemoryStream
        Dim lbwWriter As New IO.BinaryWriter(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteResponseHeader(lbwWriter)
        End Select

        Return lmsBlock.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim lmsBlock As New IO.MemoryStream(pbData)
        Dim lbrReader As New IO.BinaryReader(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadResponseHeader(lbrReader)
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim lxdMessageDoc As New XmlDocument
        Dim lxnMessageNode As XmlNode

        lxnMessageNode = lxdMessageDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdMessageDoc.AppendChild(lxnMessageNode)

        TraceResponseHeader(lxnMessageNode)

        Return lxnMessageNode.OuterXml

    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property


End Class


''' <summary>
''' Unsubscribe request: RefApplSubID sits where the logout request carries Username, followed by
''' the same 4 pad bytes.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUnsubscribe
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Nothing marks it unset; it is written by ETIWriteUInt32 and read back by ETIReadUInt32.
    ''' </summary>
    Public RefApplSubID As UInt32?

    Public Sub New()
        MyBase.New(MessageType.EurexETIUnsubscribe, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, _
                    ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUnsubscribe, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        RefApplSubID = CType(Nothing, UInt32?)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lmsBlock As New IO.MemoryStream
        Dim lbwWriter As New IO.BinaryWriter(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteRequestHeader(lbwWriter)
                ETIWriteUInt32(lbwWriter, RefApplSubID)
                ETIWritePad(lbwWriter, 4)
        End Select

        Return lmsBlock.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim lmsBlock As New IO.MemoryStream(pbData)
        Dim lbrReader As New IO.BinaryReader(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadRequestHeader(lbrReader)
                RefApplSubID = ETIReadUInt32(lbrReader)
                ETIReadPad(lbrReader, 4)
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim lxdMessageDoc As New XmlDocument
        Dim lxnMessageNode As XmlNode

        lxnMessageNode = lxdMessageDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdMessageDoc.AppendChild(lxnMessageNode)

        TraceRequestHeader(lxnMessageNode)

        XMLUtil.SaveAttribute(lxnMessageNode, "RefApplSubID", RefApplSubID)

        Return lxnMessageNode.OuterXml

    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class


''' <summary>
''' Unsubscribe response, header only.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUnsubscribeResponse
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETIUnsubscribeResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, _
                    ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUnsubscribeResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lmsBlock As New IO.MemoryStream
        Dim lbwWriter As New IO.BinaryWriter(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                WriteResponseHeader(lbwWriter)
        End Select

        Return lmsBlock.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim lmsBlock As New IO.MemoryStream(pbData)
        Dim lbrReader As New IO.BinaryReader(lmsBlock, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1, 2, 25, 30, 40, 50, 60, 61, 70, 71, 80, 81, 90, 91, 100
                ReadResponseHeader(lbrReader)
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim lxdMessageDoc As New XmlDocument
        Dim lxnMessageNode As XmlNode

        lxnMessageNode = lxdMessageDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdMessageDoc.AppendChild(lxnMessageNode)

        TraceResponseHeader(lxnMessageNode)

        Return lxnMessageNode.OuterXml

    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class


''' <summary>
''' Logout notification with a variable-length VarText. Unlike the other classes, it has two body
''' layouts and covers only versions 40 through 100.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUserLogoutNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Nothing marks it unset; it is written in a different position in each of the two layouts.
    ''' </summary>
    Public Username As UInt32?
    ''' <summary>
    ''' A single unsigned byte, written with ETIWriteUInt8.
    ''' </summary>
    Public UserStatus As Byte?
    ''' <summary>
    ''' Its length in characters, not in encoded bytes, sets the size counter written before it.
    ''' </summary>
    Public VarText As String

    Public Sub New()
        MyBase.New(MessageType.EurexETIUserLogoutNotification, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, _
                    ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIUserLogoutNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Username = CType(Nothing, UInt32?)
        UserStatus = CType(Nothing, Byte?)
        VarText = Nothing                               ' (*PNT_OBJECT) Var text
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lmsBlock As New IO.MemoryStream
        Dim lbwWriter As New IO.BinaryWriter(lmsBlock, System.Text.Encoding.UTF8)

        ' Holds the padded and capped text size; it is written as the counter and also passed as
        ' the width to ETIWriteString.
        Dim lsuVarTextSize As UInt16

        Select Case MessageVersion
            ' Older layout: UserStatus and 3 pad bytes come first, then Username, the size counter
            ' and 6 pad bytes, then the text. Versions 1, 2, 25 and 30 have no case here and
            ' produce an empty array.
            Case 40, 50, 60, 61, 70, 71, 80, 81
                WriteNotifHeader(lbwWriter)
                ETIWriteUInt8(lbwWriter, UserStatus)
                ETIWritePad(lbwWriter, 3)
                ETIWriteUInt32(lbwWriter, Username)
                lsuVarTextSize = 0
                If VarText IsNot Nothing Then
                    ' Convert.ToUInt16 throws OverflowException if the text is longer than 65535
                    ' characters.
                    lsuVarTextSize = Convert.ToUInt16(VarText.Length)
                    ' Rounds up to a multiple of 8. For a 13-character text, 13 Mod 8 is 5, so 3
                    ' is added, giving 16. A 16-character text adds (8 - 0) Mod 8 = 0 and stays
                    ' 16, and an empty string stays 0, the same as Nothing.
                    lsuVarTextSize += Convert.ToUInt16((8 - lsuVarTextSize Mod 8) Mod 8)    ' use chars instead of objects for VariableText. > only VarText must be adjustet
                    ' Caps the size at 2000: a 1999-character text rounds to 2000 and passes,
                    ' while a 2001-character text rounds to 2008 and is cut back to 2000.
                    lsuVarTextSize = Math.Min(lsuVarTextSize, Convert.ToUInt16(2000))
                End If
                ETIWriteCounter16(lbwWriter, lsuVarTextSize)
                ETIWritePad(lbwWriter, 6)
                ETIWriteString(lbwWriter, VarText, lsuVarTextSize)
            ' Newer layout reorders the body: Username, then the counter, then UserStatus and a
            ' single pad byte, with the text last. The size is worked out the same way as in the
            ' older case.
            Case 90, 91, 100
                WriteNotifHeader(lbwWriter)
                lsuVarTextSize = 0
                If VarText IsNot Nothing Then
                    lsuVarTextSize = Convert.ToUInt16(VarText.Length)
                    lsuVarTextSize += Convert.ToUInt16((8 - lsuVarTextSize Mod 8) Mod 8)    ' use chars instead of objects for VariableText. > only VarText must be adjustet
                    lsuVarTextSize = Math.Min(lsuVarTextSize, Convert.ToUInt16(2000))
                End If
                ETIWriteUInt32(lbwWriter, Username)
                ETIWriteCounter16(lbwWriter, lsuVarTextSize)
                ETIWriteUInt8(lbwWriter, UserStatus)
                ETIWritePad(lbwWriter, 1)
                ETIWriteString(lbwWriter, VarText, lsuVarTextSize)
        End Select

        Return lmsBlock.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim lmsBlock As New IO.MemoryStream(pbData)
        Dim lbrReader As New IO.BinaryReader(lmsBlock, System.Text.Encoding.UTF8)

        ' Nullable, so a counter that comes back as Nothing is handled by the checks below.
        Dim lsuVarTextSize As UInt16?

        Select Case MessageVersion
            Case 40, 50, 60, 61, 70, 71, 80, 81
                ReadNotifHeader(lbrReader)
                UserStatus = ETIReadUInt8(lbrReader)
                ETIReadPad(lbrReader, 3)
                Username = ETIReadUInt32(lbrReader)
                lsuVarTextSize = ETIReadCounter16(lbrReader)
                ETIReadPad(lbrReader, 6)
                ' Comparing a Nothing Integer? gives Nothing, which If treats as False, so both a
                ' zero and a missing counter leave VarText as Nothing. Otherwise the full counter
                ' value, which already includes the rounding added on the build side, is passed as
                ' the read length.
                If CType(lsuVarTextSize, Integer?) > 0 Then
                    VarText = ETIReadString(lbrReader, Convert.ToInt32(lsuVarTextSize))
                Else
                    VarText = Nothing
                End If
            ' Mirrors the newer write order exactly, field for field.
            Case 90, 91, 100
                ReadNotifHeader(lbrReader)
                Username = ETIReadUInt32(lbrReader)
                lsuVarTextSize = ETIReadCounter16(lbrReader)
                UserStatus = ETIReadUInt8(lbrReader)
                ETIReadPad(lbrReader, 1)
                If CType(lsuVarTextSize, Integer?) > 0 Then
                    VarText = ETIReadString(lbrReader, Convert.ToInt32(lsuVarTextSize))
                Else
                    VarText = Nothing
                End If
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim lxdMessageDoc As New XmlDocument
        Dim lxnMessageNode As XmlNode

        lxnMessageNode = lxdMessageDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdMessageDoc.AppendChild(lxnMessageNode)

        ' Uses the notification header trace, matching WriteNotifHeader and ReadNotifHeader.
        TraceNotifHeader(lxnMessageNode)

        XMLUtil.SaveAttribute(lxnMessageNode, "Username", Username)
        XMLUtil.SaveAttribute(lxnMessageNode, "UserStatus", UserStatus)
        XMLUtil.SaveAttribute(lxnMessageNode, "VarText", VarText)

        Return lxnMessageNode.OuterXml

    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
