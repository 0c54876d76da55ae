' Base for Optiq MDG application messages received as SOH-separated tag=value text.
' ParseMessageBytes calls InitMessageData and splits the bytes into tokens. It hands each tag
' number, name and value to ProcessSBETagValue, which fills the three header fields and passes
' every other tag to the inherited string ParseTag. The typed ParseTag overloads turn dates,
' decimals and longs into strings and take that same path. Derived classes build and render
' through BaseInitMessageData, BaseBuildMessage and SaveBaseAttributes.
Imports System.Text

''' <summary>
''' Optiq MDG Application message base class.
''' </summary>
Partial Public MustInherit Class MsgOptiqMDGApplicationBase
    Inherits MsgFIXRoot

#Region " Member Variables "
    ''' <summary>
    ''' Placeholder for a field with no value; tokens equal to it are skipped while parsing.
    ''' </summary>
    Public Const sEmptyField As String = "nul"
    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' Character code 1 (SOH), the separator between tag=value tokens.
    ''' </summary>
    Private Const mcDelim As Char = ChrW(1)

    ' Header data
    Public MsgType As String
    Public PacketSeqNum As Long
    Public PacketIndex As Long

    Public MarketDataSequenceNumber As String

#End Region

#Region " Constructors "
    ''' <summary>
    '''  Standard constructor, built message will be version 1.
    ''' </summary>
    Public Sub New(ByVal penMsgType As MessageType, ByVal penCategory As MessageCategory)
        MyBase.New(penMsgType, penCategory)
    End Sub

    ''' <summary>
    '''  Constructor for parsing a received message. Version passed in must be supported.
    ''' </summary>
    Public Sub New(ByVal penMsgType As MessageType, ByVal penCategory As MessageCategory, _
                   ByVal piMessageVersion As Short, _
                   ByVal pbData As Byte())
        MyBase.New(penMsgType, penCategory, piMessageVersion, pbData)
    End Sub
#End Region

#Region " Protected Methods "

    ''' <summary>
    ''' Sets MsgType and MarketDataSequenceNumber to the placeholder; PacketSeqNum and PacketIndex
    ''' are left as they are.
    ''' </summary>
    Protected Sub BaseInitMessageData()

        'Initialize header variables.
        MsgType = sEmptyField

        'Init RW variables
        MarketDataSequenceNumber = sEmptyField

    End Sub
    Protected Function BaseBuildMessage() As String
        Dim sb As New StringBuilder

        ' The header goes out as tags -1 and -2 for the packet counters, then tag 0 for the
        ' message type, in that order.
        AddTag(sb, "-1", Me.PacketSeqNum.ToString(), False)
        AddTag(sb, "-2", Me.PacketIndex.ToString(), False)

        AddTag(sb, "0", Me.MsgType, False)
        Return sb.ToString()
    End Function
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        'Init RW variables
        InitMessageData()

        'Parse for new tags.
        Dim sTokensSOH As String() = System.Text.Encoding.ASCII.GetString(pbData).Split(MsgOptiqMDGApplicationBase.mcDelim)
        Dim sTag As String()

        For iTagLoop As Integer = 0 To sTokensSOH.Length - 1

            If sTokensSOH(iTagLoop) <> MsgOptiqMDGApplicationBase.sEmptyField Then
                'Split tag/value here
                sTag = sTokensSOH(iTagLoop).Split(New Char() {"="c}, 2)

                ' Empty or blank tokens, such as the one after a trailing SOH, are skipped here.
                If sTag.Length > 0 AndAlso Not String.IsNullOrWhiteSpace(sTag(0)) Then

                    Dim iTag As Integer = -100

                    ' Non-numeric tag names are still passed on, with -100 as the tag number and
                    ' the raw name alongside.
                    If Not Integer.TryParse(sTag(0), iTag) Then
                        iTag = -100
                    End If

                    ProcessSBETagValue(iTag, sTag(0), If(sTag.Length > 1, sTag(1), Nothing))
                End If
            End If

        Next
    End Sub

    Public Overrides Sub ProcessSBETagValue(ByVal piTag As Integer, _
                                            ByVal psTagName As String, _
                                            ByVal psValue As String)
        Dim value As String

        ' A missing value becomes the placeholder for MsgType and for the inherited ParseTag. The
        ' two counters convert psValue itself, where Convert.ToInt64 turns Nothing into 0 and
        ' throws on non-numeric text.
        If psValue Is Nothing Then
            value = MsgOptiqMDGApplicationBase.sEmptyField
        Else
            value = psValue
        End If

        Select Case piTag
            Case CInt(OptiqSBEHeaderTag.PacketSeqNum)
                Me.PacketSeqNum = Convert.ToInt64(psValue)

            Case CInt(OptiqSBEHeaderTag.PacketIndex)
                Me.PacketIndex = Convert.ToInt64(psValue)

            Case CInt(OptiqSBEHeaderTag.MsgType)
                Me.MsgType = value

            Case Else
                MyBase.ParseTag(piTag, psTagName, value)
        End Select
    End Sub

    ''' <summary>
    ''' Each typed overload formats its value with ToString under the current culture and forwards
    ''' it to the string ParseTag; Nothing is forwarded as a Nothing string.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                                          ByVal psTagName As String, _
                                          ByVal pdValue As Date?) As Boolean
        Dim dtValue As Date

        If pdValue Is Nothing Then
            Return MyBase.ParseTag(piTag, psTagName, CStr(Nothing))
        Else
            dtValue = CDate(pdValue)
            Return MyBase.ParseTag(piTag, psTagName, dtValue.ToString())
        End If
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                                          ByVal psTagName As String, _
                                          ByVal pdecValue As Decimal?) As Boolean
        Dim decValue As Decimal

        If pdecValue Is Nothing Then
            Return MyBase.ParseTag(piTag, psTagName, CStr(Nothing))
        Else
            decValue = CDec(pdecValue)
            Return MyBase.ParseTag(piTag, psTagName, decValue.ToString())
        End If
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                                          ByVal psTagName As String, _
                                          ByVal plValue As Long?) As Boolean
        Dim longValue As Long

        If plValue Is Nothing Then
            Return MyBase.ParseTag(piTag, psTagName, CStr(Nothing))
        Else
            longValue = CLng(plValue)
            Return MyBase.ParseTag(piTag, psTagName, longValue.ToString())
        End If
    End Function

    ''' <summary>
    ''' Writes the header fields and MarketDataSequenceNumber as attributes of the given element,
    ''' for use in derived classes' XML output.
    ''' </summary>
    Protected Sub SaveBaseAttributes(ByVal poRoot As Xml.XmlNode)
        XMLUtil.SaveAttribute(poRoot, "PacketSeqNum", Me.PacketSeqNum)
        XMLUtil.SaveAttribute(poRoot, "PacketIndex", Me.PacketIndex)

        XMLUtil.SaveAttribute(poRoot, "MsgType", Me.MsgType)

        XMLUtil.SaveAttribute(poRoot, "MarketDataSequenceNumber", Me.MarketDataSequenceNumber)

    End Sub


#End Region
End Class
