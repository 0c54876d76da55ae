' Base for FIX messages, held as ASCII text of tag=value pairs separated by Chr(1).
' ParseMessageBytes calls InitMessageData, splits the text into pairs and passes each integer tag
' and its string value to ProcessTagValue. ProcessTagValue hands the pair to the overridable
' ParseTag overloads. A subclass overrides the ParseTag it needs and returns True for each tag it
' consumes; any other tag is traced. ProcessSBETagValue first offers a tag together with its name
' to the name-aware ParseTag, then falls back to the plain path. AddTag builds the same text form,
' and GroupList gathers the entries of repeating groups.
Imports System.Text

''' <summary>
''' Abstract base class for all FIX messages
''' </summary>
Public MustInherit Class MsgFIXRoot : Inherits Message

    Const mciMessageVersion = 1                ' Current implimented message version
    ''' <summary>
    ''' The SOH character separates pairs, both when splitting received text and after every pair
    ''' AddTag appends.
    ''' </summary>
    Const mcDelim = Chr(1)

    Public Sub New(penMsgType As MessageType, _
                   penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory, mciMessageVersion)
    End Sub

    Public Sub New(penMsgType As MessageType, _
                   penCatagory As MessageCategory, _
                   piMessageVersion As Short, _
                   pbData As Byte())
        ' The sender's version fills both version arguments, so mciMessageVersion plays no part in
        ' this constructor.
        MyBase.New(penMsgType, penCatagory, piMessageVersion, piMessageVersion, pbData, True, True)
    End Sub

#Region " Parsing "

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim sString As String
        Dim sFIXMessage() As String
        Dim sTagValue() As String
        Dim iIndex As Int32
        Dim sTemp As String = ""

        Try

            ' Runs before any tag is applied, so every field missing from the payload keeps its
            ' initialised value.
            InitMessageData()

            ' ASCII decoding turns any byte above 127 into '?'.
            sString = ASCIIEncoding.ASCII.GetString(pbData)

            ' A trailing delimiter leaves an empty last element: "35=D" SOH "49=X" SOH splits to
            ' "35=D", "49=X" and "", and the empty one is skipped below.
            sFIXMessage = sString.Split(mcDelim)

            For iIndex = 0 To sFIXMessage.Length - 1
                sTemp = sFIXMessage(iIndex)
                If Not String.IsNullOrEmpty(sTemp) Then
                    ' The limit of 2 keeps an '=' inside a value: "58=a=b" gives tag "58" and
                    ' value "a=b". A piece with no '=' has no second element and throws
                    ' IndexOutOfRangeException, and a non-numeric tag makes Convert.ToInt32 throw
                    ' FormatException; both end in the Catch.
                    sTagValue = sTemp.Split(New Char() {"="c}, 2)
                    ProcessTagValue(Convert.ToInt32(sTagValue(0)), sTagValue(1))
                End If
            Next

        Catch ex As Exception
            ' sTemp still holds the pair that failed. It is traced with the whole decoded message
            ' under the "EMail" category, and then the exception is thrown again to the caller.
            Trace.WriteLine(String.Format("MsgFIXBase::ParseMessageBytes Tag: [{0}] Msg: [{1}] Error: {2}", sTemp, System.Text.ASCIIEncoding.ASCII.GetString(pbData), ex.ToString), "EMail")
            Throw ex
        End Try
    End Sub

    Public Overrides Sub ProcessTagValue(piTag As Integer, psValue As String)
        ' A null value reaches ParseTag as "". An unhandled tag is traced only when its value is
        ' non-empty, so unknown empty tags pass silently.
        If Not ParseTag(piTag, If(psValue, "")) AndAlso Not String.IsNullOrEmpty(psValue) Then
            ' At message version 8, unhandled tags are traced under "T4Message" instead of
            ' "Error". The Date, Decimal and Long overloads below follow the same rule.
            If MessageVersion = 8 Then
                Trace.WriteLine(String.Format("{0}::ParseTag Tag={1} String value={2} not expected for this message", Me.MessageType.ToString, piTag, psValue), "T4Message")
            Else
                Trace.WriteLine(String.Format("{0}::ParseTag Tag={1} String value={2} not expected for this message", Me.MessageType.ToString, piTag, psValue), "Error")
            End If
        End If
    End Sub

    Public Overrides Sub ProcessTagValue(piTag As Integer, pdValue As Date?)
        If Not ParseTag(piTag, pdValue) Then
            If MessageVersion = 8 Then
                Trace.WriteLine(String.Format("{0}::ParseTag Tag={1} Datetime value={2} not expected for this message", Me.MessageType.ToString, piTag, pdValue), "T4Message")
            Else
                Trace.WriteLine(String.Format("{0}::ParseTag Tag={1} Datetime value={2} not expected for this message", Me.MessageType.ToString, piTag, pdValue), "Error")
            End If
        End If
    End Sub

    Public Overrides Sub ProcessTagValue(piTag As Integer, pdecValue As Decimal?)
        If Not ParseTag(piTag, pdecValue) Then
            If MessageVersion = 8 Then
                Trace.WriteLine(String.Format("{0}::ParseTag Tag={1} Decimal value={2} not expected for this message", Me.MessageType.ToString, piTag, pdecValue), "T4Message")
            Else
                Trace.WriteLine(String.Format("{0}::ParseTag Tag={1} Decimal value={2} not expected for this message", Me.MessageType.ToString, piTag, pdecValue), "Error")
            End If
        End If
    End Sub

    Public Overrides Sub ProcessTagValue(piTag As Integer, plValue As Long?)
        If Not ParseTag(piTag, plValue) Then
            If MessageVersion = 8 Then
                Trace.WriteLine(String.Format("{0}::ParseTag Tag={1} Long value={2} not expected for this message", Me.MessageType.ToString, piTag, plValue), "T4Message")
            Else
                Trace.WriteLine(String.Format("{0}::ParseTag Tag={1} Long value={2} not expected for this message", Me.MessageType.ToString, piTag, plValue), "Error")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The base handles no tag, so every value is reported as unexpected unless a subclass
    ''' overrides the matching overload.
    ''' </summary>
    Protected Overridable Function ParseTag(piTag As Integer, ByVal psValue As String) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(piTag As Integer, ByVal pdValue As Date?) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(piTag As Integer, ByVal pdecValue As Decimal?) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(piTag As Integer, ByVal plValue As Long?) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' This is the only Overridable overload of ProcessSBETagValue. psValue goes unchanged to
    ''' ProcessTagValue, which applies its own null-to-empty rule.
    ''' </summary>
    Public Overridable Sub ProcessSBETagValue(piTag As Integer, psTagName As String, psValue As String)
        If Not ParseTag(piTag, psTagName, If(psValue, "")) Then ProcessTagValue(piTag, psValue)
    End Sub

    Public Sub ProcessSBETagValue(piTag As Integer, psTagName As String, pdValue As Date?)
        If Not ParseTag(piTag, psTagName, pdValue) Then ProcessTagValue(piTag, pdValue)
    End Sub

    Public Sub ProcessSBETagValue(piTag As Integer, psTagName As String, pdecValue As Decimal?)
        If Not ParseTag(piTag, psTagName, pdecValue) Then ProcessTagValue(piTag, pdecValue)
    End Sub

    Public Sub ProcessSBETagValue(piTag As Integer, psTagName As String, plValue As Long?)
        If Not ParseTag(piTag, psTagName, plValue) Then ProcessTagValue(piTag, plValue)
    End Sub

    ''' <summary>
    ''' The name-aware overloads return False by default, which sends every SBE tag on to the
    ''' tag-number path.
    ''' </summary>
    Protected Overridable Function ParseTag(piTag As Integer, ByVal psTagName As String, ByVal psValue As String) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(piTag As Integer, ByVal psTagName As String, ByVal pdValue As Date?) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(piTag As Integer, ByVal psTagName As String, ByVal pdecValue As Decimal?) As Boolean
        Return False
    End Function

    Protected Overridable Function ParseTag(piTag As Integer, ByVal psTagName As String, ByVal plValue As Long?) As Boolean
        Return False
    End Function

#End Region

#Region " Serializing "

    ''' <summary>
    ''' Appends name=value and then SOH, with null treated as "". AddTag(sb, "58", "", True) appends
    ''' nothing, while pbOptional False gives "58=" followed by SOH.
    ''' </summary>
    Protected Sub AddTag(ByRef psBuilder As StringBuilder, _
                         psTagName As String, _
                         psValue As String, _
                         Optional pbOptional As Boolean = False)
        Dim sValue As String = IfNull(psValue, "")
        If Not (pbOptional AndAlso sValue = "") Then
            psBuilder.Append(psTagName)
            psBuilder.Append("=")
            psBuilder.Append(sValue)
            psBuilder.Append(mcDelim)
        End If
    End Sub

#End Region

#Region " Support Types "

    ''' <summary>
    ''' Splits a run of repeating-group tags into entries. The first tag ever passed opens the first
    ''' entry, and every later occurrence of that same tag opens a new one. Any other tag returns
    ''' the entry already open. Tags 448, 447, 452, 448, 447 therefore produce two entries. Every
    ''' tag of the group, its first one included, must go through GetActive. A repeat that leaves
    ''' out the opening tag adds its fields to the previous entry.
    ''' </summary>
    Public Class GroupList(Of T As {Class, New})
        Inherits List(Of T)

        Private mActive As T
        ''' <summary>
        ''' -1 means no tag has been seen yet; the first call sets it.
        ''' </summary>
        Private mFirstTag As Integer = -1

        Public Function GetActive(piTag As Integer) As T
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

#End Region

End Class
