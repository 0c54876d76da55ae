''' <summary>
''' Holds a session-level reject message and converts it between tagged ASCII text, parsed tag
''' values and XML. InitMessageData resets the fourteen own fields to empty strings after the base
''' reset. BuildMessageBytes chooses which of these fields to emit, and with which AddTag flag,
''' according to the venue version. ParseTag, by contrast, accepts all of its tags whatever the
''' version is. VarTextLen, SessionStatus and VarText are filled by ParseTag and written to XML, but
''' no build branch emits them.
''' </summary>
Public Class MsgFIXRejectSession
    Inherits MsgFIXBase

    ''' <summary>
    ''' Parameterless form for building a reject to send; only the type and the Order category are
    ''' fixed here.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXRejectSession, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Form used when raw data and a version number are at hand; both are passed to the base
    ''' constructor unchanged.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.FIXRejectSession, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base fields are reset first. Each own field becomes an empty string, so every AddTag and
    ''' SaveAttribute call receives a string.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        BaseInitMessageData()

        RefSeqNum = ""
        Text = ""
        RefTagID = ""
        RefMsgType = ""
        SessionRejectReason = ""
        EncodedTextLength = ""
        EncodedText = ""
        RejectCode = ""
        ReturnCode = ""
        VarTextLen = ""
        SessionStatus = ""
        VarText = ""
        ManualOrderIndicator = ""
        CustOrderHandlingInst = ""

    End Sub

    ''' <summary>
    ''' Every branch begins with the referenced sequence number, tag 45, passed with a False flag;
    ''' the remaining tags and their flags vary by venue. A version with no Case here, such as any
    ''' EurexEMDI version, produces only the base part. The text is encoded as ASCII.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim messageString As New System.Text.StringBuilder()
        messageString.Append(BaseBuildMessage())

        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            ' ICE and LME emit the same seven tags with the same flags. They are the only branches
            ' that write the encoded-text pair 354 and 355.
            Case FIXUtil.FixMessageVersion.ICE
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "371", RefTagID, True)
                AddTag(messageString, "372", RefMsgType, True)
                AddTag(messageString, "373", SessionRejectReason, True)
                AddTag(messageString, "58", Text, True)
                AddTag(messageString, "354", EncodedTextLength, True)
                AddTag(messageString, "355", EncodedText, True)
            ' CME adds the manual order indicator and handling instruction in place of the
            ' reference tag, message type and reason.
            Case FIXUtil.FixMessageVersion.CME
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "58", Text, True)
                AddTag(messageString, "1028", ManualOrderIndicator, False)
                AddTag(messageString, "1031", CustOrderHandlingInst, True)
            Case FIXUtil.FixMessageVersion.LME
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "371", RefTagID, True)
                AddTag(messageString, "372", RefMsgType, True)
                AddTag(messageString, "373", SessionRejectReason, True)
                AddTag(messageString, "58", Text, True)
                AddTag(messageString, "354", EncodedTextLength, True)
                AddTag(messageString, "355", EncodedText, True)
            ' NADEX and MIAX use identical tags and flags. CFEBats writes the same tags but passes
            ' True for 373.
            Case FIXUtil.FixMessageVersion.NADEX
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "371", RefTagID, True)
                AddTag(messageString, "372", RefMsgType, False)
                AddTag(messageString, "373", SessionRejectReason, False)
                AddTag(messageString, "58", Text, True)
            Case FIXUtil.FixMessageVersion.CBOE
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "58", Text, True)
            Case FIXUtil.FixMessageVersion.CFEBats
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "371", RefTagID, True)
                AddTag(messageString, "372", RefMsgType, False)
                AddTag(messageString, "373", SessionRejectReason, True)
                AddTag(messageString, "58", Text, True)
            ' LiffeUTP writes its own reject and return codes ahead of the standard reason, and
            ' puts the message type 372 last.
            Case FIXUtil.FixMessageVersion.LiffeUTP
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "6396", RejectCode, True)
                AddTag(messageString, "5555", ReturnCode, True)
                AddTag(messageString, "373", SessionRejectReason, True)
                AddTag(messageString, "58", Text, True)
                AddTag(messageString, "372", RefMsgType, True)
            Case FIXUtil.FixMessageVersion.Fidessa
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "371", RefTagID, True)
                AddTag(messageString, "372", RefMsgType, True)
                AddTag(messageString, "373", SessionRejectReason, True)
                AddTag(messageString, "58", Text, True)
            ' EuronextOptiq omits the free text, tag 58, entirely.
            Case FIXUtil.FixMessageVersion.EuronextOptiq
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "371", RefTagID, True)
                AddTag(messageString, "372", RefMsgType, True)
                AddTag(messageString, "373", SessionRejectReason, False)
            ' T4 and Fidessa write the same five tags in the same order with the same flags.
            Case FIXUtil.FixMessageVersion.T4
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "371", RefTagID, True)
                AddTag(messageString, "372", RefMsgType, True)
                AddTag(messageString, "373", SessionRejectReason, True)
                AddTag(messageString, "58", Text, True)
            ' QST places the text 58 before the reference tag and stops after 371. Kalshi uses the
            ' same opening order but goes on to 372 and 373.
            Case FIXUtil.FixMessageVersion.QST
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "58", Text, True)
                AddTag(messageString, "371", RefTagID, True)
            Case FIXUtil.FixMessageVersion.MIAX
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "371", RefTagID, True)
                AddTag(messageString, "372", RefMsgType, False)
                AddTag(messageString, "373", SessionRejectReason, False)
                AddTag(messageString, "58", Text, True)
            Case FIXUtil.FixMessageVersion.Kalshi
                AddTag(messageString, "45", RefSeqNum, False)
                AddTag(messageString, "58", Text, True)
                AddTag(messageString, "371", RefTagID, True)
                AddTag(messageString, "372", RefMsgType, True)
                AddTag(messageString, "373", SessionRejectReason, True)
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(messageString.ToString())

    End Function


    ''' <summary>
    ''' Base tags are tried first. Every own tag is then accepted whatever MessageVersion is, so a
    ''' parsed message can hold fields that its version's build branch would not write back. Unknown
    ''' tags return False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        Else
            Select Case piTag
                Case 45
                    RefSeqNum = psValue
                Case 371
                    RefTagID = psValue
                Case 372
                    RefMsgType = psValue
                Case 373
                    SessionRejectReason = psValue
                Case 58
                    Text = psValue
                Case 354
                    EncodedTextLength = psValue
                Case 355
                    EncodedText = psValue
                Case 6396
                    RejectCode = psValue
                Case 5555
                    ReturnCode = psValue
                ' Tags 30354 and 30355 fill VarTextLen and VarText, which no branch of
                ' BuildMessageBytes writes.
                Case 30354
                    VarTextLen = psValue
                Case 1409
                    SessionStatus = psValue
                Case 30355
                    VarText = psValue
                Case 1028
                    ManualOrderIndicator = psValue
                Case 1031
                    CustOrderHandlingInst = psValue
                Case Else
                    Return False
            End Select
            Return True
        End If
    End Function

    ''' <summary>
    ''' The root element is named after the message type. Each own field becomes an attribute after
    ''' the base attributes, and only the element's OuterXml is returned.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New Xml.XmlDocument()
        Dim root As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(root)

        SaveBaseAttributes(root)

        XMLUtil.SaveAttribute(root, "RefSeqNum", RefSeqNum, False)
        XMLUtil.SaveAttribute(root, "Text", Text, False)
        XMLUtil.SaveAttribute(root, "RefTagID", RefTagID, False)
        XMLUtil.SaveAttribute(root, "RefMsgType", RefMsgType, False)
        XMLUtil.SaveAttribute(root, "SessionRejectReason", SessionRejectReason, False)
        XMLUtil.SaveAttribute(root, "EncodedTextLength", EncodedTextLength, False)
        XMLUtil.SaveAttribute(root, "EncodedText", EncodedText, False)
        XMLUtil.SaveAttribute(root, "RejectCode", RejectCode, False)
        XMLUtil.SaveAttribute(root, "ReturnCode", ReturnCode, False)
        XMLUtil.SaveAttribute(root, "VarTextLen", VarTextLen, False)
        XMLUtil.SaveAttribute(root, "SessionStatus", SessionStatus, False)
        XMLUtil.SaveAttribute(root, "VarText", VarText, False)
        XMLUtil.SaveAttribute(root, "ManualOrderIndicator", ManualOrderIndicator, False)
        XMLUtil.SaveAttribute(root, "CustOrderHandlingInst", CustOrderHandlingInst, False)

        Return root.OuterXml
    End Function

#Region "Properties"

    ''' <summary>
    ''' All fields hold raw tag text; numeric values such as RefSeqNum and EncodedTextLength are
    ''' never converted here.
    ''' </summary>
    Public RefSeqNum As String
    Public Text As String
    Public RefTagID As String
    Public RefMsgType As String
    Public SessionRejectReason As String
    Public EncodedTextLength As String
    Public EncodedText As String
    Public RejectCode As String
    Public ReturnCode As String
    Public VarTextLen As String
    Public SessionStatus As String
    Public VarText As String
    Public ManualOrderIndicator As String
    Public CustOrderHandlingInst As String
#End Region

End Class
