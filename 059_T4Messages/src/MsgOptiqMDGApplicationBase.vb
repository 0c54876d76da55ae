''' <summary>
''' Holds the header fields shared by derived messages and moves them between a byte buffer of
''' tag=value pairs, object fields and XML attributes. Parsing resets the fields through
''' InitMessageData, splits the buffer into pairs and passes each to ProcessSBETagValue. That method
''' stores tags -1, -2 and 0 itself and sends every other tag to the base ParseTag as a string. The
''' typed ParseTag overloads turn nullable values into strings for the same base call. Subclasses
''' call BaseInitMessageData, BaseBuildMessage and SaveBaseAttributes for the shared part of their
''' own work.
''' </summary>
Public MustInherit Class MsgOptiqMDGApplicationBase
    Inherits MsgFIXRoot
    ''' <summary>
    ''' Marks a missing value: it is stored when a tag has no value, and any part of the buffer
    ''' equal to it is skipped during parsing.
    ''' </summary>
    Public Const sEmptyField As String = "nul"

    'The json message version. Needs to be incremented when ever the base json class structure is modified
    Private Const mciMessageVersion As Int16 = 1
    ''' <summary>
    ''' The SOH character (code 1) separates one tag=value pair from the next in the buffer.
    ''' </summary>
    Private Const mcDelim As Char = Chr(1)

#Region "Common Message Fields"
    Public MsgType As String
    Public PacketSeqNum As Int64
    Public PacketIndex As Int64
    Public MarketDataSequenceNumber As String
#End Region

#Region "Loading, serialising and saving the objects"
    Sub New(penMsgType As MessageType, penCategory As MessageCategory)
        MyBase.New(penMsgType, penCategory)
    End Sub

    Sub New(penMsgType As MessageType, penCategory As MessageCategory, piMessageVersion As Int16, pbData() As Byte)
        MyBase.New(penMsgType, penCategory, piMessageVersion, pbData)
    End Sub

    Protected Sub BaseInitMessageData()
        ' Only the string fields get the placeholder; the two Int64 fields keep whatever value
        ' they already hold.
        Me.MsgType = sEmptyField
        Me.MarketDataSequenceNumber = sEmptyField
    End Sub

    Protected Function BaseBuildMessage() As String
        Dim loSB As New System.Text.StringBuilder

        ' Writes the three tags in the order -1, -2, 0, which are the same numbers
        ' ProcessSBETagValue reads back into these fields.
        AddTag(loSB, "-1", Me.PacketSeqNum.ToString, False)
        AddTag(loSB, "-2", Me.PacketIndex.ToString, False)
        AddTag(loSB, "0", Me.MsgType, False)

        Return loSB.ToString
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        ' Fields are reset first, so a tag that is absent from the buffer leaves its placeholder
        ' rather than an earlier value.
        InitMessageData()

        'MsgType is <tag num> = <value>
        Dim lsParts() As String = System.Text.Encoding.ASCII.GetString(pbData).Split(mcDelim)
        Dim liPos As Int32
        Dim lsVals() As String

        For liPos = 0 To lsParts.Length - 1
            If lsParts(liPos) <> sEmptyField Then
                ' Only the first "=" separates the tag from the value, so a value that itself
                ' contains "=" is kept whole.
                lsVals = lsParts(liPos).Split(New Char() {"="c}, 2)

                If lsVals.Length > 0 AndAlso Not String.IsNullOrWhiteSpace(lsVals(0)) Then
                    Dim liTag As Int32 = -100
                    ' A tag name that is not an integer is given tag -100 and is passed on with
                    ' its name, so it falls to the base ParseTag. For example, "-1=42" sets
                    ' PacketSeqNum to 42, while "X=5" is sent on as tag -100.
                    If Not Int32.TryParse(lsVals(0), liTag) Then
                        liTag = -100
                    End If
                    'store the tag values including the MsgType
                    Dim lsValue As String = Nothing
                    If lsVals.Length > 1 Then
                        lsValue = lsVals(1)
                    End If
                    Me.ProcessSBETagValue(liTag, lsVals(0), lsValue)
                End If
            End If
        Next
    End Sub

    Public Overrides Sub ProcessSBETagValue(piTag As Integer, psTagName As String, psValue As String)
        Dim lsDefault As String

        If psValue Is Nothing Then
            lsDefault = sEmptyField
        Else
            lsDefault = psValue
        End If

        Select Case piTag
            Case -1
                ' A missing value gives 0, because Convert.ToInt64 returns 0 for Nothing, but text
                ' that is not a number throws FormatException.
                Me.PacketSeqNum = Convert.ToInt64(psValue)
            Case -2
                Me.PacketIndex = Convert.ToInt64(psValue)
            Case 0
                Me.MsgType = lsDefault
            Case Else
                MyBase.ParseTag(piTag, psTagName, lsDefault)
        End Select
    End Sub

    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, pdValue As Date?) As Boolean
        ' Like the other typed overloads, this returns True whatever the base call does.
        If Not pdValue.HasValue Then
            MyBase.ParseTag(piTag, psTagName, CType(Nothing, String))
        Else
            MyBase.ParseTag(piTag, psTagName, pdValue.Value.ToString)
        End If
        Return True
    End Function

    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, pdecValue As Decimal?) As Boolean
        If Not pdecValue.HasValue Then
            MyBase.ParseTag(piTag, psTagName, CType(Nothing, String))
        Else
            MyBase.ParseTag(piTag, psTagName, pdecValue.Value.ToString)
        End If
        Return True
    End Function

    Protected Overrides Function ParseTag(piTag As Integer, psTagName As String, plValue As Int64?) As Boolean
        If Not plValue.HasValue Then
            MyBase.ParseTag(piTag, psTagName, CType(Nothing, String))
        Else
            MyBase.ParseTag(piTag, psTagName, plValue.Value.ToString)
        End If
        Return True
    End Function

    Protected Sub SaveBaseAttributes(poRoot As System.Xml.XmlNode)
        XMLUtil.SaveAttribute(poRoot, "PacketSeqNum", Me.PacketSeqNum)
        XMLUtil.SaveAttribute(poRoot, "PacketIndex", Me.PacketIndex)
        XMLUtil.SaveAttribute(poRoot, "MsgType", Me.MsgType)
        XMLUtil.SaveAttribute(poRoot, "MarketDataSequenceNumber", Me.MarketDataSequenceNumber)
    End Sub

#End Region

End Class
