''' <summary>
''' Builds and reads a FIX resend request, which carries two sequence-number bounds as text in
''' BeginSeqNo and EndSeqNo. The parameterless constructor is for composing an outgoing message, and
''' the version-and-bytes constructor hands incoming data to the base class. Parsing resets both
''' fields through InitMessageData and then receives tags through ParseTag, where tag 7 fills
''' BeginSeqNo and tag 16 fills EndSeqNo. BuildMessageBytes writes the base header and then tags 7
''' and 16 for every listed venue version, while BuildMessageXML exposes the same two values as
''' attributes.
''' </summary>
Public Class MsgFIXResendRequest
    Inherits MsgFIXBase

    Public BeginSeqNo As String
    Public EndSeqNo As String

    Public Sub New()
        MyBase.New(MessageType.FIXResendRequest, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Used for received data; piMessageVersion selects the venue dialect that BuildMessageBytes
    ''' later switches on.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXResendRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears both bounds so that a message which lacks tag 7 or 16 does not keep values from an
    ''' earlier parse or from construction.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        BeginSeqNo = ""
        EndSeqNo = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim bldr As Text.StringBuilder = New Text.StringBuilder

        bldr.Append(BaseBuildMessage)

        ' Every listed version writes the same two tags in the same order. A MessageVersion
        ' outside this list produces only the base portion, with no sequence range. AddTag is
        ' called without its optional flag, so the tags are written even when a value is empty.
        Select Case MessageVersion
            Case FIXUtil.FixMessageVersion.ICE

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)

            Case FIXUtil.FixMessageVersion.CME

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)

            Case FIXUtil.FixMessageVersion.LME

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)

            Case FIXUtil.FixMessageVersion.NADEX

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)

            Case FIXUtil.FixMessageVersion.CBOE

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)

            Case FIXUtil.FixMessageVersion.CFEBats

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)
            Case FIXUtil.FixMessageVersion.LiffeUTP

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)

            Case FIXUtil.FixMessageVersion.Fidessa

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)

            Case FIXUtil.FixMessageVersion.EuronextOptiq

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)

            Case FIXUtil.FixMessageVersion.T4

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)

            Case FIXUtil.FixMessageVersion.QST

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)

            Case FIXUtil.FixMessageVersion.MIAX

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)
            Case FIXUtil.FixMessageVersion.Kalshi

                AddTag(bldr, "7", BeginSeqNo)
                AddTag(bldr, "16", EndSeqNo)
        End Select

        ' The FIX text is converted to ASCII, so any non-ASCII character in the fields does not
        ' survive the conversion unchanged.
        Return Text.Encoding.ASCII.GetBytes(bldr.ToString)
    End Function

    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        ' Base tags are offered to the base class first, so a tag the base class claims never
        ' reaches the 7/16 handling below.
        If MyBase.ParseTag(piTag, psValue) Then
            Return True
        Else
            Select Case piTag

                Case 7
                    BeginSeqNo = psValue
                Case 16
                    EndSeqNo = psValue
                ' Returning False lets the caller treat the tag as unexpected and report it.
                Case Else
                    Return False
            End Select

            Return True
        End If
    End Function

    ''' <summary>
    ''' The root element is named after MessageType, and the base attributes are written before
    ''' BeginSeqNo and EndSeqNo.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim doc As Xml.XmlDocument = New Xml.XmlDocument()
        Dim node As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

        doc.AppendChild(node)

        SaveBaseAttributes(node)

        Call XMLUtil.SaveAttribute(node, "BeginSeqNo", BeginSeqNo)
        Call XMLUtil.SaveAttribute(node, "EndSeqNo", EndSeqNo)

        Return node.OuterXml

    End Function

End Class
