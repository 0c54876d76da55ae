' Carries a contract availability report whose repeating security identifiers are kept in a list,
' and converts it to FIX tag text and to XML. Parsing adds one list entry per SecurityID tag and
' ignores the SecurityIDs count tag. Building regenerates that count from the list, so the count
' written always matches the entries written. Tags are built only for the one MessageVersion
' listed in the Select, and any other version produces just the base text.
Imports System.Text

''' <summary>field values may be refered from FIXMessage.vb</summary>
Public Class MsgFIXContractAvailability
    Inherits MsgFIXBase

    Public ContractAvailabilityID As String
    Public AvailabilityStatus As String
    Public LastRptRequested As String
    Public SecurityIDSource As String
    ''' <summary>
    ''' Holds one entry per SecurityID tag, in arrival order; InitMessageData replaces it with a new
    ''' empty list.
    ''' </summary>
    Public SecurityIDs As List(Of String)

    Public Sub New()
        MyBase.New(MessageType.FixContractAvailability, Messages.MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FixContractAvailability, Messages.MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

#Region "Overloaded Functions"

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        ContractAvailabilityID = ""
        AvailabilityStatus = ""
        LastRptRequested = ""
        SecurityIDSource = ""
        SecurityIDs = New List(Of String)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsbMessageData As New StringBuilder
        lsbMessageData.Append(BaseBuildMessage)
        Select Case CType(MessageVersion, FIXUtil.FixMessageVersion)
            Case FIXUtil.FixMessageVersion.LiffeUTP
                AddTag(lsbMessageData, FIXUtil.FIXTAG.ContractAvailabilityID, ContractAvailabilityID, False)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.AvailabilityStatus, AvailabilityStatus, False)
                ' LastRptRequested is the only tag in this group passed to AddTag with True; the
                ' rest pass False.
                AddTag(lsbMessageData, FIXUtil.FIXTAG.LastRptRequested, LastRptRequested, True)
                AddTag(lsbMessageData, FIXUtil.FIXTAG.SecurityIDSource, SecurityIDSource, False)
                ' With an empty list neither the count nor any SecurityID is written. With the
                ' entries "A" and "B", the output is the SecurityIDs tag with value 2, followed by
                ' a SecurityID tag for A and another for B, count first.
                If SecurityIDs.Count > 0 Then
                    AddTag(lsbMessageData, FIXUtil.FIXTAG.SecurityIDs, SecurityIDs.Count.ToString, False)
                    For Each Sid As String In SecurityIDs
                        AddTag(lsbMessageData, FIXUtil.FIXTAG.SecurityID, Sid, False)
                    Next
                End If
        End Select
        Return System.Text.Encoding.ASCII.GetBytes(lsbMessageData.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        If MyBase.ParseTag(piTag, psValue) = True Then Return True
        Select Case piTag
            Case FIXUtil.FIXTAG.ContractAvailabilityID
                ContractAvailabilityID = psValue
            Case FIXUtil.FIXTAG.AvailabilityStatus
                AvailabilityStatus = psValue
            Case FIXUtil.FIXTAG.LastRptRequested
                LastRptRequested = psValue
            Case FIXUtil.FIXTAG.SecurityIDSource
                SecurityIDSource = psValue
            Case FIXUtil.FIXTAG.SecurityID
                ' Repeated SecurityID tags accumulate, and a duplicate value is added again rather
                ' than merged.
                SecurityIDs.Add(psValue)
            ' The count tag is accepted so it is not reported as unknown, but its value is
            ' discarded because the list size carries the same number.
            Case FIXUtil.FIXTAG.SecurityIDs
            Case Else
                Return False
        End Select
        Return True
    End Function

    Protected Overrides Function BuildMessageXML() As String
        Dim loDoc As New System.Xml.XmlDocument
        Dim loRoot As System.Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loDoc.AppendChild(loRoot)
        SaveBaseAttributes(loRoot)
        XMLUtil.SaveAttribute(loRoot, "ContractAvailabilityID", ContractAvailabilityID)
        XMLUtil.SaveAttribute(loRoot, "AvailabilityStatus", AvailabilityStatus)
        XMLUtil.SaveAttribute(loRoot, "LastRptRequested", LastRptRequested)
        XMLUtil.SaveAttribute(loRoot, "SecurityIDSource", SecurityIDSource)

        ' Now each SecurityID tag.
        For Each Sid As String In SecurityIDs
            ' Each identifier becomes its own SecurityID child element with a value attribute,
            ' because a repeating value cannot be stored as one attribute on the root.
            Dim loSecurityIDs As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "SecurityID", "")
            loRoot.AppendChild(loSecurityIDs)
            xmlutil.SaveAttribute(loSecurityIDs, "value", Sid)
        Next
        Return loRoot.OuterXml
    End Function

#End Region

End Class
