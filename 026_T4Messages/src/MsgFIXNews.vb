' Carries a news message (headline, urgency, user name, original time and a list of text lines)
' and converts it between FIX tags, ASCII bytes and XML on top of MsgFIXBase. ParseTag accepts
' alternative tags for the headline and the lines. BuildMessageBytes chooses a tag layout by
' message version, and BuildMessageXML writes one Text element per line.
Imports System.Text

Public Class MsgFIXNews
    Inherits MsgFIXBase

    Public Headline As String
    Public Urgency As String
    Public Username As String
    Public Text As Collections.Specialized.StringCollection
    Public OrigTime As String


#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.FIXNews, MessageCategory.Misc)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXNews, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Text starts as a fresh empty collection, so the build loops never meet Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        Text = New Collections.Specialized.StringCollection

        Headline = ""
        Urgency = ""
        Username = ""
        OrigTime = ""


    End Sub
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sb As New StringBuilder
        sb.Append(BaseBuildMessage)

        ' Each version has its own layout, and most write the line count 33 before the 58 lines;
        ' for example, two lines give 33=2, 58, 58.
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(sb, "148", Headline, False)
                AddTag(sb, "61", Urgency, False)
                AddTag(sb, "553", Username, False)
                AddTag(sb, "33", Text.Count.ToString, False)
                For Each s As String In Text
                    AddTag(sb, "58", s, False)
                Next
            Case FIXUtil.FixMessageVersion.CME_FIXFAST
                AddTag(sb, "147", Headline, False)
                AddTag(sb, "33", Text.Count.ToString, False)
                For Each s As String In Text
                    AddTag(sb, "58", s, False)
                Next
            Case FIXUtil.FixMessageVersion.LME
                AddTag(sb, "148", Headline, False)
                AddTag(sb, "33", Text.Count.ToString, False)
                For Each s As String In Text
                    AddTag(sb, "58", s, False)
                Next
            Case FIXUtil.FixMessageVersion.T4
                AddTag(sb, "42", OrigTime, True)
                AddTag(sb, "61", Urgency, True)
                AddTag(sb, "148", Headline, False)
                AddTag(sb, "553", Username, True)
                AddTag(sb, "33", Text.Count.ToString, False)
                For Each s As String In Text
                    AddTag(sb, "58", s, False)
                Next
            ' QST writes the lines before the headline and writes no 33 count.
            Case FIXUtil.FixMessageVersion.QST
                For Each s As String In Text
                    AddTag(sb, "58", s, False)
                Next
                AddTag(sb, "148", Headline, False)
            ' NADEX, CBOE and LiffeUTP add nothing, and so does any version without a Case, which
            ' leaves only the base part.
            Case FIXUtil.FixMessageVersion.NADEX
            Case FIXUtil.FixMessageVersion.CBOE
            Case FIXUtil.FixMessageVersion.LiffeUTP

        End Select

        Return System.Text.Encoding.ASCII.GetBytes(sb.ToString())
    End Function
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        Else
            ' Creates the collection if ParseTag runs while Text is still Nothing, so the Add
            ' calls below cannot fail.
            If Text Is Nothing Then
                Text = New Collections.Specialized.StringCollection
            End If

            Select Case piTag
                ' Tags 148 and 147 both set Headline, and whichever arrives last wins.
                Case 148 : Headline = psValue
                Case 147 : Headline = psValue
                Case 61 : Urgency = psValue
                Case 42 : OrigTime = psValue

                Case 553 : Username = psValue
                ' Tags 58 and 30355 both append a line in arrival order.
                Case 58 : Text.Add(psValue)
                Case 30355 : Text.Add(psValue)

                ' The counts 33 and 30354 are accepted but ignored; the line count comes from the
                ' collection itself.
                Case 33
                Case 30354

                Case Else
                    Return False

            End Select

            Return True
        End If

    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New Xml.XmlDocument
        Dim docRoot As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(docRoot)

        SaveBaseAttributes(docRoot)

        XMLUtil.SaveAttribute(docRoot, "Headline", Headline, False)
        XMLUtil.SaveAttribute(docRoot, "Urgency", Urgency, False)
        XMLUtil.SaveAttribute(docRoot, "Username", Username, False)
        XMLUtil.SaveAttribute(docRoot, "OrigTime", OrigTime, False)

        ' Writes one Text element per line, each holding its line as a Text attribute.
        For Each s As String In Text
            Dim textnode As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, "Text", "")
            docRoot.AppendChild(textnode)
            XMLUtil.SaveAttribute(textnode, "Text", s)
        Next

        Return docRoot.OuterXml

    End Function
#End Region

End Class
