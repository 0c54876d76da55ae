' Holds a set of account IDs plus Complete and Loaded flags, and converts them to and from bytes
' and XML. Add, Contains, Count and GetEnumerator work on moHash, which InitMessageData or
' ParseMessageBytes creates. The byte layout is the two flags, an Int32 count, then that many
' length-prefixed strings.
Option Explicit On 

Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Xml

''' <summary>
''' Complete list of all loaded bank IDs
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgAccountLoadedList

	Inherits Message

	Private Const mciMessageVersion As Short = 1
	''' <summary>
	''' Each ID is both key and value; lookups are exact and case-sensitive, and IDs here are not
	''' upper-cased on parse.
	''' </summary>
	Private moHash As Hashtable
	Public Complete As Boolean
	Public Loaded As Boolean

	Public Sub New()
		MyBase.New(MessageType.AccountLoadedList, MessageCategory.Account, mciMessageVersion)
	End Sub					' New

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.AccountLoadedList, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub					' New

	''' <summary>
	''' A repeated ID is ignored, so Count stays at the number of distinct IDs; a Nothing ID makes
	''' the Hashtable throw.
	''' </summary>
	Public Sub Add(ByVal psAccountID As String)

		If Not moHash.Contains(psAccountID) Then
			moHash.Add(psAccountID, psAccountID)
		End If

	End Sub					' Add

	Public Function Contains(ByVal psAccountID As String) As Boolean

		Return moHash.Contains(psAccountID)

	End Function					' Contains

	Public ReadOnly Property Count As Integer

		Get
			Return moHash.Count
		End Get
	End Property					' Count

	''' <summary>
	''' Enumerates the stored IDs in Hashtable order, which need not match the order of Add calls.
	''' </summary>
	Public Function GetEnumerator() As IEnumerator

		Dim oEnum As IEnumerator

		oEnum = moHash.Values.GetEnumerator

		Return oEnum

	End Function					' GetEnumerator

	Protected Overrides Sub InitMessageData()

		Complete = False
		Loaded = True
		moHash = New Hashtable

	End Sub					' InitMessageData

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)


		oWriter.Write(Complete)

		oWriter.Write(Loaded)

		' The count prefix is what ParseMessageBytes uses to know how many strings follow; an
		' empty set writes 0 and no strings.
		oWriter.Write(moHash.Count)
		For Each sString As String In moHash.Values
			oWriter.Write(Message.IfNull(sString, ""))
		Next

		Return oStream.ToArray

	End Function					' BuildMessageBytes

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)
		moHash = New Hashtable

		Complete = oReader.ReadBoolean
		Loaded = oReader.ReadBoolean
		' The ReadInt32 limit is evaluated once, before any string is read; a count of 0 gives the
		' range 0 to -1 and no iterations.
		For iIndex As Integer = 0 To oReader.ReadInt32 - 1
			Dim sString As String = oReader.ReadString()
			' Unlike the public Add, Hashtable.Add throws if the bytes contain the same ID twice.
			moHash.Add(sString, sString)
		Next

	End Sub					' ParseMessageBytes

	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As New XmlDocument
		Dim oRootNode As XmlNode

		oRootNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")

		oDoc.AppendChild(oRootNode)

		XMLUtil.SaveAttribute(oRootNode, "Complete", Complete.ToString)
		XMLUtil.SaveAttribute(oRootNode, "Loaded", Loaded.ToString)
		' Count is written as an attribute alongside one Account child per ID.
		XMLUtil.SaveAttribute(oRootNode, "Count", moHash.Count.ToString)
		For Each sString As String In moHash.Values
			Dim oNode = oDoc.CreateNode(XmlNodeType.Element, "Account", "")

			oRootNode.AppendChild(oNode)

			XMLUtil.SaveAttribute(oNode, "AccountID", sString)

		Next
		Return oRootNode.OuterXml

	End Function					' BuildMessageXML

End Class					' MsgAccountLoadedList
