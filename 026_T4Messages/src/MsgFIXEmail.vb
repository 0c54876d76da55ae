' Models an email-style message whose body is a list of text lines, converting it between FIX tag
' text and XML. Building writes a LinesOfText count taken from the collection, followed by one
' Text tag per line. Parsing appends each Text tag to the collection and discards the count, so
' line order follows tag order. Only the one MessageVersion listed in the Select produces the
' email tags.
Imports System.Text

''' <summary>field values may be refered from FIXMessage.vb</summary>
Public Class MsgFIXEmail
    Inherits MsgFIXBase

    Public EmailThreadID As String
    Public EmailType As String
    Public OrigTime As String
    Public Subject As String
    ''' <summary>
    ''' Each entry is one line of the body; InitMessageData replaces it with a fresh empty
    ''' collection.
    ''' </summary>
    Public Text As Collections.Specialized.StringCollection

    Public Sub New()
        MyBase.New(MessageType.FIXEmail, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXEmail, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#Region " Overloaded Functions "

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        EmailThreadID = ""
        EmailType = ""
        OrigTime = ""
        Subject = ""
        Text = New Collections.Specialized.StringCollection
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsbMessageData As New StringBuilder
        lsbMessageData.Append(BaseBuildMessage)
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(lsbMessageData, FIXUtil.FIXTAG.EmailThreadId, EmailThreadID, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.EmailType, EmailType, False)
                AddTag(lsbMessageData, FIXUtil.FIXTag.OrigTime, OrigTime, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.Subject, Subject, False)
                ' The count is written even when the collection is empty, giving a LinesOfText
                ' value of 0 and no Text tags. Three lines give the value 3 followed by three Text
                ' tags in collection order.
                AddTag(lsbMessageData, FIXUtil.FIXTAG.LinesOfText, CType(Text.Count, String), False)
                Dim LineIterator As Collections.Specialized.StringEnumerator = Text.GetEnumerator
                Do While LineIterator.MoveNext
                    AddTag(lsbMessageData, FIXUtil.FIXTAG.Text, LineIterator.Current, False)
                Loop
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(lsbMessageData.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) = True Then Return True
        ' Creates the collection on demand, so a Text tag can be appended even when
        ' InitMessageData has not set it.
        If Text Is Nothing Then Text = New Collections.Specialized.StringCollection
        Select Case piTag
            Case FIXUtil.FIXTAG.EmailThreadId
                EmailThreadID = psValue
            Case FIXUtil.FIXTAG.EmailType
                EmailType = psValue
            Case FIXUtil.FIXTag.OrigTime
                OrigTime = psValue
            Case FIXUtil.FIXTAG.Subject
                Subject = psValue
            Case FIXUtil.FIXTag.Text
                Text.Add(psValue)
            ' The line count is accepted but ignored, because the collection size is rebuilt from
            ' the Text tags themselves.
            Case FIXUtil.FIXTAG.LinesOfText
            Case Else
                Return False
        End Select
        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New System.Xml.XmlDocument
        Dim loRoot As System.Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        loDoc.AppendChild(loRoot)
        SaveBaseAttributes(loRoot)

        XMLUtil.SaveAttribute(loRoot, "EmailThreadID", EmailThreadID, False)
        XMLUtil.SaveAttribute(loRoot, "EmailType", EmailType, False)
        XMLUtil.SaveAttribute(loRoot, "OrigTime", OrigTime, False)
        XMLUtil.SaveAttribute(loRoot, "Subject", Subject, False)
        Dim Line As String
        ' Unlike ParseTag, there is no Nothing check here, so Text must already be set, as
        ' InitMessageData does.
        Dim LineIterator As Collections.Specialized.StringEnumerator = Text.GetEnumerator

        Do While LineIterator.MoveNext
            Line = LineIterator.Current
            ' Each line becomes a separate Text child element holding the line in a Text
            ' attribute, which keeps the lines in order.
            Dim elem As Xml.XmlNode = loDoc.CreateNode(System.Xml.XmlNodeType.Element, "Text", "")
            loRoot.AppendChild(elem)
            XMLUtil.SaveAttribute(elem, "Text", Line)
        Loop
        Return loRoot.OuterXml
    End Function

#End Region

End Class
