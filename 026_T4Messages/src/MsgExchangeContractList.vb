' Holds a set of exchange contracts for one exchange driver and prefix, and carries that set as a
' message. Each contract is keyed by an "ExchangeID|ContractID|Group" string. Callers change the
' set through Add, Remove and Clear, each of which raises the Changed flag, and look entries up by
' the three key parts. BuildMessageBytes writes the driver ID, the prefix, a count and then each
' contract's key and multicast group. ParseMessageBytes reads that layout back into a fresh table
' and rebuilds each Contract by splitting its key.
Option Explicit On
Option Strict On
Imports System.IO

Public Class MsgExchangeContractList
  Inherits Message
  ''' <summary>
  ''' Payloads at version 2 or later carry a multicast group after each key; version 1 payloads
  ''' carry keys only.
  ''' </summary>
  Private Const mciMessageVersion As Int16 = 2
  Public ExchangeDriverID As String
  Public ExchangePrefix As String
  ''' <summary>
  ''' Set to True by Add, Remove and Clear, even when Remove is given a key that is absent.
  ''' </summary>
  Public Changed As Boolean = False
  ''' <summary>
  ''' Maps each composite key to its Contract; InitMessageData and every parse replace it with a new
  ''' table.
  ''' </summary>
  Private moHash As Hashtable

  Public Sub New()
    MyBase.New(MessageType.ExchangeContractList, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
    MyBase.New(MessageType.ExchangeContractList, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True)
  End Sub

  Public Class Contract
    Public ReadOnly ExchangeID As String
    Public ReadOnly ContractID As String
    Public ReadOnly [Group] As String
    Public ReadOnly MulticastGroup As String

    ''' <summary>
    ''' Rebuilds a contract from a stored key by splitting on "|": "CME|ES|A" gives ExchangeID
    ''' "CME", ContractID "ES" and Group "A". Parts missing from a shorter string stay Nothing, and
    ''' parts past the third are dropped.
    ''' </summary>
    Friend Sub New(ByVal psExchangeContract As String, ByVal psMulticastGroup As String)
      Dim masParts() As String = psExchangeContract.Split("|"c)
      If masParts.Length > 0 Then ExchangeID = masParts(0)
      If masParts.Length > 1 Then ContractID = masParts(1)
      If masParts.Length > 2 Then [Group] = masParts(2)
      MulticastGroup = psMulticastGroup
    End Sub

    Public Sub New(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psGroup As String, ByVal psMulticastGroup As String)
      ExchangeID = psExchangeID
      ContractID = psContractID
      [Group] = psGroup
      MulticastGroup = psMulticastGroup
    End Sub

    Friend Function Key() As String
      Return Key(ExchangeID, ContractID, [Group])
    End Function

    ''' <summary>
    ''' String.Format renders Nothing as empty, so Key(Nothing, "ES", "A") gives "|ES|A".
    ''' </summary>
    Friend Shared Function Key(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psGroup As String) As String
      Return String.Format("{0}|{1}|{2}", psExchangeID, psContractID, psGroup)
    End Function
  End Class

  ''' <summary>
  ''' Hashtable.Add throws ArgumentException when the same three parts are already present, and
  ''' Changed is then left as it was.
  ''' </summary>
  Public Sub Add(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psGroup As String, ByVal psMulticastGroup As String)
    Dim msKey As String = Contract.Key(psExchangeID, psContractID, psGroup)
    moHash.Add(msKey, New Contract(psExchangeID, psContractID, psGroup, psMulticastGroup))
    Changed = True
  End Sub

  ''' <summary>
  ''' Returns Nothing when no contract has that key, because the Hashtable indexer yields Nothing
  ''' for a missing key.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psGroup As String) As Contract
    Get
      Dim msKey As String = Contract.Key(psExchangeID, psContractID, psGroup)
      Return DirectCast(moHash.Item(msKey), Contract)
    End Get
  End Property

  Public Function Contains(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psGroup As String) As Boolean
    Dim msKey As String = Contract.Key(psExchangeID, psContractID, psGroup)
    Return moHash.Contains(msKey)
  End Function

  ''' <summary>
  ''' Matches keys against "ExchangeID|ContractID|*" with the Like operator, so ("CME","ES") finds
  ''' "CME|ES|A" whatever the group. It returns the first match in the table's unordered
  ''' enumeration, or an empty string when none matches. Wildcard characters inside the given IDs
  ''' are read as pattern characters too.
  ''' </summary>
  Public Function FindKey(ByVal psExchangeID As String, ByVal psContractID As String) As String
    Dim lsKey As String
    Dim lsSearch As String = Contract.Key(psExchangeID, psContractID, "*")
    For Each lsKey In moHash.Keys
      If lsKey Like lsSearch Then Return lsKey
    Next
    Return ""
  End Function

  Public ReadOnly Property Count() As Integer
    Get
      Return moHash.Count
    End Get
  End Property

  ''' <summary>
  ''' Yields Contract objects, not keys, in Hashtable order, which is unspecified.
  ''' </summary>
  Public Function GetEnumerator() As System.Collections.IEnumerator
    Return moHash.Values.GetEnumerator()
  End Function

  Public Sub Remove(ByVal psExchangeID As String, ByVal psContractID As String, ByVal psGroup As String)
    Dim msKey As String = Contract.Key(psExchangeID, psContractID, psGroup)
    moHash.Remove(msKey)
    Changed = True
  End Sub

  Public Sub Clear()
    moHash.Clear()
    Changed = True
  End Sub

  Protected Overrides Sub InitMessageData()
    ExchangeDriverID = ""
    ExchangePrefix = ""
    moHash = New Hashtable
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loStream, System.Text.Encoding.UTF8)

    ' Always writes the version 2 layout: two length-prefixed UTF-8 strings and an Int32 count,
    ' then a key and a multicast group per contract, with Nothing written as empty.
    loWriter.Write(IfNull(ExchangeDriverID, ""))
    loWriter.Write(IfNull(ExchangePrefix, ""))
    loWriter.Write(moHash.Count)
    For Each loContractInfo As Contract In moHash.Values
      loWriter.Write(IfNull(loContractInfo.Key, ""))
      loWriter.Write(IfNull(loContractInfo.MulticastGroup, ""))
    Next

    Return loStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, System.Text.Encoding.UTF8)

    ' The driver ID is upper-cased when read, though BuildMessageBytes writes it as given.
    ExchangeDriverID = UCase(loReader.ReadString)
    ExchangePrefix = loReader.ReadString

    moHash = New Hashtable
    Dim liCount As Integer = loReader.ReadInt32
    Dim lsKey As String
    Dim lsMulticastGroup As String = ""
    For liLoop As Integer = 0 To liCount - 1
      lsKey = loReader.ReadString
      ' Version 1 payloads have no group field, so lsMulticastGroup stays "" for every contract
      ' read from them.
      If MessageVersion > 1 Then lsMulticastGroup = loReader.ReadString
      ' A key repeated in the payload makes Hashtable.Add throw, which ends the parse.
      moHash.Add(lsKey, New Contract(lsKey, lsMulticastGroup))
    Next
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")

    loXMLDoc.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "ExchangePrefix", ExchangePrefix)
    ' The root carries ExchangePrefix and Count. Each Contract child element holds the split key
    ' parts and the multicast group.
    XMLUtil.SaveAttribute(loRoot, "Count", moHash.Count.ToString)

    For Each loContract As Contract In moHash.Values
      Dim loChild As Xml.XmlNode

      loChild = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, "Contract", "")
      loRoot.AppendChild(loChild)

      XMLUtil.SaveAttribute(loChild, "ExchangeID", loContract.ExchangeID)
      XMLUtil.SaveAttribute(loChild, "ContractID", loContract.ContractID)
      XMLUtil.SaveAttribute(loChild, "Group", loContract.Group)
      XMLUtil.SaveAttribute(loChild, "MulticastGroup", loContract.MulticastGroup)
    Next

    Return loRoot.OuterXml
  End Function
End Class
