''' <summary>
''' Holds value-added parameters for one instrument: symbol index, identifier source, identifier and
''' source time, plus a repeating list of updates, each with an update type, price and volume. It
''' uses the base tag=value codec, writing tags 1 to 4, the update count as tag 5, and tags 6 to 8
''' per update. It also produces an XML element with one Update child per entry. Here tag 1 is
''' SymbolIndex, not SourceTime as in the other messages shown, so tag numbers must be checked per
''' class.
''' </summary>
Public Class MsgLiffeXDPValueAddedParameters
    Inherits MsgLiffeXDPRealTimeBase

	' Message Parameters
Public SymbolIndex As String
Public SecurityIDSource As String
Public SecurityID As String
Public SourceTime As String
	Public Updates As List(Of Update)
    Public Class Update

        Public UpdateType As String
        Public Price As String
        Public Volume As String

    End Class

    Public Sub New()

        MyBase.New(MessageType.LiffeXDPValueAddedParameters, MessageCategory.Depth)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(MessageType.LiffeXDPValueAddedParameters, MessageCategory.Depth, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        Call MyBase.InitMessageData()
        Me.SymbolIndex = ""
        Me.SecurityIDSource = ""
        Me.SecurityID = ""
        Me.SourceTime = ""
		' A fresh list on every reset means a re-parse does not append to earlier updates.
		Updates = New List(Of Update)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lsBuilder As New System.Text.StringBuilder

        lsBuilder.Append(BaseBuildMessage)

        ' Add message parameters to data buffer

AddTag(lsBuilder, "1", Me.SymbolIndex, pbOptional:=False)
AddTag(lsBuilder, "2", Me.SecurityIDSource, pbOptional:=False)
AddTag(lsBuilder, "3", Me.SecurityID, pbOptional:=False)
AddTag(lsBuilder, "4", Me.SourceTime, pbOptional:=False)
' Written as the list length, for example "5=0" for no updates; ParseTag ignores it.
AddTag(lsBuilder, "5", CStr(Me.Updates.Count))
		For Each Inst as Update in Updates
AddTag(lsBuilder, "6", Inst.UpdateType)
AddTag(lsBuilder, "7", Inst.Price)
AddTag(lsBuilder, "8", Inst.Volume)
		Next

        Return System.Text.Encoding.ASCII.GetBytes(lsBuilder.ToString)

    End Function

    Protected Overrides Sub ParseTag(ByVal piTag As Integer, ByVal psValue As String)

        Select Case piTag

Case 1 : Me.SymbolIndex = psValue
Case 2 : Me.SecurityIDSource = psValue
Case 3 : Me.SecurityID = psValue
Case 4 : Me.SourceTime = psValue

' Tag 6 creates each update, so it must precede that update's tags 7 and 8. Those write to the
' last entry and throw if none exists yet.
Case 6
    Me.Updates.Add(New Update)
    Me.Updates(Me.Updates.Count - 1).UpdateType = psValue

Case 7
    Me.Updates(Me.Updates.Count - 1).Price = psValue

Case 8
    Me.Updates(Me.Updates.Count - 1).Volume = psValue

' The count tag is absorbed here without a trace.
Case 5
        Case Else

            If Not String.IsNullOrEmpty(psValue) Then
                Trace.WriteLine(String.Format("MsgLiffeXDPValueAddedParameters.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
            End If

    End Select
End Sub

Protected Overrides Function BuildMessageXML() As String

    Dim loDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode

    loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loDoc.AppendChild(loRoot)
    SaveBaseAttributes(loRoot)

    XMLUtil.SaveAttribute(loRoot, "SymbolIndex", Me.SymbolIndex, False)
    XMLUtil.SaveAttribute(loRoot, "SecurityIDSource", Me.SecurityIDSource, False)
    XMLUtil.SaveAttribute(loRoot, "SecurityID", Me.SecurityID, False)
    XMLUtil.SaveAttribute(loRoot, "SourceTime", Me.SourceTime, False)
	' Updates become Update children of the root in list order.
	For Each Inst in Updates
			Dim loObj As Xml.XmlNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Update", "")
			loRoot.AppendChild(loObj)
			Call XMLUtil.SaveAttribute(loObj, "UpdateType", Inst.UpdateType)
			Call XMLUtil.SaveAttribute(loObj, "Price", Inst.Price)
			Call XMLUtil.SaveAttribute(loObj, "Volume", Inst.Volume)
	Next

    Return loRoot.OuterXml

End Function

End Class
