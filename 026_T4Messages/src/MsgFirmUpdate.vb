' Carries a periodic summary for one firm: the sending server, a timestamp, an account count and
' money totals. It converts these to and from a fixed-order binary payload and an XML element.
' Fields added in later layout versions sit at the end of the payload, so the parser reads each of
' them only when the received version is high enough and otherwise sets it to 0.
Imports System.IO
Imports System.Text
Imports System.Xml

'-----------------------------------------------------------------------------------------------------------------------
Public Class MsgFirmUpdate
  Inherits Message

#Region "Member Variables"

  ''' <summary>
  ''' Raise this and append any new field at the end of BuildMessageBytes, reading it in
  ''' ParseMessageBytes only under a matching MessageVersion check.
  ''' </summary>
  Private Const mciMessageVersion As Short = 4

  ' 1 = initial
  ' 2 = premium 
  ' 3 = overnight UPL
  ' 4 = FeesAndCommissions

  Public FirmID As String 'Short String
  Public Server As String 'Short String
  ''' <summary>
  ''' Stored on the wire as DateTime.Ticks and rebuilt with New Date(ticks); the Kind is not
  ''' written, so it is not carried across.
  ''' </summary>
  Public Time As Date
  Public Accounts As Integer
  Public TotalBalance As Double
  Public UPL As Double
  Public RPL As Double
  Public Margin As Double
  Public Premium As Double
  Public OvernightUPL As Double
  Public FeesAndCommissions As Double

#End Region

#Region " Infrastructure "

  Public Sub New()
    MyBase.New(MessageType.FirmUpdate, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.FirmUpdate, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Only the strings are reset; Time, Accounts and the Double totals keep their type defaults.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    FirmID = ""
    Server = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loStream As New MemoryStream()
    Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)

    WriteShortString(loWriter, Me.FirmID)
    WriteShortString(loWriter, Me.Server)
    loWriter.Write(Me.Time.Ticks)
    loWriter.Write(Me.Accounts)
    loWriter.Write(Me.TotalBalance)
    ' RPL is written before UPL, the opposite of the declaration order; ParseMessageBytes reads
    ' them in this same order.
    loWriter.Write(Me.RPL)
    loWriter.Write(Me.UPL)
    loWriter.Write(Me.Margin)
    loWriter.Write(Me.Premium)
    ' The final three doubles are the fields added in versions 2, 3 and 4, in that order.
    loWriter.Write(Me.OvernightUPL)
    loWriter.Write(Me.FeesAndCommissions)

    Return loStream.ToArray()

  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, Encoding.UTF8)

    Me.FirmID = ReadShortString(loReader)
    Me.Server = ReadShortString(loReader)
    ' Reading ticks outside the range Date accepts throws from the Date constructor.
    Me.Time = New Date(loReader.ReadInt64)
    Me.Accounts = loReader.ReadInt32
    Me.TotalBalance = loReader.ReadDouble
    Me.RPL = loReader.ReadDouble
    Me.UPL = loReader.ReadDouble
    Me.Margin = loReader.ReadDouble
    ' Older payloads end before these fields; for example a version-2 sender supplies Premium,
    ' while OvernightUPL and FeesAndCommissions become 0.
    If MessageVersion > 1 Then Me.Premium = loReader.ReadDouble Else Me.Premium = 0
    If MessageVersion > 2 Then Me.OvernightUPL = loReader.ReadDouble Else Me.OvernightUPL = 0
    If MessageVersion > 3 Then Me.FeesAndCommissions = loReader.ReadDouble Else Me.FeesAndCommissions = 0

  End Sub

  Protected Overrides Function BuildMessageXML() As String

    Dim loDoc As New XmlDocument
    Dim loNode As XmlNode : loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    loDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "FirmID", Me.FirmID)
    XMLUtil.SaveAttribute(loNode, "Server", Me.Server)
    ' These ToString calls take no format or culture argument, so the text follows the current
    ' culture's formatting.
    XMLUtil.SaveAttribute(loNode, "Time", Me.Time.ToString)
    XMLUtil.SaveAttribute(loNode, "Accounts", Me.Accounts.ToString)
    XMLUtil.SaveAttribute(loNode, "TotalBalance", Me.TotalBalance.ToString)
    XMLUtil.SaveAttribute(loNode, "RPL", Me.RPL.ToString)
    XMLUtil.SaveAttribute(loNode, "UPL", Me.UPL.ToString)
    XMLUtil.SaveAttribute(loNode, "Margin", Me.Margin.ToString)
    XMLUtil.SaveAttribute(loNode, "Premium", Me.Premium.ToString)
    XMLUtil.SaveAttribute(loNode, "OvernightUPL", Me.OvernightUPL.ToString)
    XMLUtil.SaveAttribute(loNode, "FeesAndCommissions", Me.FeesAndCommissions.ToString)

    Return loNode.OuterXml

  End Function

#End Region

End Class
