Imports System.Text
Imports System.Xml

''' <summary>
''' Message indicating a report has been run.
''' </summary>
Public Class MsgWTReportReady
   Inherits WTMessage

   Private Const mciMessageVersion As Short = 2

   ''' <summary>
   ''' Constructor.
   ''' </summary>
   Public Sub New()

      MyBase.New(MessageType.WTReportReady, mciMessageVersion)

   End Sub 'New


   ''' <summary>
   ''' Constuctor.
   ''' </summary>
   ''' <param name="pbData">Message data - from socket.</param>
   ''' <remarks>Creates message and calls virtual method ParseMessageBytes()
   ''' to parse the message.</remarks>
   Public Sub New(ByVal piMessageVersion As Short,
                  ByVal pbData As Byte())
      MyBase.New(MessageType.WTReportReady, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' Carries no fields, so the body is only the CRLF terminator: 2 characters, 4 bytes in
   ''' UTF-16.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As Byte()
      Dim stbMsg As New System.Text.StringBuilder

      stbMsg.Append(WTMessage.m_sTerminator)

      Return System.Text.Encoding.Unicode.GetBytes(stbMsg.ToString)
   End Function

   ''' <summary>
   ''' Produces an empty element with no attributes, so the element name is the only content.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
      Dim xmlDocument As New XmlDocument
      Dim xmlNode As XmlNode

      xmlNode = xmlDocument.CreateNode(XmlNodeType.Element, MyBase.MessageType.ToString, "")
      xmlDocument.AppendChild(xmlNode)

      Return xmlNode.OuterXml
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Throw New Exception("Not implemented")
   End Sub

End Class 'MsgWTReportReady
