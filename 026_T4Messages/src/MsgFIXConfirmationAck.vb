' Holds the fields of a confirmation acknowledgement and converts them between FIX tag-value text
' and a single XML element. The base class supplies the common part through BaseBuildMessage,
' ParseTag and SaveBaseAttributes. This class appends or claims its own six tags only after the
' base has had its turn. InitMessageData resets every field to an empty string, so an unset field
' reads as "" rather than Nothing.
Imports System.Text

''' <summary>field values may be refered from FIXMessage.vb</summary>
Public Class MsgFIXConfirmationAck
    Inherits MsgFIXBase

    Public ConfirmID As String
    Public TradeDate As String
    Public TransactionTime As String
    Public AffirmStatus As String
    Public ConfirmationRejReason As String
    Public Text As String


    Public Sub New()
        MyBase.New(MessageType.FIXConfirmationAck, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXConfirmationAck, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#Region " Overloaded Functions "

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        ConfirmID = ""
        TradeDate = ""
        TransactionTime = ""
        AffirmStatus = ""
        ConfirmationRejReason = ""
        Text = ""
    End Sub

    ''' <summary>
    ''' This builder has no MessageVersion switch, so the six tags follow the base text for every
    ''' version. They are always written in the order ConfirmID, TradeDate, TransactionTime,
    ''' AffirmStatus, ConfirmRejReason, Text, and each is passed to AddTag with True.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsbMessageData As New StringBuilder
        lsbMessageData.Append(BaseBuildMessage())
        AddTag(lsbMessageData, FIXUtil.FIXTAG.ConfirmID, ConfirmID, True)
        AddTag(lsbMessageData, FIXUtil.FIXTAG.TradeDate, TradeDate, True)
        AddTag(lsbMessageData, FIXUtil.FIXTAG.TransactionTime, TransactionTime, True)
        AddTag(lsbMessageData, FIXUtil.FIXTAG.AffirmStatus, AffirmStatus, True)
        ' The field is named ConfirmationRejReason but is written under the ConfirmRejReason tag,
        ' while its XML attribute uses the field's own spelling.
        AddTag(lsbMessageData, FIXUtil.FIXTAG.ConfirmRejReason, ConfirmationRejReason, True)
        AddTag(lsbMessageData, FIXUtil.FIXTAG.Text, Text, True)
        ' ASCII encoding turns any non-ASCII character in a field into '?', so values only
        ' round-trip when they stay within ASCII.
        Return System.Text.Encoding.ASCII.GetBytes(lsbMessageData.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' The base gets first claim on every tag, and only tags it rejects reach the Select. False
        ' from Case Else tells the caller the tag belongs to neither class.
        If MyBase.ParseTag(piTag, psValue) = True Then Return True
        Select Case piTag
            Case FIXUtil.FIXTAG.ConfirmID
                ConfirmID = psValue
            Case FIXUtil.FIXTAG.TradeDate
                TradeDate = psValue
            Case FIXUtil.FIXTAG.TransactionTime
                TransactionTime = psValue
            Case FIXUtil.FIXTag.AffirmStatus
                AffirmStatus = psValue
            Case FIXUtil.FIXTAG.ConfirmRejReason
                ConfirmationRejReason = psValue
            Case FIXUtil.FIXTAG.Text
                Text = psValue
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

        XMLUtil.SaveAttribute(loRoot, "ConfirmID", ConfirmID, False)
        XMLUtil.SaveAttribute(loRoot, "TradeDate", TradeDate, False)
        XMLUtil.SaveAttribute(loRoot, "TransactionTime", TransactionTime, False)
        XMLUtil.SaveAttribute(loRoot, "AffirmStatus", AffirmStatus, False)
        XMLUtil.SaveAttribute(loRoot, "ConfirmationRejReason", ConfirmationRejReason, False)
        XMLUtil.SaveAttribute(loRoot, "Text", Text, False)
        ' The OuterXml of the root element is returned, so the result is one element string with
        ' no XML declaration.
        Return loRoot.OuterXml
    End Function

#End Region

End Class
