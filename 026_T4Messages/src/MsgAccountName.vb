' Pairs an account ID with a display name and converts them to and from a two-string binary layout
' and XML attributes.
Option Explicit On 

Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Bank name info
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgAccountName

	Inherits Message

	Private Const mciMessageVersion As Short = 1
	Public AccountID As String
	Public Name As String

	Public Sub New()
		MyBase.New(MessageType.AccountName, MessageCategory.Account, mciMessageVersion)
	End Sub					' New

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.AccountName, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub					' New

	Protected Overrides Sub InitMessageData()

		AccountID = ""
		Name = ""

	End Sub					' InitMessageData

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)


		' Two length-prefixed UTF-8 strings, AccountID then Name, which ParseMessageBytes reads in
		' the same order.
		oWriter.Write(Message.IfNull(AccountID, ""))

		oWriter.Write(Message.IfNull(Name, ""))

		Return oStream.ToArray

	End Function					' BuildMessageBytes

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)
		' Only the ID is upper-cased on read; the name keeps its case.
		AccountID = UCase(oReader.ReadString)

		Name = oReader.ReadString

	End Sub					' ParseMessageBytes

	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As New XmlDocument
		Dim oRootNode As XmlNode

		oRootNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

		oDoc.AppendChild(oRootNode)

		XMLUtil.SaveAttribute(oRootNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(oRootNode, "Name", Name)

		Return oRootNode.OuterXml

	End Function					' BuildMessageXML

End Class					' MsgAccountName
