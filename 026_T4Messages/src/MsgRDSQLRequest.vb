' Defines wire messages that each write their fields to bytes in BuildMessageBytes, restore them
' in ParseMessageBytes and render a readable XML view in BuildMessageXML, all as overrides of
' Message. MsgRDSQLRequest carries a request ID, an execute type, a thread group and an ordered
' list of RDCommand objects, each with its own typed RDParameter list, written depth-first into
' one stream. MsgRDSQLXMLResult returns XML text for a request, compressed with ZipUtil and
' preceded by both the original and the compressed length. The MsgRTDAccount classes share an ID
' and a number held by MsgRTDAccountBase and assigned only through SetIDandNumber. In each
' concrete class the parse method must read fields in the same order and format the build method
' wrote them, and the first string read, the request or account ID, is upper-cased.
Imports System.Text

''' <summary>
''' A batch of commands sent as one request; commands keep insertion order, which is also their
''' order in the bytes and in the XML view.
''' </summary>
Public Class MsgRDSQLRequest
	Inherits Message
	''' <summary>
	''' Passed to Message as the newest version this class writes; the byte-array constructor also
	''' passes the version the data was written with.
	''' </summary>
	Private Const mciMessageVersion As Short = 1

   Public RequestID As String
   ''' <summary>
   ''' Filled only by the two Add overloads and by ParseMessageBytes, so every element is an
   ''' RDCommand and Item can return it directly.
   ''' </summary>
   Private moCol As ArrayList
   Public ExecuteType As RDExecuteType
   Public ThreadGroup As String

   Public Sub New()
     MyBase.New(MessageType.RDSQLRequest, MessageCategory.Misc, mciMessageVersion)
   End Sub

   ''' <summary>
   ''' Rebuilds a request from received bytes; piMessageVersion is the sender's version and
   ''' mciMessageVersion the newest one known here, both handed to Message.
   ''' </summary>
   Public Sub New(piMessageVersion As Short, pbData() As Byte)
     MyBase.New(MessageType.RDSQLRequest, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' Resets to defaults: empty strings, no commands and ReturnDataSets as the execute type.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
     RequestID = ""
     moCol = New ArrayList()
     ExecuteType = RDExecuteType.ReturnDataSets
     ThreadGroup = ""

   End Sub

   ''' <summary>
   ''' Appends a command built elsewhere with no check for duplicates, so the same object added
   ''' twice is written twice; a Nothing entry would throw when BuildMessageBytes calls into it.
   ''' </summary>
   Public Sub Add(poCommand As RDCommand)
     moCol.Add(poCommand)
   End Sub

   ''' <summary>
   ''' Creates a command bound to this message, appends it and returns it so the caller can add
   ''' parameters through RDCommand.Add.
   ''' </summary>
   Public Function Add(psCommand As String, Optional penCommandType As RDCommandType = RDCommandType.Text, Optional psTag As String = "") As RDCommand
     Dim loCommand As RDCommand
     loCommand = New RDCommand(Me, psCommand, penCommandType)
     moCol.Add(loCommand)
     Return loCommand
   End Function

   ''' <summary>
   ''' Zero-based; an index outside 0 to Count - 1 throws from the ArrayList.
   ''' </summary>
   Default Public ReadOnly Property Item(index As Integer) As RDCommand
     Get
       Return moCol(index)
     End Get
   End Property

   Public ReadOnly Property Count() As Integer
     Get
       Return moCol.Count
     End Get
   End Property

   ''' <summary>
   ''' Lets For Each walk the commands in order; the enumerator comes from the ArrayList, so
   ''' changing the list while iterating makes it throw.
   ''' </summary>
   Public Function GetEnumerator() As System.Collections.IEnumerator
     Dim loEnum As System.Collections.IEnumerator
     loEnum = moCol.GetEnumerator()
     Return loEnum
   End Function

   ''' <summary>
   ''' Layout: RequestID string, ExecuteType as Int32, ThreadGroup string, command count as Int32,
   ''' then each command's block. BinaryWriter writes each string as a 7-bit-encoded byte length
   ''' followed by its UTF-8 bytes.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As Byte()
     Dim loMemory As New IO.MemoryStream
     Dim loWriter As New IO.BinaryWriter(loMemory, Encoding.UTF8)

     loWriter.Write(IfNull(Me.RequestID, ""))
     loWriter.Write(CInt(Me.ExecuteType))
     loWriter.Write(IfNull(Me.ThreadGroup, ""))

     ' The count comes before the commands so the reader knows how many blocks follow.
     loWriter.Write(moCol.Count)
     For lvIndex As Integer = 0 To moCol.Count - 1
       ' Each command writes into the same writer, so its bytes follow the previous command's
       ' directly.
       Me(lvIndex).BuildMessageBytes(loWriter)
     Next

     ' ToArray copies the whole stream whatever its current position.
     Return (loMemory.ToArray)
   End Function

   ''' <summary>
   ''' Mirror of BuildMessageBytes; fields must be read in exactly the order they were written.
   ''' </summary>
   Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
     Dim loMemory As New IO.MemoryStream(pbData)
     Dim loReader As New IO.BinaryReader(loMemory, Encoding.UTF8)

     ' Starts from an empty list so the parsed commands replace any that were already held rather
     ' than joining them.
     moCol = New ArrayList

     ' Upper-cased on read, so a sender's "req7a" arrives as "REQ7A".
     Me.RequestID = UCase(loReader.ReadString)
     Me.ExecuteType = CType(loReader.ReadInt32, RDExecuteType)
     Me.ThreadGroup = loReader.ReadString
     ' VB evaluates a For limit once, so ReadInt32 consumes the count a single time before the
     ' first command; a count of 0 runs no iterations.
     For lvIndex As Integer = 0 To loReader.ReadInt32 - 1
       ' The one-argument constructor leaves Command empty and CommandType as Text until
       ' ParseMessageBytes fills them from the stream.
       Dim loCommand As New RDCommand(Me)
       loCommand.ParseMessageBytes(loReader)
       moCol.Add(loCommand)
     Next
   End Sub

   ''' <summary>
   ''' One element named after the message type, with the request fields as attributes and one
   ''' RDCommand child per command; nothing in this class reads this XML back.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
     Dim loDoc As New Xml.XmlDocument
     Dim loNode As Xml.XmlNode
     loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
     loDoc.AppendChild(loNode)

     XMLUtil.SaveAttribute(loNode, "RequestID", Me.RequestID)
     XMLUtil.SaveAttribute(loNode, "ExecuteType", Me.ExecuteType.ToString)
     XMLUtil.SaveAttribute(loNode, "ThreadGroup", Me.ThreadGroup)
     ' Count is for display; the children carry the actual commands.
     XMLUtil.SaveAttribute(loNode, "Count", moCol.Count.ToString)

     For lvIndex As Integer = 0 To moCol.Count - 1
       Me(lvIndex).BuildMessageXML(loNode)
     Next

     Return XMLUtil.FormatXML(loNode.OuterXml)
   End Function

   ''' <summary>
   ''' One command text with its ordered parameter list. The constructors are Friend, so code
   ''' outside this assembly gets instances only through MsgRDSQLRequest.Add or by parsing.
   ''' </summary>
   Public Class RDCommand
     Public Command As String = ""
     Public CommandType As RDCommandType = RDCommandType.Text
     ''' <summary>
     ''' Holds RDParameter objects in the order added; that order is kept in the bytes and the XML
     ''' view.
     ''' </summary>
     Private moParams As ArrayList
     Private moMessage As Message

     Friend Sub New(poMessage As Message)
       moParams = New ArrayList
       moMessage = poMessage
     End Sub

     Friend Sub New(poMessage As Message, psCommand As String, penCommandType As RDCommandType)
       moParams = New ArrayList
       moMessage = poMessage
       Me.Command = psCommand
       Me.CommandType = penCommandType
     End Sub

     ''' <summary>
     ''' Appends a parameter; Length is stored as given, and the binary form uses its sign to flag a
     ''' Nothing value.
     ''' </summary>
     Public Sub Add(psName As String, penDataType As RDDataType, piLength As Integer, poValue As Object)
       moParams.Add(New RDParameter(psName, penDataType, piLength, poValue))
     End Sub

     Default Public ReadOnly Property Item(index As Integer) As RDParameter
       Get
         Return moParams(index)
       End Get
     End Property

     Public ReadOnly Property Count() As Integer
       Get
         Return moParams.Count
       End Get
     End Property

     Public Function GetEnumerator() As System.Collections.IEnumerator
       Dim loEnum As System.Collections.IEnumerator
       loEnum = moParams.GetEnumerator()
       Return loEnum
     End Function

     ''' <summary>
     ''' Writes Command, CommandType as Int32 and the parameter count, then per parameter its name,
     ''' DataType as Int32, a length marker and, when the value is not Nothing, the value in a
     ''' type-specific width.
     ''' </summary>
     Friend Sub BuildMessageBytes(poWriter As IO.BinaryWriter)
       poWriter.Write(IfNull(Me.Command, ""))
       poWriter.Write(CInt(Me.CommandType))

       poWriter.Write(Me.moParams.Count)

       For lvCounter As Integer = 0 To moParams.Count - 1
         Dim loParam As RDParameter

         loParam = Me(lvCounter)
         poWriter.Write(IfNull(loParam.Name, ""))
         poWriter.Write(CInt(loParam.DataType))

         ' A Nothing value is flagged by a negative marker and no value bytes: Length 10 becomes
         ' -10, and a Length of 0 or less becomes -1, so the marker is always below zero.
         If loParam.Value Is Nothing Then
           If loParam.Length > 0 Then
             poWriter.Write(-loParam.Length)
           Else
             poWriter.Write(CInt(-1))
           End If
         Else
           ' A value is present, so the length goes out unchanged and the value follows it.
           poWriter.Write(loParam.Length)

           Select Case loParam.DataType
             Case RDDataType.Int64
               ' Convert.ToInt64 accepts any convertible numeric or numeric string value and
               ' writes 8 bytes.
               poWriter.Write(Convert.ToInt64(loParam.Value))

             Case RDDataType.DateTime
               ' Only the Ticks travel, as an Int64; the Date rebuilt from them has
               ' DateTimeKind.Unspecified.
               poWriter.Write(CDate(loParam.Value).Ticks)

             Case RDDataType.Decimal
               ' BinaryWriter writes a Decimal as 16 bytes.
               poWriter.Write(CDec(loParam.Value))

             Case RDDataType.Single
               ' CSng narrows to 4 bytes, so a Double value passed here keeps only single
               ' precision.
               poWriter.Write(CSng(loParam.Value))

             Case RDDataType.Int32
               poWriter.Write(Convert.ToInt32(loParam.Value))

             Case RDDataType.Double
               poWriter.Write(Convert.ToDouble(loParam.Value))

             Case RDDataType.String
               ' Written in the same length-prefixed UTF-8 form as the other strings.
               poWriter.Write(IfNull(CType(loParam.Value, String), ""))

             Case RDDataType.Guid
               ' The Guid goes as its text form, which the reader hands back to the Guid
               ' constructor.
               poWriter.Write((CType(loParam.Value, Guid)).ToString)

             ' Types not listed write no value bytes, and the reader's matching Case Else reads
             ' none, which keeps both sides aligned on the stream.
             Case Else
             'ignore this field.

           End Select
         End If
       Next
     End Sub

     ''' <summary>
     ''' Reads one command block in the order BuildMessageBytes wrote it and appends the parameters
     ''' to moParams.
     ''' </summary>
     Friend Sub ParseMessageBytes(poReader As IO.BinaryReader)
       Me.Command = poReader.ReadString
       ' The Int32 is assigned to the enum property through implicit conversion.
       Me.CommandType = poReader.ReadInt32

       Dim liCount As Integer = poReader.ReadInt32
       Dim lsName As String
       Dim lenDataType As RDDataType
       Dim liLength As Integer


       Dim loValue As Object = Nothing

       For lvCounter As Integer = 0 To liCount - 1
         lsName = poReader.ReadString
         lenDataType = poReader.ReadInt32
         liLength = poReader.ReadInt32

         ' Any negative marker means the value was Nothing and no value bytes follow.
         If liLength < 0 Then
           loValue = Nothing
         Else
           Select Case lenDataType
             Case RDDataType.Int64
               loValue = poReader.ReadInt64

             Case RDDataType.DateTime
               ' The Ticks written by BuildMessageBytes become a Date again.
               loValue = New Date(poReader.ReadInt64)

             Case RDDataType.Decimal
               loValue = poReader.ReadDecimal

             Case RDDataType.Single
               loValue = poReader.ReadSingle

             Case RDDataType.Int32
               loValue = poReader.ReadInt32

             Case RDDataType.Double
               loValue = poReader.ReadDouble

             Case RDDataType.String
               loValue = poReader.ReadString

             Case RDDataType.Guid
               loValue = New Guid((poReader.ReadString))

             Case Else
             'ignore this field.

           End Select
         End If
				' Restores the positive length: a marker of -10 gives back Length 10 with a
				' Nothing value.
				liLength = Math.Abs(liLength)

				moParams.Add(New RDParameter(lsName, lenDataType, liLength, loValue))
			Next
     End Sub

     ''' <summary>
     ''' Adds an RDCommand element under poNode with Command, CommandType and Count attributes and
     ''' one RDParameter child per parameter. Nodes are created from poNode.OwnerDocument because
     ''' XmlDocument refuses to append a node created by another document.
     ''' </summary>
     Friend Sub BuildMessageXML(poNode As Xml.XmlNode)
       Dim loNode As Xml.XmlNode
       Dim loParam As RDParameter

       loNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "RDCommand", "")
       poNode.AppendChild(loNode)

       XMLUtil.SaveAttribute(loNode, "Command", Me.Command)
       XMLUtil.SaveAttribute(loNode, "CommandType", Me.CommandType.ToString)

       XMLUtil.SaveAttribute(loNode, "Count", Me.moParams.Count.ToString)

       For lvCounter As Integer = 0 To moParams.Count - 1
         loParam = Me(lvCounter)

         Dim lsValue As String
         If loParam.Value Is Nothing Then
           ' Nothing shows as the text NULL, so in this view it cannot be told apart from a string
           ' value of "NULL".
           lsValue = "NULL"
         Else
           ' Other values use ToString, which for dates and numbers follows the current culture.
           lsValue = loParam.Value.ToString
         End If

         Dim loReadNode As Xml.XmlNode = loNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "RDParameter", "")
         loNode.AppendChild(loReadNode)
         XMLUtil.SaveAttribute(loReadNode, "Name", loParam.Name)
         XMLUtil.SaveAttribute(loReadNode, "DataType", loParam.DataType.ToString)
         XMLUtil.SaveAttribute(loReadNode, "Length", loParam.Length.ToString)
         XMLUtil.SaveAttribute(loReadNode, "Value", lsValue)
       Next
     End Sub

     ''' <summary>
     ''' Immutable parameter; its ReadOnly fields are set only by the Friend constructor.
     ''' </summary>
     Public Class RDParameter
       Public ReadOnly Name As String = ""
       Public ReadOnly DataType As RDDataType = RDDataType.String
       Public ReadOnly Length As Integer = 0
       Public ReadOnly Value As Object

       Friend Sub New(psName As String, penDataType As RDDataType, piLength As Integer, poValue As Object)
         Me.Name = psName
         Me.DataType = penDataType
         Me.Length = piLength
         Me.Value = poValue
       End Sub
     End Class

	End Class
End Class

 ''' <summary>
 ''' Carries XML text back for a request, keyed by RequestID and Index, with an error message and a
 ''' Complete flag that InitMessageData starts at True.
 ''' </summary>
 Public Class MsgRDSQLXMLResult
   Inherits Message
   Private Const mciMessageVersion As Short = 1

   Public RequestID As String
   Public Index As Integer
   Public ErrorMsg As String
   Public Complete As Boolean
   Public XML As String

   Public Sub New()
     MyBase.New(MessageType.RDSQLXMLResult, MessageCategory.Misc, mciMessageVersion)
   End Sub

   Public Sub New(piMessageVersion As Short, pbData() As Byte)
     MyBase.New(MessageType.RDSQLXMLResult, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   Protected Overrides Sub InitMessageData()
     RequestID = ""
     Index = 0
     ErrorMsg = ""
     Complete = True
     XML = ""

   End Sub

   ''' <summary>
   ''' Layout: RequestID, Index as Int32, ErrorMsg, Complete as one byte, then the uncompressed
   ''' length, the compressed length and the compressed bytes.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As Byte()
     Dim loMemory As New IO.MemoryStream
     Dim loWriter As New IO.BinaryWriter(loMemory, Encoding.UTF8)

     loWriter.Write(IfNull(Me.RequestID, ""))
     loWriter.Write(Me.Index)
     loWriter.Write(IfNull(Me.ErrorMsg, ""))
     loWriter.Write(Me.Complete)

		' Encoding.ASCII gives one byte per character, so a 500-character XML string yields 500
		' bytes and lyData.Length equals XML.Length.
		Dim lyData() As Byte = Encoding.ASCII.GetBytes(Me.XML)
		Dim lyCompressedData() As Byte = ZipUtil.CompressBytes(lyData, lyData.Length)
		' Both lengths are needed: the reader takes the compressed length to know how many bytes
		' to read and the original length to pass to ZipUtil.UncompressBytes.
		loWriter.Write(lyData.Length)
		loWriter.Write(lyCompressedData.Length)
		loWriter.Write(lyCompressedData)

		Return (loMemory.ToArray)
   End Function

   ''' <summary>
   ''' Reads the fields in the order BuildMessageBytes wrote them, ending with the two lengths and
   ''' the compressed block.
   ''' </summary>
   Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
     Dim loMemory As New IO.MemoryStream(pbData)
     Dim loReader As New IO.BinaryReader(loMemory, Encoding.UTF8)

     Me.RequestID = UCase(loReader.ReadString)
     Me.Index = loReader.ReadInt32
     Me.ErrorMsg = loReader.ReadString
     Me.Complete = loReader.ReadBoolean

		Dim liLen As Integer = loReader.ReadInt32
		Dim liCompLen As Integer = loReader.ReadInt32
		' ReadBytes returns fewer bytes than requested if the stream ends early rather than
		' throwing.
		Dim lyCompBuff() As Byte = loReader.ReadBytes(liCompLen)

		Dim lyBuffer() As Byte = ZipUtil.UncompressBytes(lyCompBuff, liLen, False)

		' Decodes the whole buffer UncompressBytes returned, with the same ASCII encoding used
		' when writing.
		Me.XML = Encoding.ASCII.GetString(lyBuffer, 0, lyBuffer.Length)

	End Sub

   ''' <summary>
   ''' The XML view shows only the length of the text, not the text itself.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
     Dim loDoc As New Xml.XmlDocument
     Dim loNode As Xml.XmlNode

     loNode = loDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
     loDoc.AppendChild(loNode)

     XMLUtil.SaveAttribute(loNode, "RequestID", Me.RequestID)
     XMLUtil.SaveAttribute(loNode, "Index", Me.Index.ToString)
     XMLUtil.SaveAttribute(loNode, "ErrorMsg", Me.ErrorMsg)
     XMLUtil.SaveAttribute(loNode, "Complete", Me.Complete.ToString)
     XMLUtil.SaveAttribute(loNode, "Length", Me.XML.Length.ToString)

     Return XMLUtil.FormatXML(loNode.OuterXml)

   End Function

 End Class

 ''' <summary>
 ''' Holds the account ID and number for the RTD account messages; both properties are read-only, so
 ''' subclasses assign them together through SetIDandNumber.
 ''' </summary>
 Public MustInherit Class MsgRTDAccountBase
   Inherits Message
   Private mstrAccountID As String
	Private mstrAccountNumber As String

	Public ReadOnly Property AccountID() As String
     Get
       Return mstrAccountID
     End Get
   End Property

   Public ReadOnly Property AccountNumber() As String
     Get
       Return mstrAccountNumber
     End Get
   End Property

   ''' <summary>
   ''' Overridable, so a subclass can intercept every assignment, including those made by
   ''' constructors, InitMessageData and ParseMessageBytes.
   ''' </summary>
   Public Overridable Sub SetIDandNumber(accountid As String, number As String)
     Me.mstrAccountID = accountid
		Me.mstrAccountNumber = number

   End Sub

   Protected Sub New(penType As MessageType, penCategory As MessageCategory, piMessageVersion As Short)
     MyBase.New(penType, penCategory, piMessageVersion)
   End Sub

   ''' <summary>
   ''' Passes everything to Message unchanged, with pbParse defaulting to True and pbKeepBinary to
   ''' False.
   ''' </summary>
   Protected Sub New(penType As MessageType, penCategory As MessageCategory, piReadMessageVersion As Short, piLatestMessageVersion As Short, pbData() As Byte, Optional pbParse As Boolean = True, Optional pbKeepBinary As Boolean = False)
     MyBase.New(penType, penCategory, piReadMessageVersion, piLatestMessageVersion, pbData, pbParse, pbKeepBinary)
   End Sub

 End Class

 ''' <summary>
 ''' Account description with a name, firm, four warning thresholds, a mode and a maximum position.
 ''' </summary>
 Public Class MsgRTDAccountDetails
   Inherits MsgRTDAccountBase
   Private Const mciMessageVersion As Short = 1
   Private msName As String
   Private msFirm As String
   Private miWarningThresholdMargin As Integer
   Private miWarningThresholdPL As Integer
   Private miWarningThresholdLL As Integer
   Private miWarningThresholdWorst As Integer
   Private meMode As AccountMode
   Private miMaxPosition As Integer

   Public ReadOnly Property Name() As String
     Get
       Return msName
     End Get
   End Property

   Public ReadOnly Property Firm() As String
     Get
       Return msFirm
     End Get
   End Property

   Public ReadOnly Property WarningThresholdLossLimit() As Integer
     Get
       Return miWarningThresholdLL
     End Get
   End Property

   Public ReadOnly Property WarningThresholdMargin() As Integer
     Get
       Return miWarningThresholdMargin
     End Get
   End Property

   Public ReadOnly Property WarningThresholdPL() As Integer
     Get
       Return miWarningThresholdPL
     End Get
   End Property

   Public ReadOnly Property WarningThresholdWorst() As Integer
     Get
       Return miWarningThresholdWorst
     End Get
   End Property

   Public ReadOnly Property Mode() As AccountMode
     Get
       Return meMode
     End Get
   End Property

   Public ReadOnly Property MaxPosition() As Integer
     Get
       Return miMaxPosition
     End Get
   End Property

   Public Sub New()
     MyBase.New(MessageType.RTDAccountDetails, MessageCategory.RTD, mciMessageVersion)
   End Sub

   Public Sub New(piMessageVersion As Short, pbData() As Byte)
     MyBase.New(MessageType.RTDAccountDetails, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   ''' <summary>
   ''' Fills every field directly; the ID and number go through SetIDandNumber because the base
   ''' keeps them private.
   ''' </summary>
   Public Sub New(accountid As String, name As String, number As String, firm As String, warningthresholdmargin As Integer, warningthresholdpl As Integer, warningthresholdll As Integer, warningthresholdworst As Integer, mode As AccountMode, maxposition As Integer)
     MyBase.New(MessageType.RTDAccountDetails, MessageCategory.RTD, mciMessageVersion)
     Me.SetIDandNumber(accountid, number)
     Me.msName = name
     Me.msFirm = firm
     Me.miWarningThresholdMargin = warningthresholdmargin
     Me.miWarningThresholdPL = warningthresholdpl
     Me.miWarningThresholdLL = warningthresholdll
     Me.miWarningThresholdWorst = warningthresholdworst
     Me.meMode = mode
     Me.miMaxPosition = maxposition
   End Sub

   ''' <summary>
   ''' Resets only the ID, number, name and firm; the Integer fields and mode keep their current
   ''' values, which are 0 on a new object.
   ''' </summary>
   Protected Overrides Sub InitMessageData()
     SetIDandNumber("", "")
     msName = ""
     msFirm = ""

   End Sub

   ''' <summary>
   ''' Strings go through WriteShortString and Integers through Write7BitInt, while
   ''' ParseMessageBytes reads strings with BinaryReader.ReadString and integers with Read7BitInt,
   ''' so each writer and reader pair must agree on format.
   ''' </summary>
   Protected Overrides Function BuildMessageBytes() As Byte()
     Dim loMemory As New IO.MemoryStream
     Dim loWriter As New IO.BinaryWriter(loMemory, Encoding.UTF8)

     WriteShortString(loWriter, Me.AccountID)
     WriteShortString(loWriter, Me.AccountNumber)
     WriteShortString(loWriter, Me.msName)
     WriteShortString(loWriter, Me.msFirm)

     Write7BitInt(loWriter, Me.miWarningThresholdMargin)
     Write7BitInt(loWriter, Me.miWarningThresholdPL)
     Write7BitInt(loWriter, Me.miWarningThresholdLL)
     Write7BitInt(loWriter, Me.miWarningThresholdWorst)

     ' Mode is cast to Integer and written with IntSize.Byte; ReadInt reads it with the same size
     ' before the cast back to AccountMode.
     WriteInt(loWriter, CInt(Me.Mode), IntSize.Byte)

     Write7BitInt(loWriter, Me.miMaxPosition)

     Return (loMemory.ToArray)
   End Function

   Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
     Dim loMemory As New IO.MemoryStream(pbData)
     Dim loReader As New IO.BinaryReader(loMemory, Encoding.UTF8)

     ' Arguments are evaluated left to right, so the ID is read before the number, matching the
     ' write order.
     SetIDandNumber(UCase(loReader.ReadString), loReader.ReadString)
     Me.msName = loReader.ReadString
     Me.msFirm = loReader.ReadString

     Me.miWarningThresholdMargin = Read7BitInt(loReader)
     Me.miWarningThresholdPL = Read7BitInt(loReader)
     Me.miWarningThresholdLL = Read7BitInt(loReader)
     Me.miWarningThresholdWorst = Read7BitInt(loReader)

     Me.meMode = CType(CInt(ReadInt(loReader, IntSize.Byte)), AccountMode)

     Me.miMaxPosition = Read7BitInt(loReader)
   End Sub

   ''' <summary>
   ''' Returns the raw OuterXml without the XMLUtil.FormatXML step the SQL messages use; the maximum
   ''' position appears as MaxAccountPosition.
   ''' </summary>
   Protected Overrides Function BuildMessageXML() As String
     Dim loDoc As New Xml.XmlDocument
     Dim loNode As Xml.XmlNode

     loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
     loDoc.AppendChild(loNode)

     XMLUtil.SaveAttribute(loNode, "AccountID", Me.AccountID)
     XMLUtil.SaveAttribute(loNode, "Number", Me.AccountNumber)
     XMLUtil.SaveAttribute(loNode, "Name", Me.msName)
     XMLUtil.SaveAttribute(loNode, "Firm", Me.Firm)
     XMLUtil.SaveAttribute(loNode, "WarningThresholdPL", Me.WarningThresholdPL.ToString)
     XMLUtil.SaveAttribute(loNode, "WarningThresholdLossLimit", Me.WarningThresholdLossLimit.ToString)
     XMLUtil.SaveAttribute(loNode, "WarningThresholdMargin", Me.WarningThresholdMargin.ToString)
     XMLUtil.SaveAttribute(loNode, "WarningThresholdWorst", Me.WarningThresholdWorst.ToString)
     XMLUtil.SaveAttribute(loNode, "Mode", Me.Mode.ToString)
     XMLUtil.SaveAttribute(loNode, "MaxAccountPosition", Me.miMaxPosition.ToString)

     Return loNode.OuterXml
   End Function
 End Class

 ''' <summary>
 ''' Carries only an account ID and number, in both the binary and the XML forms.
 ''' </summary>
 Public Class MsgRTDAccountDetailsRequest
   Inherits MsgRTDAccountBase
   Private Const mciMessageVersion As Short = 1

   Public Sub New()
     MyBase.New(MessageType.RTDAccountDetailsRequest, MessageCategory.RTD, mciMessageVersion)
   End Sub

   Public Sub New(piMessageVersion As Short, pbData() As Byte)
     MyBase.New(MessageType.RTDAccountDetailsRequest, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   Public Sub New(accountid As String, number As String)
     MyBase.New(MessageType.RTDAccountDetailsRequest, MessageCategory.RTD, mciMessageVersion)
     Me.SetIDandNumber(accountid, number)
   End Sub

   Protected Overrides Sub InitMessageData()
     SetIDandNumber("", "")

   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
     Dim loMemory As New IO.MemoryStream
     Dim loWriter As New IO.BinaryWriter(loMemory, Encoding.UTF8)

     WriteShortString(loWriter, Me.AccountID)
     WriteShortString(loWriter, Me.AccountNumber)

     Return (loMemory.ToArray)
   End Function

   Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
     Dim loMemory As New IO.MemoryStream(pbData)
     Dim loReader As New IO.BinaryReader(loMemory, Encoding.UTF8)

     ' Reads the ID, upper-cased, then the number, in the order they were written.
     SetIDandNumber(UCase(loReader.ReadString), loReader.ReadString)
   End Sub

   Protected Overrides Function BuildMessageXML() As String
     Dim loDoc As New Xml.XmlDocument
     Dim loNode As Xml.XmlNode

     loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
     loDoc.AppendChild(loNode)

     XMLUtil.SaveAttribute(loNode, "AccountID", Me.AccountID)
     XMLUtil.SaveAttribute(loNode, "Number", Me.AccountNumber)

     Return loNode.OuterXml
   End Function

 End Class

 ''' <summary>
 ''' Its binary and XML forms hold the account ID and number; Text is set only through the
 ''' three-argument constructor.
 ''' </summary>
 Public Class MsgRTDAccountDetailsResponse
   Inherits MsgRTDAccountBase
   Private Const mciMessageVersion As Short = 1
   Private msText As String

   Public Sub New()
     MyBase.New(MessageType.RTDAccountDetailsResponse, MessageCategory.RTD, mciMessageVersion)
   End Sub

   Public Sub New(piMessageVersion As Short, pbData() As Byte)
     MyBase.New(MessageType.RTDAccountDetailsResponse, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   Public Sub New(accountid As String, number As String, text As String)
     MyBase.New(MessageType.RTDAccountDetailsResponse, MessageCategory.RTD, mciMessageVersion)
     Me.SetIDandNumber(accountid, number)
     Me.msText = text
   End Sub

   Protected Overrides Sub InitMessageData()
     SetIDandNumber("", "")
     msText = ""

   End Sub

   Public ReadOnly Property Text() As String
     Get
       Return msText
     End Get
   End Property

   Protected Overrides Function BuildMessageBytes() As Byte()
     Dim loMemory As New IO.MemoryStream
     Dim loWriter As New IO.BinaryWriter(loMemory, Encoding.UTF8)

     ' On failure the new exception takes the result of ToXML as its message and keeps the
     ' original as InnerException.
     Try
       WriteShortString(loWriter, Me.AccountID)
       WriteShortString(loWriter, Me.AccountNumber)
       Return (loMemory.ToArray)
     Catch e As Exception
       Throw New Exception(ToXML, e)
     End Try
   End Function

   Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
     Dim loMemory As New IO.MemoryStream(pbData)
     Dim loReader As New IO.BinaryReader(loMemory, Encoding.UTF8)

     SetIDandNumber(UCase(loReader.ReadString), loReader.ReadString)
   End Sub

   Protected Overrides Function BuildMessageXML() As String
     Dim loDoc As New Xml.XmlDocument
     Dim loNode As Xml.XmlNode

     loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
     loDoc.AppendChild(loNode)

     ' A failure while adding attributes is recorded as an Exception child element holding
     ' e.ToString, so the XML view is still returned.
     Try
       XMLUtil.SaveAttribute(loNode, "AccountID", Me.AccountID)
       XMLUtil.SaveAttribute(loNode, "Number", Me.AccountNumber)
     Catch e As Exception
       Dim loExceptionNode As Xml.XmlNode
       loExceptionNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Exception", "")
       loNode.AppendChild(loExceptionNode)
       XMLUtil.SaveAttribute(loExceptionNode, "Exception", e.ToString)
     End Try

     Return loNode.OuterXml
   End Function
 End Class

 ''' <summary>
 ''' Version 2; adds Text and Important to the ID and number.
 ''' </summary>
 Public Class MsgRTDAccountNotify
	Inherits MsgRTDAccountBase
	Private Const mciMessageVersion As Short = 2
   Private msText As String
   Private mbImportant As Boolean

	Public ReadOnly Property Text() As String
     Get
       Return msText
     End Get
   End Property

   Public ReadOnly Property Important() As Boolean
     Get
       Return mbImportant
     End Get
   End Property

   Public Sub New()
     MyBase.New(MessageType.RTDAccountNotify, MessageCategory.Account, mciMessageVersion)
   End Sub

   Public Sub New(piMessageVersion As Short, pbData() As Byte)
     MyBase.New(MessageType.RTDAccountNotify, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   Public Sub New(accountid As String, number As String, text As String, important As Boolean)
     MyBase.New(MessageType.RTDAccountNotify, MessageCategory.RTD, mciMessageVersion)
     Me.SetIDandNumber(accountid, number)
     Me.msText = text
     Me.mbImportant = important
   End Sub

   Protected Overrides Sub InitMessageData()
     SetIDandNumber("", "")
     Me.msText = ""
     Me.mbImportant = False

   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
     Dim loMemory As New IO.MemoryStream
     Dim loWriter As New IO.BinaryWriter(loMemory, Encoding.UTF8)

     WriteShortString(loWriter, Me.AccountID)
     WriteShortString(loWriter, Me.AccountNumber)
     ' Text uses BinaryWriter's own length-prefixed string rather than WriteShortString, and
     ' Important goes as one byte; ParseMessageBytes reads them back with ReadString and
     ' ReadBoolean in that order.
     loWriter.Write(IfNull(Text, ""))
     loWriter.Write(Me.Important)

     Return (loMemory.ToArray)
   End Function

   Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
     Dim loMemory As New IO.MemoryStream(pbData)
     Dim loReader As New IO.BinaryReader(loMemory, Encoding.UTF8)

     ' The ID is read first and upper-cased, then the number, before Text and Important.
     SetIDandNumber(UCase(loReader.ReadString), loReader.ReadString)
     Me.msText = loReader.ReadString
     Me.mbImportant = loReader.ReadBoolean

   End Sub

   Protected Overrides Function BuildMessageXML() As String
     Dim loDoc As New Xml.XmlDocument
     Dim loNode As Xml.XmlNode

     loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
     loDoc.AppendChild(loNode)

     XMLUtil.SaveAttribute(loNode, "AccountID", Me.AccountID)
     XMLUtil.SaveAttribute(loNode, "Number", Me.AccountNumber)
     XMLUtil.SaveAttribute(loNode, "Text", Me.Text)
     XMLUtil.SaveAttribute(loNode, "Important", Me.Important.ToString)

     Return loNode.OuterXml
   End Function

 End Class

 ''' <summary>
 ''' Carries only an account ID and number; its build and XML methods use the same try and catch
 ''' handling as MsgRTDAccountDetailsResponse.
 ''' </summary>
 Public Class MsgRTDAccountRemove
   Inherits MsgRTDAccountBase
   Private Const mciMessageVersion As Short = 1

   Public Sub New()
     MyBase.New(MessageType.RTDAccountRemove, MessageCategory.RTD, mciMessageVersion)
   End Sub

   Public Sub New(piMessageVersion As Short, pbData() As Byte)
     MyBase.New(MessageType.RTDAccountRemove, MessageCategory.RTD, piMessageVersion, mciMessageVersion, pbData)
   End Sub

   Public Sub New(accountid As String, number As String)
     MyBase.New(MessageType.RTDAccountRemove, MessageCategory.RTD, mciMessageVersion)
     Me.SetIDandNumber(accountid, number)
	End Sub

   Protected Overrides Sub InitMessageData()
     SetIDandNumber("", "")

   End Sub

   Protected Overrides Function BuildMessageBytes() As Byte()
     Dim loMemory As New IO.MemoryStream
     Dim loWriter As New IO.BinaryWriter(loMemory, Encoding.UTF8)

     Try
       WriteShortString(loWriter, Me.AccountID)
       WriteShortString(loWriter, Me.AccountNumber)
       Return (loMemory.ToArray)
     Catch e As Exception
       Throw New Exception(ToXML, e)
     End Try
   End Function

   Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
     Dim loMemory As New IO.MemoryStream(pbData)
     Dim loReader As New IO.BinaryReader(loMemory, Encoding.UTF8)

     ' Reads the ID, upper-cased, then the number, matching BuildMessageBytes.
     SetIDandNumber(UCase(loReader.ReadString), loReader.ReadString)
   End Sub

   Protected Overrides Function BuildMessageXML() As String
     Dim loDoc As New Xml.XmlDocument
     Dim loNode As Xml.XmlNode

     loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
     loDoc.AppendChild(loNode)

     Try
       XMLUtil.SaveAttribute(loNode, "AccountID", Me.AccountID)
       XMLUtil.SaveAttribute(loNode, "Number", Me.AccountNumber)
     Catch e As Exception
       Dim loExceptionNode As Xml.XmlNode
       loExceptionNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Exception", "")
       loNode.AppendChild(loExceptionNode)
       XMLUtil.SaveAttribute(loExceptionNode, "Exception", e.ToString)
     End Try

     Return loNode.OuterXml
   End Function
 End Class
