' Reports the system state for a session: a timestamp, an 8-byte version string, a one-byte
' session ID and a one-byte status code. BuildMessageBytes and ParseMessageBytes share that order
' with no version gating. The XML form shows the status by enum name.
Imports System.IO
Imports System.Xml

Namespace MIAXOnyxAppV1

    ''' <summary>System State (X)
    ''' 2.5.2. System State (X)
    ''' </summary>
    <CLSCompliant(False)>
    Public Class MsgMIAXOnyxSystemState : Inherits MsgMIAXDoM

        Public Timestamp As DateTime

        ''' <summary>
        ''' Text carried inside the payload, separate from the MessageVersion that other messages in
        ''' this namespace use to pick a layout.
        ''' </summary>
        Public Version As String

        Public SessionID As Byte

        Public SystemStatus As OnyxSystemStatus

        Public Overrides ReadOnly Property DoMMessageType As MIAXDoMMessageType
            Get
                Return MIAXDoMMessageType.SystemState
            End Get
        End Property

        Public Sub New()
            MyBase.New(MessageType.MIAXOnyxSystemState, MessageCategory.Misc)
        End Sub

        Public Sub New(piMessageVersion As Short, pbData() As Byte)
            MyBase.New(MessageType.MIAXOnyxSystemState, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        Protected Overrides Sub InitMessageData()
        End Sub

        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim oStream As New MemoryStream()
            Dim oWriter As New BinaryWriter(oStream)

            WriteTimestamp(oWriter, Timestamp)
            ' The width 8 must match the ReadPaddedString call in the parser, or SessionID and
            ' SystemStatus are read from the wrong bytes.
            WritePaddedString(oWriter, Version, 8)
            oWriter.Write(SessionID)
            oWriter.Write(SystemStatus)

            Return oStream.ToArray
        End Function

        Protected Overrides Sub ParseMessageBytes(pbData As Byte())
            Using oReader = New BinaryReader(New MemoryStream(pbData))
                Timestamp = ReadTimestamp(oReader)
                Version = ReadPaddedString(oReader, 8)
                SessionID = oReader.ReadByte()
                ' Read as one byte and converted to the enum implicitly. An undefined code is
                ' kept, and the XML then shows its number.
                SystemStatus = oReader.ReadByte()
            End Using
        End Sub

        Protected Overrides Function BuildMessageXML() As String

            Dim oXD = New XmlDocument
            Dim oRoot As XmlNode = oXD.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
            oXD.AppendChild(oRoot)

            XMLUtil.SaveAttribute(oRoot, "MessageType", Me.MessageType.ToString)
            XMLUtil.SaveAttribute(oRoot, "Timestamp", Timestamp.ToString("o"))
            XMLUtil.SaveAttribute(oRoot, "Version", Version)
            XMLUtil.SaveAttribute(oRoot, "SessionID", SessionID)
            XMLUtil.SaveAttribute(oRoot, "SystemStatus", SystemStatus.ToString)

            Return oRoot.OuterXml
        End Function

    End Class

End Namespace
