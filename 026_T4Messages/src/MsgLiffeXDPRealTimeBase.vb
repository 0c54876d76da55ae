' Shared base for these message classes. It owns tag 0 (MsgType) and the wire format:
' SOH-delimited tag=value pairs encoded as ASCII. Subclasses prepend BaseBuildMessage when
' building. Incoming bytes are split here and routed through ProcessTagValue, which keeps tag 0
' and passes every other tag to the subclass's ParseTag.
Option Strict Off
Option Explicit On

Imports System.Text

''' <summary>
''' Abstract base class for all Liffe messages
''' </summary>
Public MustInherit Class MsgLiffeXDPRealTimeBase
    Inherits Message

    Private Const mciMessageVersion As Int16 = 1
    ''' <summary>
    ''' Chr(1), the SOH character, ends each tag=value pair and is the split point when parsing.
    ''' </summary>
    Private Const mcDelim As Char = Chr(1)

    ' Message Parameters
    Public MsgType As String

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCategory As MessageCategory)

        ' New outgoing messages always use version 1 from mciMessageVersion.
        MyBase.New(penMsgType, penCategory, mciMessageVersion)

    End Sub

    Public Sub New(ByVal penMsgType As MessageType, _
                   ByVal penCategory As MessageCategory, _
                   ByVal piMessageVersion As Int16, _
                   ByVal pbData() As Byte)

        MyBase.New(penMsgType, _
                   penCategory, _
                   piMessageVersion, _
                   piMessageVersion, _
                   pbData, _
                   True, _
                   True)

    End Sub

    Protected Sub BaseInitMessageData()

        Me.MsgType = ""

    End Sub


    Protected Function BaseBuildMessage() As String

        Dim lsBuilder As New StringBuilder

        AddTag(lsBuilder, "0", Me.MsgType)

        Return lsBuilder.ToString

    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim Fields() As String
        Dim Field() As String
        Dim liLoop As Integer

        ' Resets all fields first, so the result reflects only this buffer.
        Call InitMessageData()

        Fields = Text.Encoding.ASCII.GetString(pbData).Split(mcDelim)

        For liLoop = 0 To Fields.Length - 1
            ' Empty pieces, such as the one after the trailing delimiter, are skipped.
            If Fields(liLoop) <> "" Then
                ' Splitting into at most two parts keeps any further '=' inside the value; for
                ' example, "3=a=b" gives tag 3 and value "a=b". The tag text must parse as an
                ' integer, or Convert.ToInt32 throws.
                Field = Fields(liLoop).Split(New Char() {"="c}, 2)
                Call ProcessTagValue(Convert.ToInt32(Field(0)), Field(1))
            End If
        Next

    End Sub

    Public Overrides Sub ProcessTagValue(piTag As Integer, psValue As String)
        Dim lsValue As String

        ' A Nothing value becomes an empty string, so ParseTag never receives Nothing.
        lsValue = If(psValue Is Nothing, "", psValue)

        Select Case piTag

            Case 0 : Me.MsgType = lsValue

            Case Else

                Call ParseTag(piTag, lsValue)

        End Select

    End Sub

    Protected Overloads Sub SaveBaseAttributes(ByVal poRoot As Xml.XmlNode)

        Call XMLUtil.SaveAttribute(poRoot, "MsgType", Me.MsgType, False)

    End Sub

    Protected Overloads Sub AddTag(ByRef psBuilder As StringBuilder, _
                                   ByVal psTagName As String, _
                                   ByVal psValue As String, _
                                   Optional ByVal pbOptional As Boolean = False)

        Dim lsValue As String

        lsValue = Message.IfNull(psValue, "")

        ' Required tags are always written, optional ones only when non-empty. For example, tag
        ' "2" with Nothing and pbOptional False writes "2=" plus SOH, while pbOptional True writes
        ' nothing.
        If Not pbOptional OrElse lsValue <> "" Then
            psBuilder.Append(psTagName)
            psBuilder.Append("=")
            psBuilder.Append(lsValue)
            psBuilder.Append(mcDelim)
        End If

    End Sub

    Protected MustOverride Sub ParseTag(ByVal piTag As Integer, ByVal psValue As String)

End Class
