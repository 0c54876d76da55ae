' Provides the shared plumbing for FIX-style messages: splitting raw ASCII bytes into tag=value
' pairs, passing each pair to overridable ParseTag hooks, and writing tags back out with AddTag.
' ParseMessageBytes resets state through InitMessageData and then calls ProcessTagValue for each
' pair. ProcessTagValue reports any tag that no override accepts. The SBE entry points try the
' name-aware ParseTag overloads first and fall back to the plain ProcessTagValue path. GroupList
' builds repeating-group entries from a flat stream of tags.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports Systems_T4

Public MustInherit Class MsgFIXRoot
    Inherits Message

    Private Const mciMessageVersion As Int16 = 1
    ''' <summary>
    ''' Chr(1) is the ASCII SOH character; it ends every tag=value pair, both when splitting input
    ''' and when AddTag writes output.
    ''' </summary>
    Private Const mcDelim As Char = Chr(1)

    ''' <summary>
    ''' The first tag ever passed to GetActive marks the start of an entry. For example, with tags
    ''' 448, 447, 448, 447, the first 448 creates entry 1 and records 448. The 447 returns entry 1,
    ''' the second 448 creates entry 2, and the last 447 returns entry 2. A tag that arrives before
    ''' the recorded first tag of a new entry is added to the previous entry.
    ''' </summary>
    Public Class GroupList(Of T As {Class, New})
        Inherits List(Of T)

        Private mActive As T
        Private mFirstTag As Integer = -1

        Public Function GetActive(ByVal piTag As Integer) As T

            If mFirstTag = -1 Then
                mActive = New T
                Add(mActive)
                mFirstTag = piTag
            ElseIf mFirstTag = piTag Then
                mActive = New T
                Add(mActive)
            End If

            Return mActive
        End Function
    End Class

    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory)

        ' New messages are stamped with version 1 from mciMessageVersion.
        MyBase.New(penMsgType, penCatagory, mciMessageVersion)
    End Sub


    Public Sub New(ByVal penMsgType As MessageType, ByVal penCatagory As MessageCategory, ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(penMsgType, penCatagory, piMessageVersion, piMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim vsData As String = ""
        Try
            ' State is reset before parsing, so fields left over from earlier data do not mix with
            ' the new message.
            Call InitMessageData()

            ' A trailing SOH yields an empty final element, which the IsNullOrEmpty check skips.
            Dim vasBuffers() As String = Text.Encoding.ASCII.GetString(pbData).Split(CChar(mcDelim))
            Dim vasPair() As String

            For viIndex As Integer = 0 To vasBuffers.Length - 1

                vsData = vasBuffers(viIndex)

                If Not String.IsNullOrEmpty(vsData) Then

                    ' Splitting into at most two parts keeps any '=' inside the value. For
                    ' example, "58=a=b" gives tag 58 and value "a=b".
                    vasPair = vsData.Split(New Char() {"="c}, 2)

                    ' A non-numeric tag makes Convert.ToInt32 throw, and a piece with no '='
                    ' leaves vasPair with a single element, so indexing vasPair(1) throws. Either
                    ' way the handler below logs and rethrows.
                    Call ProcessTagValue(Convert.ToInt32(vasPair(0)), vasPair(1))
                End If
            Next
        Catch vExcept As Exception
            ' The log records the piece being processed when the failure happened, together with
            ' the whole message decoded as ASCII.
            Trace.WriteLine(String.Format(
            "MsgFIXBase::ParseMessageBytes " &
            "Tag: [{0}] " &
            "Msg: [{1}] " &
            "Error: {2}",
                vsData,
                Text.Encoding.ASCII.GetString(pbData),
                vExcept.ToString), "EMail")

            Throw vExcept
        End Try
    End Sub

    ''' <summary>
    ''' Null is treated as an empty string. Unclaimed tags with empty values are dropped silently,
    ''' and non-empty ones are reported. Version 8 goes to Trace, and any other version goes to
    ''' EmailTraceOnce, limited per day and keyed by message type and tag.
    ''' </summary>
    Public Overrides Sub ProcessTagValue(ByVal piTag As Integer, ByVal psValue As String)
        Dim vsValue As String = If(psValue Is Nothing, "", psValue)

        If Not ParseTag(piTag, vsValue) Then
            If Not String.IsNullOrEmpty(vsValue) Then
                If MessageVersion = 8 Then
                    Trace.WriteLine(String.Format(
                        "{0}::ParseTag Tag={1} String value={2} not expected for this message",
                        MessageType.ToString, piTag, psValue),
                                "T4Message")
                Else
                    Tracing.EmailTraceOnce(Per.Day, String.Format("{0}::ParseTag Tag={1} String", MessageType, piTag), _
                        "{0}::ParseTag Tag={1} String value={2} not expected for this message", _
                          MessageType.ToString, piTag, psValue)

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike the string overload, this typed overload and the ones below report an unclaimed tag
    ''' even when its value is Nothing.
    ''' </summary>
    Public Overrides Sub ProcessTagValue(ByVal piTag As Integer, ByVal pdValue As Nullable(Of DateTime))
        If Not ParseTag(piTag, pdValue) Then
            If MessageVersion = 8 Then
                Trace.WriteLine(String.Format(
                    "{0}::ParseTag Tag={1} Datetime value={2} not expected for this message",
                    MessageType.ToString, piTag, pdValue),
                            "T4Message")
            Else
                Tracing.EmailTraceOnce(Per.Day, String.Format("{0}::ParseTag Tag={1} Datetime", MessageType, piTag),
                    "{0}::ParseTag Tag={1} Datetime value={2} not expected for this message",
                          MessageType.ToString, piTag, pdValue)
            End If
        End If
    End Sub


    Public Overrides Sub ProcessTagValue(ByVal piTag As Integer, ByVal pdecValue As Nullable(Of Decimal))
        If Not ParseTag(piTag, pdecValue) Then
            If MessageVersion = 8 Then
                Trace.WriteLine(String.Format(
                    "{0}::ParseTag Tag={1} Decimal value={2} not expected for this message",
                    MessageType.ToString, piTag, pdecValue),
                            "T4Message")
            Else
                Tracing.EmailTraceOnce(Per.Day, String.Format("{0}::ParseTag Tag={1} Decimal", MessageType, piTag),
                            "{0}::ParseTag Tag={1} Decimal value={2} not expected for this message",
                                      MessageType.ToString, piTag, pdecValue)
            End If
        End If
    End Sub


    Public Overrides Sub ProcessTagValue(ByVal piTag As Integer, ByVal plValue As Nullable(Of Long))
        If Not ParseTag(piTag, plValue) Then
            If MessageVersion = 8 Then
                Trace.WriteLine(String.Format(
                    "{0}::ParseTag Tag={1} Long value={2} not expected for this message",
                    MessageType.ToString, piTag, plValue),
                            "T4Message")
            Else

                Tracing.EmailTraceOnce(Per.Day, String.Format("{0}::ParseTag Tag={1} Long", MessageType, piTag),
                        "{0}::ParseTag Tag={1} Long value={2} not expected for this message",
                                  MessageType.ToString, piTag, plValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' These defaults claim nothing. Overrides return True only for tags they consume.
    ''' </summary>
    Protected Overridable Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(ByVal piTag As Integer, ByVal pdValue As Nullable(Of Date)) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(ByVal piTag As Integer, ByVal pdecValue As Nullable(Of Decimal)) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(ByVal piTag As Integer, ByVal plValue As Nullable(Of Long)) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The name-aware ParseTag gets the first chance at the tag. If it declines, the tag goes to
    ''' the ordinary ProcessTagValue path, which applies the same unexpected-tag reporting.
    ''' </summary>
    Public Overridable Sub ProcessSBETagValue(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String)
        Dim vsValue As String = If(psValue Is Nothing, "", psValue)

        If Not ParseTag(piTag, psTagName, vsValue) Then
            ProcessTagValue(piTag, psValue)
        End If
    End Sub

    Public Sub ProcessSBETagValue(ByVal piTag As Integer, ByVal psTagName As String, ByVal pdValue As Nullable(Of Date))
        If Not ParseTag(piTag, psTagName, pdValue) Then
            ProcessTagValue(piTag, pdValue)
        End If
    End Sub

    Public Sub ProcessSBETagValue(ByVal piTag As Integer, ByVal psTagName As String, ByVal pdecValue As Nullable(Of Decimal))
        If Not ParseTag(piTag, psTagName, pdecValue) Then
            ProcessTagValue(piTag, pdecValue)
        End If
    End Sub

    Public Sub ProcessSBETagValue(ByVal piTag As Integer, ByVal psTagName As String, ByVal plValue As Nullable(Of Long))
        If Not ParseTag(piTag, psTagName, plValue) Then
            ProcessTagValue(piTag, plValue)
        End If
    End Sub

    Protected Overridable Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal pdValue As Nullable(Of Date)) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal pdecValue As Nullable(Of Decimal)) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(ByVal piTag As Integer, ByVal psTagName As String, ByVal plValue As Nullable(Of Long)) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Appends "tag=value" followed by SOH, with Nothing written as an empty value. For example,
    ''' AddTag(b, "7", "") writes "7=" and SOH, while the same call with pbOptional True writes
    ''' nothing at all.
    ''' </summary>
    Protected Sub AddTag(ByRef psBuilder As Text.StringBuilder, ByVal psTagName As String, ByVal psValue As String, Optional ByVal pbOptional As Boolean = False)
        Dim vsValue As String = Message.IfNull(psValue, "")

        If Not pbOptional OrElse vsValue <> "" Then
            psBuilder.Append(psTagName)
            psBuilder.Append("=")
            psBuilder.Append(vsValue)
            psBuilder.Append(mcDelim)
        End If
    End Sub
End Class
