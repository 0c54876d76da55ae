' Describes one executing group: its ID, exchange prefix, firm, description, and Enabled, Deleted
' and Import flags. It converts the group to and from a fixed-order binary payload and an XML
' element. The strings, Enabled and Deleted use BinaryWriter's own length-prefixed and single-byte
' forms. Import goes through the Message helper and is read only from version-2 payloads.
Option Strict On
Option Explicit On

''' <summary>
''' This message holds information about a single ExecutingGroup
''' </summary>
Public Class MsgAccountExecutingGroup
   Inherits Message

   ' 1 initial version
   ' 2 Added Import flag
   Private Const mciMessageVersion As Short = 2

   Public ExecutingGroupID As String
   Public ExchangePrefix As String
   Public FirmID As String
   Public Description As String
   Public Enabled As Boolean ' (was UserType) Changed in version 1.
   Public Deleted As Boolean
   Public Import As Boolean

   Public Sub New()
      MyBase.New(MessageType.AccountExecutingGroup, MessageCategory.Account, mciMessageVersion)
   End Sub

   Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
      MyBase.New(MessageType.AccountExecutingGroup, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' Enabled and Import are not reset here, so they keep their current values, which are False on
   ''' a fresh instance.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
      ExecutingGroupID = ""
      ExchangePrefix = ""
      FirmID = ""
      Description = ""
      Deleted = False
   End Sub

   Protected Overrides Function BuildMessageBytes() As [Byte]()
      Dim oBuffer As New IO.MemoryStream
      Dim oWriter As New IO.BinaryWriter(oBuffer, System.Text.Encoding.UTF8)

      oWriter.Write(Message.IfNull(ExecutingGroupID, ""))

      oWriter.Write(Message.IfNull(ExchangePrefix, ""))
      oWriter.Write(Message.IfNull(FirmID, ""))
      oWriter.Write(Message.IfNull(Description, ""))

      oWriter.Write(Enabled)
      oWriter.Write(Deleted)

      Message.WriteBoolean(oWriter, Import)


      Return oBuffer.ToArray
   End Function

   Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
      Dim oBuffer As New IO.MemoryStream(pbData)
      Dim oReader As New IO.BinaryReader(oBuffer, System.Text.Encoding.UTF8)

      ' ExecutingGroupID and FirmID are uppercased on arrival, so "grp1" comes back as "GRP1".
      ' ExchangePrefix and Description keep their case.
      ExecutingGroupID = UCase(oReader.ReadString())
      ExchangePrefix = oReader.ReadString()
      FirmID = UCase(oReader.ReadString())
      Description = oReader.ReadString()
      Enabled = oReader.ReadBoolean()
      Deleted = oReader.ReadBoolean()

      ' Version-1 payloads end after Deleted, so Import falls back to False.
      If MessageVersion > 1 Then
         Import = Message.ReadBoolean(oReader)
      Else
         Import = False
      End If

   End Sub

   ''' <summary>
   ''' The XML lists Import before Deleted, unlike the binary layout; only the binary order has to
   ''' match ParseMessageBytes.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
      Dim oStartDoc As New Xml.XmlDocument
      Dim oNode As Xml.XmlNode

      oNode = oStartDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
      oStartDoc.AppendChild(oNode)
      XMLUtil.SaveAttribute(oNode, "ExecutingGroupID", ExecutingGroupID)
      XMLUtil.SaveAttribute(oNode, "ExchangePrefix", ExchangePrefix)
      XMLUtil.SaveAttribute(oNode, "FirmID", FirmID)
      XMLUtil.SaveAttribute(oNode, "Description", Description)
      XMLUtil.SaveAttribute(oNode, "Enabled", Enabled)
      XMLUtil.SaveAttribute(oNode, "Import", Import)
      XMLUtil.SaveAttribute(oNode, "Deleted", Deleted)

      Return oNode.OuterXml
   End Function

End Class
