''' <summary>
''' Holds the fields of a FIX market data request reject and converts them between three forms: a
''' tag stream from BuildMessageBytes, tag-by-tag decoding in ParseTag, and an XML element from
''' BuildMessageXML. The second constructor passes a version and raw bytes to the base class. The
''' tags written depend on MessageVersion, but ParseTag stores all five local tags whatever the
''' version.
''' </summary>
Public Class MsgFIXMarketDataReject
    Inherits MsgFIXBase
    Public MDReqID As String
    Public MDReqRejReason As String
    Public Text As String
    Public Symbol As String
    Public SecurityID As String


    Public Sub New()
        MyBase.New(MessageType.FIXMarketDataReject, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXMarketDataReject, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the base fields first, then sets every local field to an empty string, so a tag that
    ''' never arrives reads as empty rather than Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        MDReqID = ""
        MDReqRejReason = ""
        Text = ""
        Symbol = ""
        SecurityID = ""

    End Sub

    ''' <summary>
    ''' Starts from the base header text and appends the reject fields for the current
    ''' MessageVersion. A version with no matching case yields only the base text. Symbol and
    ''' SecurityID are each written by one branch only, and tag order differs between branches. The
    ''' result is ASCII-encoded, so any non-ASCII character in Text becomes '?'.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim sMessage As New System.Text.StringBuilder

        sMessage.Append(BaseBuildMessage)

        Select Case MessageVersion
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "281", MDReqRejReason, True)
                AddTag(sMessage, "58", Text, True)
            Case FIXUtil.FixMessageVersion.CME_FIXFAST
                ' ApplID is a base member. Only this branch writes it, and this branch sends no
                ' reject reason.
                AddTag(sMessage, "1180", ApplID)
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "58", Text, True)
            Case FIXUtil.FixMessageVersion.LME
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "281", MDReqRejReason, True)
                AddTag(sMessage, "58", Text, True)
            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "55", Symbol)
                AddTag(sMessage, "281", MDReqRejReason)
                AddTag(sMessage, "58", Text, True)
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "281", MDReqRejReason)
                AddTag(sMessage, "58", Text, True)
            Case FIXUtil.FixMessageVersion.T4
                AddTag(sMessage, "262", MDReqID)
                AddTag(sMessage, "48", SecurityID)
                AddTag(sMessage, "281", MDReqRejReason, True)
                AddTag(sMessage, "58", Text, True)
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(sMessage.ToString)

    End Function

    ''' <summary>
    ''' The base class is tried first, and a tag it claims returns True without touching local
    ''' fields. Five remaining tags are stored as raw strings under any version, and any other tag
    ''' returns False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        End If

        Select Case piTag
            Case 262
                MDReqID = psValue
            Case 281
                MDReqRejReason = psValue
            Case 58
                Text = psValue
            Case 55
                Symbol = psValue
            Case 48
                SecurityID = psValue
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Builds one element named after MessageType, writes the base attributes and then the five
    ''' local fields, and returns only that element's markup.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXML As New System.Xml.XmlDocument, oNode As System.Xml.XmlNode

        oNode = oXML.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXML.AppendChild(oNode)

        SaveBaseAttributes(oNode)
        XMLUtil.SaveAttribute(oNode, "MDReqID", MDReqID, False)
        XMLUtil.SaveAttribute(oNode, "MDReqRejReason", MDReqRejReason, False)
        XMLUtil.SaveAttribute(oNode, "Text", Text, False)
        XMLUtil.SaveAttribute(oNode, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(oNode, "SecurityID", SecurityID, False)
        Return oNode.OuterXml
    End Function
End Class
