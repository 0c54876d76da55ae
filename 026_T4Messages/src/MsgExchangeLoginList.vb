' Carries the set of executing login IDs for one exchange driver and prefix, together with a
' Success flag. The logins live in a Hashtable whose key and value are both the login string, so
' Add, Remove, Contains and the indexer all work by login ID. The binary form is the driver ID,
' the prefix, a one-byte Boolean, an Int32 count and one length-prefixed UTF-8 string per login.
' ParseMessageBytes reads that layout back into a fresh table. The XML form writes the header
' fields plus one Item element per login.
Option Explicit On
Option Strict On
Imports System.IO

Public Class MsgExchangeLoginList
  Inherits Message
  Private Const mciMessageVersion As Int16 = 1
  Public ExchangeDriverID As String
  Public ExchangePrefix As String
  Public Success As Boolean
  Private moHash As Hashtable

  Public Sub New()
    MyBase.New(MessageType.ExchangeLoginList, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.ExchangeLoginList, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Public Sub Add(ByVal psExecutingLoginID As String)
    ' Hashtable.Add throws ArgumentException for a login already present, and it also throws for
    ' Nothing, since Hashtable keys cannot be Nothing.
    moHash.Add(psExecutingLoginID, psExecutingLoginID)
  End Sub

  ''' <summary>
  ''' Returns the stored login string, or Nothing when the ID is absent.
  ''' </summary>
  Default Public ReadOnly Property Login(ByVal psExecutingLoginID As String) As String
    Get
      Return CStr(moHash.Item(psExecutingLoginID))
    End Get
  End Property

  Public Function Contains(ByVal psExecutingLoginID As String) As Boolean
    Return moHash.Contains(psExecutingLoginID)
  End Function

  Public ReadOnly Property Count() As Integer
    Get
      Return moHash.Count
    End Get
  End Property

  Public Function GetEnumerator() As System.Collections.IEnumerator
    ' Yields login strings in the table's unspecified order.
    Return moHash.Values.GetEnumerator()
  End Function

  Public Sub Remove(ByVal psExecutingLoginID As String)
    ' Removing an absent ID leaves the table unchanged and does not throw.
    moHash.Remove(psExecutingLoginID)
  End Sub

  Public Sub Clear()
    moHash.Clear()
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeDriverID = ""
    ExchangePrefix = ""
    Success = False
    moHash = New Hashtable
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)

    loWriter.Write(IfNull(ExchangeDriverID, ""))
    loWriter.Write(IfNull(ExchangePrefix, ""))
    loWriter.Write(Success)
    loWriter.Write(moHash.Count)
    ' Logins are written in enumeration order, so two equal sets can produce payloads whose login
    ' order differs.
    For Each lsLogin As String In moHash.Values
      loWriter.Write(IfNull(lsLogin, ""))
    Next

    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, System.Text.Encoding.UTF8)

    ' Only the driver ID is upper-cased on read; the prefix and the logins keep their case.
    ExchangeDriverID = UCase(loReader.ReadString)
    ExchangePrefix = loReader.ReadString
    Success = loReader.ReadBoolean

    moHash = New Hashtable
    Dim liCount As Integer = loReader.ReadInt32
    Dim lsLogin As String
    For liLoop As Integer = 0 To liCount - 1
      lsLogin = loReader.ReadString
      ' A login repeated in the payload makes Add throw, which ends the parse.
      moHash.Add(lsLogin, lsLogin)
    Next
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

    loXMLDoc.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "ExchangeDriverID", ExchangeDriverID)
    XMLUtil.SaveAttribute(loRoot, "ExchangePrefix", ExchangePrefix)
    XMLUtil.SaveAttribute(loRoot, "Success", Success.ToString)
    XMLUtil.SaveAttribute(loRoot, "Count", moHash.Count.ToString)

    For Each lsLogin As String In moHash.Values
      Dim loChild As Xml.XmlNode

      loChild = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, "Item", "")
      loRoot.AppendChild(loChild)

      XMLUtil.SaveAttribute(loChild, "ExecutingLoginID", lsLogin)
    Next

    Return loRoot.OuterXml
  End Function
End Class
