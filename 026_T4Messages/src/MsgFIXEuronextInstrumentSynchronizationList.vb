' Carries a resynchronization identifier plus a repeating group of instrument entries, each a
' nested Symbol holding three strings. Building writes the group count from Symbols.Count and then
' the three tags for each entry. Parsing routes each of those tags to the entry that GetActive
' returns for the tag number, and ignores the count tag. Symbol writes its own XML child, so the
' outer BuildMessageXML only loops over the list.
Imports System.Text

''' <summary>field values may be refered from FIXMessage.vb</summary>
Public Class MsgFIXEuronextInstrumentSynchronizationList
    Inherits MsgFIXBase

    Public ResynchronizationID As String
    ''' <summary>
    ''' The group of Symbol entries; GroupList and its GetActive method decide which entry receives
    ''' each parsed group tag.
    ''' </summary>
    Public Symbols As MsgFIXRoot.GroupList(Of Symbol)

    Public Sub New()
        MyBase.New(MessageType.FIXEuronextInstrumentSynchronizationList, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXEuronextInstrumentSynchronizationList, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#Region " Overloaded Functions "

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ResynchronizationID = ""
        Symbols = New MsgFIXRoot.GroupList(Of Symbol)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsbMessageData As New StringBuilder
        lsbMessageData.Append(BaseBuildMessage)
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.EuronextOptiq
                AddTag(lsbMessageData, FIXUtil.FIXTAG.ResynchronizationID, ResynchronizationID, False)

                ' The count is always written, even as 0 for an empty list. With two entries, the
                ' text is the NoRelatedSym tag with value 2, then SecurityID, SecurityIDSource and
                ' Symbolname for the first entry, then the same three tags for the second.
                AddTag(lsbMessageData, FIXUtil.FIXTag.NoRelatedSym, CType(Symbols.Count, String), False)
                For Each Symbol As Symbol In Symbols
                    AddTag(lsbMessageData, FIXUtil.FIXTAG.SecurityID, Symbol.SecurityID, False)
                    AddTag(lsbMessageData, FIXUtil.FIXTAG.SecurityIDSource, Symbol.SecurityIDSource, False)
                    ' The EMM field travels in the Symbolname tag but is saved under the attribute
                    ' name EMM in XML.
                    AddTag(lsbMessageData, FIXUtil.FIXTag.Symbolname, Symbol.EMM, False)
                Next
        End Select

        Return System.Text.Encoding.ASCII.GetBytes(lsbMessageData.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) = True Then Return True

        Select Case piTag
            Case FIXUtil.FIXTAG.ResynchronizationID
                ResynchronizationID = psValue
            Case FIXUtil.FIXTAG.SecurityID
                ' The tag number is passed to GetActive, which returns the Symbol this value is
                ' stored on.
                Symbols.GetActive(piTag).SecurityID = psValue
            Case FIXUtil.FIXTAG.SecurityIDSource
                Symbols.GetActive(piTag).SecurityIDSource = psValue
            Case FIXUtil.FIXTAG.Symbolname
                Symbols.GetActive(piTag).EMM = psValue
            ' The group count is accepted but not stored, because the list size is rebuilt from
            ' the entries.
            Case FIXUtil.FIXTAG.NoRelatedSym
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
        XMLUtil.SaveAttribute(loRoot, "ResynchronizationID", ResynchronizationID)
        For Each Symbol As Symbol In Symbols
            Symbol.AddMessageXML(loRoot)
        Next
        Return loRoot.OuterXml
    End Function

#End Region

    Public Class Symbol
        ''' <summary>
        ''' Fields start as empty strings, so an entry that receives only some of its tags still
        ''' builds without Nothing values.
        ''' </summary>
        Public SecurityID As String = ""
        Public SecurityIDSource As String = ""
        Public EMM As String = ""

        Public Sub AddMessageXML(ByVal poRoot As Xml.XmlNode)
            ' The child is created through poRoot.OwnerDocument because XmlDocument refuses to
            ' append a node created by a different document.
            Dim loSID As Xml.XmlNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Symbol", "")
            poRoot.AppendChild(loSID)
            XMLUtil.SaveAttribute(loSID, "SecurityID", SecurityID, False)
            XMLUtil.SaveAttribute(loSID, "SecurityIDSource", SecurityIDSource, False)
            XMLUtil.SaveAttribute(loSID, "EMM", EMM, False)
        End Sub
    End Class
End Class
