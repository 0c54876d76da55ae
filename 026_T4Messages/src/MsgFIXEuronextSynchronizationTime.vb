' Holds a resynchronization identifier and a last book-in time, both plain strings, and converts
' them between FIX tag text and XML using the same base-class pattern as the other messages. The
' two tags are written only for the one MessageVersion listed in the Select, and other versions
' yield just the base text. ParseTag accepts exactly these two tags after the base and returns
' False for anything else.
Imports System.Text

''' <summary>field values may be refered from FIXMessage.vb</summary>
Public Class MsgFIXEuronextSynchronizationTime
    Inherits MsgFIXBase

    Public ResynchronizationID As String
    ''' <summary>
    ''' Kept as the raw tag string; no time parsing or validation happens here.
    ''' </summary>
    Public LastBookInTime As String


    Public Sub New()
        MyBase.New(MessageType.FIXEuronextSynchronizationTime, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXEuronextSynchronizationTime, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#Region " Overloaded Functions "

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        ResynchronizationID = ""
        LastBookInTime = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsbMessageData As New StringBuilder
        lsbMessageData.Append(BaseBuildMessage)
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.EuronextOptiq

                ' Identifier first, then the book-in time; for any other version neither tag is
                ' written.
                AddTag(lsbMessageData, FIXUtil.FIXTAG.ResynchronizationID, ResynchronizationID, False)
                AddTag(lsbMessageData, FIXUtil.FIXTag.LastBookInTime, LastBookInTime, False)

        End Select

        Return System.Text.Encoding.ASCII.GetBytes(lsbMessageData.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) = True Then Return True
        Select Case piTag
            Case FIXUtil.FIXTAG.ResynchronizationID
                ResynchronizationID = psValue
            Case FIXUtil.FIXTAG.LastBookInTime
                LastBookInTime = psValue
            ' Any tag that the base did not claim and that matches neither field returns False.
            Case Else : Return False
        End Select
        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New System.Xml.XmlDocument
        Dim loRoot As System.Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loRoot)
        SaveBaseAttributes(loRoot)
        ' These attribute calls use three arguments, unlike the four-argument calls in some of the
        ' other builders.
        XMLUtil.SaveAttribute(loRoot, "ResynchronizationID", ResynchronizationID)
        XMLUtil.SaveAttribute(loRoot, "LastBookInTime", LastBookInTime)
        Return loRoot.OuterXml
    End Function

#End Region

End Class
