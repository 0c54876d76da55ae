''' <summary>
''' Carries a product availability notice as six string fields and converts it between the base
''' class's tag=value form and an XML element, using tags 1 to 6 after tag 0. Parsing runs through
''' the base class, which resets the fields with InitMessageData and passes each tag to ParseTag.
''' BuildMessageBytes writes the same tags in the same order. There is no repeating group, so each
''' tag simply overwrites its field, and a repeated tag keeps the last value.
''' </summary>
Public Class MsgLiffeXDPProductAvailability
    Inherits MsgLiffeXDPRealTimeBase

	' Message Parameters
Public SourceTime As String
Public InfoBlockType As String
Public InfoBlock As String
Public TradingDay As String
Public TradingAvailableFlag As String
Public ThrottleSize As String
    Public Sub New()

        MyBase.New(MessageType.LiffeXDPProductAvailability, MessageCategory.Depth)

    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)

        MyBase.New(MessageType.LiffeXDPProductAvailability, MessageCategory.Depth, piMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        ' The base ParseMessageBytes calls this before every parse, so fields absent from the
        ' incoming data end up as empty strings rather than keeping old values.
        Call MyBase.InitMessageData()
        Me.SourceTime = ""
        Me.InfoBlockType = ""
        Me.InfoBlock = ""
        Me.TradingDay = ""
        Me.TradingAvailableFlag = ""
        Me.ThrottleSize = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim lsBuilder As New System.Text.StringBuilder

        lsBuilder.Append(BaseBuildMessage)

        ' Add message parameters to data buffer

AddTag(lsBuilder, "1", Me.SourceTime, pbOptional:=False)
AddTag(lsBuilder, "2", Me.InfoBlockType, pbOptional:=False)
AddTag(lsBuilder, "3", Me.InfoBlock, pbOptional:=False)
AddTag(lsBuilder, "4", Me.TradingDay, pbOptional:=False)
AddTag(lsBuilder, "5", Me.TradingAvailableFlag, pbOptional:=False)
' All six tags are written even when empty; for example, an unset ThrottleSize still yields "6="
' followed by the SOH delimiter.
AddTag(lsBuilder, "6", Me.ThrottleSize, pbOptional:=False)

        Return System.Text.Encoding.ASCII.GetBytes(lsBuilder.ToString)

    End Function

    Protected Overrides Sub ParseTag(ByVal piTag As Integer, ByVal psValue As String)

        Select Case piTag

Case 1 : Me.SourceTime = psValue
Case 2 : Me.InfoBlockType = psValue
Case 3 : Me.InfoBlock = psValue
Case 4 : Me.TradingDay = psValue
Case 5 : Me.TradingAvailableFlag = psValue
Case 6 : Me.ThrottleSize = psValue
        ' Tags outside 1 to 6 are traced as errors only when their value is non-empty; otherwise
        ' they are ignored.
        Case Else

            If Not String.IsNullOrEmpty(psValue) Then
                Trace.WriteLine(String.Format("MsgLiffeXDPProductAvailability.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
            End If

    End Select
End Sub

Protected Overrides Function BuildMessageXML() As String

    Dim loDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode

    ' The element name comes from the MessageType value, and MsgType plus the six fields become
    ' attributes on that single element.
    loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loDoc.AppendChild(loRoot)
    SaveBaseAttributes(loRoot)

    XMLUtil.SaveAttribute(loRoot, "SourceTime", Me.SourceTime, False)
    XMLUtil.SaveAttribute(loRoot, "InfoBlockType", Me.InfoBlockType, False)
    XMLUtil.SaveAttribute(loRoot, "InfoBlock", Me.InfoBlock, False)
    XMLUtil.SaveAttribute(loRoot, "TradingDay", Me.TradingDay, False)
    XMLUtil.SaveAttribute(loRoot, "TradingAvailableFlag", Me.TradingAvailableFlag, False)
    XMLUtil.SaveAttribute(loRoot, "ThrottleSize", Me.ThrottleSize, False)

    Return loRoot.OuterXml

End Function

End Class
