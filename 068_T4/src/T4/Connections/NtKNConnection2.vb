' Frames outgoing messages as JSON text and turns incoming JSON frames back into XML-wrapped
' messages. On send, OnSendMessage maps the message type to a wire name, wraps the message bytes
' as the "values" member next to a running sequence number, and prefixes the text with its
' six-digit length. On receive, ProcessBufferImp waits until a whole frame is buffered, then hands
' the text to GetMsgXML. GetMsgXML uses ReadNextMsg, TrimFirst and NtKNFormat to build a
' Root/Msg/Item tree. The type name and the values subtree are then passed to ProcessMessage.
Imports System.Net.Sockets

Imports T4.Messages

Namespace T4.Connections

  Public Class NtKNConnection2
    Inherits BaseSocketConnection

    ''' <summary>
    ''' Count of frames sent by this connection; it is raised before each frame is built, so the
    ''' first frame carries sequence_number 1, and this class only ever increments it.
    ''' </summary>
    Private mlSeqSend As Int64 = 0
    ''' <summary>
    ''' Holds the sequence_number of the last frame parsed; it is stored only and nothing here
    ''' compares it against an expected value.
    ''' </summary>
    Private mlSeqRec As Int64 = 0

#Region "Constructor"
    Friend Sub New(ByVal poConfig As ConnectionSvrConfiguration.ConnectionServer, ByVal pbUseReceiveQueue As Boolean)
      MyBase.New(poConfig, "EMail", False, pbUseReceiveQueue)

      Me.Batching = BatchSetting.None
    End Sub
#End Region

#Region "Send"
    Protected Overrides Function OnSendMessage(ByVal poMessage As Messages.Message) As Boolean
      Try
        Dim lsMessage As String
        Dim lsType As String
        ' Message types that have no wire name get "" back, so nothing is written and the function
        ' falls through to return False.
        lsType = MsgTypeToNtKN(poMessage.MessageType)
        If lsType <> "" Then
          Dim poFullMsg As New Text.StringBuilder

          poFullMsg.Append("{")
          poFullMsg.Append("""msg_type"":")
          poFullMsg.Append(""""c & lsType & """"c & ",")
          mlSeqSend += 1
          poFullMsg.Append("""sequence_number"":")
          poFullMsg.Append(Me.mlSeqSend.ToString() & ",")
          poFullMsg.Append("""values"":")
          ' The message bytes are pasted in unchanged as the value of "values", so they must
          ' already be JSON text; nothing here escapes or checks them.
          poFullMsg.Append(System.Text.Encoding.UTF8.GetString(poMessage.Bytes))
          poFullMsg.Append("}")

          ' The prefix counts the characters of the JSON text, zero-padded to six digits; for
          ' example, a 40-character body is sent as "000040" followed by the body.
          lsMessage = String.Format("{0:000000}{1}", poFullMsg.Length, poFullMsg.ToString())
          If goSwitchTrace.TraceInfo Then
            Trace.WriteLine("NtKNConnection2::OnSendMessage " & Me.GetDescription() & " " & lsMessage, "T4Connection")
          End If

          Return OnSendMessageImp(System.Text.Encoding.UTF8.GetBytes(lsMessage))
        End If
      Catch ex As Exception
        ' Any failure while building or writing the frame drops the connection through the shared
        ' disconnect path and returns False.
        Me.StandardDisconnectOnError("NtKNConnection2::OnSendMessage", "Error", ex)
      End Try
      Return False
    End Function

    Private Function MsgTypeToNtKN(ByVal penType As MessageType) As String
      Select Case penType
        Case MessageType.NtKNLogin
          Return "LOGIN"
        Case MessageType.NtKNStatus
          Return "STATUS"
        Case MessageType.Heartbeat
          Return "HEARTBEAT"
        Case MessageType.NtKNUpdate
          Return "UPDATE"
        Case MessageType.NtKNDelete
          Return "DELETE"
        Case MessageType.NtKNRequest
          Return "REQUEST"
        Case Else
          Return ""
      End Select
    End Function

    ''' <summary>
    ''' Inverse of MsgTypeToNtKN for the same six names; any other name leaves the Select without a
    ''' Return and so yields MessageType's zero value.
    ''' </summary>
    Private Function NtKNToMsgType(ByVal psType As String) As MessageType
      Select Case psType
        Case "LOGIN"
          Return MessageType.NtKNLogin
        Case "STATUS"
          Return MessageType.NtKNStatus
        Case "HEARTBEAT"
          Return MessageType.Heartbeat
        Case "UPDATE"
          Return MessageType.NtKNUpdate
        Case "DELETE"
          Return MessageType.NtKNDelete
        Case "REQUEST"
          Return MessageType.NtKNRequest
      End Select
    End Function

#End Region

#Region "Receive"

    ''' <summary>
    ''' Receive side, the framing OnSendMessage writes: a six-digit length, then that many
    ''' characters of {"msg_type":..,"sequence_number":..,"values":..} (non-ASCII text comes as
    ''' \u escapes, so characters are bytes). The values, as GetMsgXML's tree, go to the message
    ''' msg_type names (NtKNToMsgType).
    ''' </summary>
    Protected Overrides Function ProcessBufferImp() As Boolean
      Try
        ' Even the six-byte length prefix is not complete yet, so the buffer is left alone until
        ' more data arrives.
        If Me.moReadStream.Position + 6 > Me.moReadStream.Length Then Return False
        Dim llStart As Long = Me.moReadStream.Position
        Dim lbPrefix(5) As Byte
        Me.moReadStream.Read(lbPrefix, 0, 6)
        ' A prefix that is not all digits makes Convert.ToInt32 throw, which disconnects through
        ' the Catch below.
        Dim lnLength As Integer = Convert.ToInt32(System.Text.Encoding.ASCII.GetString(lbPrefix))
        If Me.moReadStream.Position + lnLength > Me.moReadStream.Length Then
          ' Rewinding to the start of the prefix lets the whole frame be parsed again from the
          ' beginning on the next call, once the body has fully arrived.
          Me.moReadStream.Position = llStart
          Return False
        End If
        Dim lbBody(lnLength - 1) As Byte
        Me.moReadStream.Read(lbBody, 0, lnLength)
        Dim lsMessage As String = System.Text.Encoding.UTF8.GetString(lbBody)
        If goSwitchTrace.TraceInfo Then
          Trace.WriteLine("NtKNConnection2::ProcessBufferImp " & Me.GetDescription() & " " & lsMessage, "T4Connection")
        End If

        Dim lsType As String = ""
        Dim poValues As Xml.XmlNode = Nothing
        ' GetMsgXML returns a Root whose first child is the Msg node for the outer object, with
        ' one Item per top-level member carrying a Key attribute.
        For Each poItem As Xml.XmlNode In GetMsgXML(lsMessage).FirstChild.ChildNodes
          Select Case XMLUtil.GetAttribute(poItem, "Key", "")
            Case "msg_type" : lsType = XMLUtil.GetAttribute(poItem, "Value", "")
            Case "sequence_number" : mlSeqRec = Convert.ToInt64(XMLUtil.GetAttribute(poItem, "Value", "0"))
            ' When "values" is an object, its Item's first child is the Msg element built for that
            ' object.
            Case "values" : poValues = poItem.FirstChild
          End Select
        Next
        Dim lbData() As Byte = New Byte() {}
        ' A scalar "values" is stored only as a Value attribute and has no child node, so an empty
        ' payload is passed on.
        If poValues IsNot Nothing Then lbData = System.Text.Encoding.UTF8.GetBytes(poValues.OuterXml)
        Me.ProcessMessage(CShort(NtKNToMsgType(lsType)), 0, lbData)
        Return True
      Catch ex As Exception
        Me.StandardDisconnectOnError("NtKNConnection2::ProcessBufferImp", "Error", ex)
        Return False
      End Try
    End Function


    ''' <summary>
    ''' Builds a fresh document per call; for example, {"a":1} becomes Root &gt; Msg &gt; Item
    ''' Key="a" Value="1".
    ''' </summary>
    Public Shared Function GetMsgXML(ByVal psData As String) As Xml.XmlNode
      Dim poDoc As New Xml.XmlDocument
      Dim poNode As Xml.XmlNode
      poNode = poDoc.CreateNode(Xml.XmlNodeType.Element, "Root", "")
      poDoc.AppendChild(poNode)

      ReadNextMsg(poNode, psData, False)
      Return poNode
    End Function

    ''' <summary>
    ''' Recursive descent over the text: each call consumes exactly one JSON value from the front of
    ''' psData, adds it under poNode, and returns the remaining unparsed text for the caller to
    ''' continue with.
    ''' </summary>
    Private Shared Function ReadNextMsg(ByVal poNode As Xml.XmlNode, ByVal psData As String, ByVal pbList As Boolean) As String
      Dim lsMsgData As String = psData
      ' Elements of an array are parsed with pbList True, so scalars become separate Value
      ' children of poNode instead of overwriting one attribute.
      If lsMsgData.StartsWith("[") Then 'List
        lsMsgData = TrimFirst(lsMsgData, "["c)
        While Not lsMsgData.StartsWith("]")
          If lsMsgData.Length = 0 Then
            Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading an array value")
          End If
          lsMsgData = ReadNextMsg(poNode, lsMsgData, True)
          lsMsgData = TrimFirst(lsMsgData, ","c)
        End While
        lsMsgData = TrimFirst(lsMsgData, "]"c)

      ElseIf lsMsgData.StartsWith("{") Then 'Msg
        ' Each object gets its own Msg element, and its members are parsed into that element
        ' rather than into poNode.
        Dim poMsgNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Msg", "")
        poNode.AppendChild(poMsgNode)

        lsMsgData = TrimFirst(lsMsgData, "{"c)
        While Not lsMsgData.StartsWith("}")
          If lsMsgData.Length = 0 Then
            Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading a message value")
          End If

          lsMsgData = ReadNextMsg(poMsgNode, lsMsgData, False)
          lsMsgData = TrimFirst(lsMsgData, ","c)
        End While
        lsMsgData = TrimFirst(lsMsgData, "}"c)

      ElseIf psData.StartsWith("""") Then 'String
        Dim lsField As String
        Dim lnEndQuote As Integer
        ' The empty string is handled first.
        If lsMsgData.StartsWith("""""") Then
          lsMsgData = TrimFirst(lsMsgData, """"c)
          lsMsgData = TrimFirst(lsMsgData, """"c)
          lsField = ""
        Else
          lsMsgData = TrimFirst(lsMsgData, """"c)
          lnEndQuote = -1
          Do
            ' A quote after an odd number of backslashes counts as escaped and the search moves
            ' past it. Running out of quotes throws.
            lnEndQuote = lsMsgData.IndexOf(""""c, lnEndQuote + 1)
            If lnEndQuote < 0 Then
              Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading a string value")
            End If
            Dim lnSlashes As Integer = 0
            While lnEndQuote - lnSlashes >= 1 AndAlso lsMsgData.Chars(lnEndQuote - lnSlashes - 1) = "\"c
              lnSlashes += 1
            End While
            If lnSlashes Mod 2 = 0 Then
              Exit Do
            End If
          Loop

          ' Only the text between the quotes is unescaped; parsing continues right after the
          ' closing quote.
          lsField = NtKNFormat(lsMsgData.Substring(0, lnEndQuote))
          lsMsgData = lsMsgData.Substring(lnEndQuote + 1)
        End If

        ' A string followed by a colon is a member name, so it becomes an Item element and its
        ' value is parsed into that Item.
        If lsMsgData.StartsWith(":") Then
          Dim poValueNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Item", "")
          XMLUtil.SaveAttribute(poValueNode, "Key", lsField)
          poNode.AppendChild(poValueNode)
          lsMsgData = TrimFirst(lsMsgData, ":"c)
          lsMsgData = ReadNextMsg(poValueNode, lsMsgData, False)
        ElseIf pbList Then 'We're reading an array, so store this in the node and return
          Dim poValueNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Value", "")
          XMLUtil.SaveAttribute(poValueNode, "Value", lsField)
          poNode.AppendChild(poValueNode)

        Else 'Enter as a value for this node
          XMLUtil.SaveAttribute(poNode, "Value", lsField)
        End If

      Else 'Int64 or Double
        ' Every other token is taken as raw text up to a delimiter, so bare words such as true or
        ' null are stored as their literal text.
        Dim lnEndChar As Integer = 0

        Do
          ' Text with no closing delimiter throws; a bare top-level number such as 5 therefore
          ' fails, because nothing follows it.
          If lnEndChar >= lsMsgData.Length Then
            Throw New Exception("NTKNConnection2::ReadNextMsg Unexpected end of data while reading an integer or float value")
          End If
          Dim lsChar As String = lsMsgData.Substring(lnEndChar, 1)
          If lsChar = "," OrElse lsChar = "}" OrElse lsChar = "]" OrElse lsChar = " " Then
            Exit Do
          Else
            lnEndChar += 1
          End If
        Loop

        Dim lsNumber As String
        lsNumber = lsMsgData.Substring(0, lnEndChar)
        lsMsgData = lsMsgData.Substring(lnEndChar)
        If pbList Then
          Dim poValueNode As Xml.XmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Value", "")
          XMLUtil.SaveAttribute(poValueNode, "Value", lsNumber)
          poNode.AppendChild(poValueNode)
        Else 'Enter as a value for this node
          XMLUtil.SaveAttribute(poNode, "Value", lsNumber)
        End If

      End If

      ' The leftover text is trimmed, so callers can test its first character directly for a comma
      ' or closing bracket.
      Return lsMsgData.Trim()
    End Function

    ''' <summary>
    ''' Drops psChar only when it is the first character, then trims whitespace from both ends; a
    ''' missing separator is therefore passed over without error.
    ''' </summary>
    Private Shared Function TrimFirst(ByVal psData As String, ByVal psChar As Char) As String
      If psData.StartsWith(psChar) Then
        Return psData.Substring(1).Trim()
      Else
        Return psData.Trim()
      End If
    End Function

    Private Shared Function NtKNFormat(ByVal psData As String) As String
      ' Escaped backslash pairs are split out first, so the escapes in each part are decoded on
      ' their own and the parts are joined with a single backslash.
      Dim lsParts() As String = psData.Split(New String() {"\\"}, StringSplitOptions.None)
      ' Example: a\\n splits into "a" and "n", and the join gives the literal text a\n rather than
      ' a line break.
      For lnPart As Integer = 0 To lsParts.Length - 1
        lsParts(lnPart) = NtKNFormatPart(lsParts(lnPart))
      Next
      Return String.Join("\", lsParts)
    End Function

    Private Shared Function NtKNFormatPart(ByVal psData As String) As String
      'FOR ESCAPE SEQUENCES, SEE https://json.org
      Dim lsData As String = psData

      ' An escaped quote is restored first; sequences such as \b and \t are matched on their
      ' literal backslash-letter text.
      lsData = lsData.Replace("\""", """")   'el '"'  #x22
      lsData = lsData.Replace("\/", "/")     'el '/'  #x2f
      lsData = lsData.Replace("\b", vbBack)     'el '<backspace>' #x08
      lsData = lsData.Replace("\f", vbFormFeed)     'el '<formfeed>'  #x0c
      ' \r\n is replaced before \n and \r on their own, so the pair becomes one CrLf instead of CR
      ' followed by CrLf.
      lsData = lsData.Replace("\r\n", vbCrLf)    'el '<newline>'   #x0a
      lsData = lsData.Replace("\n", vbCrLf)    'el '<newline>'   #x0a
      lsData = lsData.Replace("\r", vbCr)    'el '<carriage return>'   #x0d
      lsData = lsData.Replace("\t", vbTab)   'el '<tab>'       #x09

      'Now look for unicode \uxxxx and process each one
      Dim lnPos As Integer = -1
      Do
        ' The next search starts one character past the last hit, so the character just inserted
        ' is not scanned again.
        lnPos = lsData.IndexOf("\u", lnPos + 1)
        If lnPos >= 0 Then
          Dim lsUNIX As String
          lsUNIX = lsData.Substring(lnPos + 2, 4)
          lsData = lsData.Remove(lnPos, 6)
          Dim lsChar As String = ChrW(Convert.ToInt32(Val("&H" & lsUNIX)))
          lsData = lsData.Insert(lnPos, lsChar)
        End If
      Loop While lnPos >= 0

      Return lsData
    End Function

#End Region

  End Class

End Namespace
