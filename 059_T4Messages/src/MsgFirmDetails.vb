''' <summary>
''' Carries a firm's settings as a binary message at up to version 11, with an XML rendering.
''' BuildMessageBytes always writes every field in the current layout. ParseMessageBytes reads the
''' version 1 fields and then one block for each version from 2 to 11, filling in defaults for every
''' block the sender's version lacks. Both methods must keep the same order, and a new field goes at
''' the end of both under a new version test. InitMessageData sets the same password and alert
''' defaults that parsing applies to older payloads.
''' </summary>
Public Class MsgFirmDetails : Inherits Message

    Const mciMessageVersion = 11                ' Current implimented message version

    ' Version 2:  Add Alias, BrandName, Statements and Salesman
    ' Version 3:  Apr 2012,   Add Administration UserID
    ' Version 4:  Jan 2013,   Add Pwd Complexity, Pwd Expire, Pwd History
    ' Version 5:  26 Feb 2013, Add HasLiveSim flag
    ' Version 6:  22 Dec 2014, Add Max Clip Size and Max Position Size
    ' Version 7:  27 Jan 2015, Add PwdLockout value
    ' Version 8:  Add EditMargin, PreTradeDisabled and Balance
    ' Version 9:  Add Alert info
    ' Version 10: Add New Trade Import
    ' Version 11: Add UsePremium

    Public FirmID As String
    Public Firm As String
    Public Description As String
    Public Enabled As Boolean
    Public ParentFirmID As String

    ''' <summary>
    ''' The brackets are needed because Alias is a Visual Basic keyword; member access such as
    ''' Me.Alias works without them.
    ''' </summary>
    Public [Alias] As String
    Public BrandName As String
    Public Statements As Boolean
    Public Salesman As String

    Public AdministratorUserID As String
    Public PwdComplexity As Boolean
    Public PwdExpireDays As Int32
    Public PwdHistoryDays As Int32

    Public HasLiveSim As Boolean   ' Does this firm trade live and does it permit simulation trading

    Public MaxClipSize As Integer
    Public MaxPosition As Integer

    ''' <summary>
    ''' Declared here, but it travels last on the wire as the version 11 block.
    ''' </summary>
    Public UsePremium As Boolean

    ''' <summary>
    ''' Defaults to 5 both in InitMessageData and for payloads older than version 7.
    ''' </summary>
    Public PwdLockout As Integer

    Public EditMargin As Boolean
    Public PreTradeDisabled As Boolean
    Public Balance As Double

    Public AlertEmail As String
    Public AlertRepeatDelay As Integer
    Public NewBackofficeImport As Boolean


    Public Sub New()
        MyBase.New(MessageType.FirmDetails, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(piMessageVersion As Short, _
                   pbData As Byte())
        MyBase.New(MessageType.FirmDetails, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub


    Protected Overrides Sub InitMessageData()
        Me.FirmID = ""
        Me.Firm = ""
        Me.Description = ""
        Me.ParentFirmID = ""

        Me.Alias = ""
        Me.BrandName = ""
        Me.Statements = False
        Me.Salesman = ""
        Me.AdministratorUserID = ""

        Me.PwdComplexity = False
        ' 100000 is also the value applied to payloads older than version 4, so the two should
        ' stay equal.
        Me.PwdExpireDays = 100000
        Me.PwdHistoryDays = 0

        Me.PwdLockout = 5

        Me.AlertEmail = ""
        Me.AlertRepeatDelay = 5

        Me.NewBackofficeImport = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As IO.MemoryStream
        Dim oWriter As IO.BinaryWriter

        oStream = New IO.MemoryStream
        oWriter = New IO.BinaryWriter(oStream, Text.Encoding.UTF8)

        oWriter.Write(IfNull(Me.FirmID, ""))
        oWriter.Write(IfNull(Me.Firm, ""))
        oWriter.Write(IfNull(Me.Description, ""))
        ' Enabled and the flags up to PwdComplexity use BinaryWriter's Boolean write; from
        ' HasLiveSim on, flags use WriteBoolean. Each must be read with its matching reader.
        oWriter.Write(Me.Enabled)
        oWriter.Write(IfNull(Me.ParentFirmID, ""))

        oWriter.Write(IfNull(Me.Alias, ""))
        oWriter.Write(IfNull(Me.BrandName, ""))
        oWriter.Write(Me.Statements)
        oWriter.Write(IfNull(Me.Salesman, ""))
        oWriter.Write(IfNull(Me.AdministratorUserID, ""))

        oWriter.Write(Me.PwdComplexity)
        oWriter.Write(Me.PwdExpireDays)
        oWriter.Write(Me.PwdHistoryDays)
        ' From here on every field belongs to version 5 or later, in the order its version added
        ' it.
        WriteBoolean(oWriter, Me.HasLiveSim)

        oWriter.Write(Me.MaxClipSize)
        oWriter.Write(Me.MaxPosition)

        oWriter.Write(Me.PwdLockout)

        WriteBoolean(oWriter, Me.EditMargin)
        WriteBoolean(oWriter, Me.PreTradeDisabled)

        oWriter.Write(Me.Balance)

        ' The alert address uses the short-string helper and must be read with ReadShortString.
        WriteShortString(oWriter, Me.AlertEmail)
        oWriter.Write(Me.AlertRepeatDelay)

        WriteBoolean(oWriter, Me.NewBackofficeImport)

        ' Written last, which matches the version 11 test at the end of ParseMessageBytes.
        WriteBoolean(oWriter, Me.UsePremium)

        Return oStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oStream As IO.MemoryStream
        Dim oReader As IO.BinaryReader

        oStream = New IO.MemoryStream(pbData)
        oReader = New IO.BinaryReader(oStream, Text.Encoding.UTF8)

        ' FirmID and ParentFirmID are upper-cased on read; Firm, Description and the other strings
        ' are kept as sent.
        Me.FirmID = UCase(oReader.ReadString)
        Me.Firm = oReader.ReadString()
        Me.Description = oReader.ReadString()
        Me.Enabled = oReader.ReadBoolean
        Me.ParentFirmID = UCase(oReader.ReadString)

        ' Version 5 payload: fields are read up to HasLiveSim. Then MaxClipSize and MaxPosition
        ' become 0, PwdLockout 5, EditMargin and PreTradeDisabled True, Balance 0, AlertEmail "",
        ' AlertRepeatDelay 5, and NewBackofficeImport and UsePremium False.
        If MessageVersion > 1 Then
            Me.Alias = oReader.ReadString
            Me.BrandName = oReader.ReadString
            Me.Statements = oReader.ReadBoolean
            Me.Salesman = oReader.ReadString()
        Else
            Me.Alias = ""
            Me.BrandName = ""
            Me.Statements = False
            Me.Salesman = ""
        End If

        If MessageVersion > 2 Then
            Me.AdministratorUserID = oReader.ReadString
        Else
            Me.AdministratorUserID = ""
        End If

        If MessageVersion > 3 Then
            Me.PwdComplexity = oReader.ReadBoolean
            Me.PwdExpireDays = oReader.ReadInt32
            Me.PwdHistoryDays = oReader.ReadInt32
        Else
            Me.PwdComplexity = False
            Me.PwdExpireDays = 100000
            Me.PwdHistoryDays = 0
        End If

        If MessageVersion > 4 Then
            Me.HasLiveSim = ReadBoolean(oReader)
        Else
            Me.HasLiveSim = False
        End If

        If MessageVersion > 5 Then
            Me.MaxClipSize = oReader.ReadInt32
            Me.MaxPosition = oReader.ReadInt32
        Else
            Me.MaxClipSize = 0
            Me.MaxPosition = 0
        End If

        If MessageVersion > 6 Then
            Me.PwdLockout = oReader.ReadInt32
        Else
            Me.PwdLockout = 5
        End If

        If MessageVersion > 7 Then
            Me.EditMargin = ReadBoolean(oReader)
            Me.PreTradeDisabled = ReadBoolean(oReader)
            Me.Balance = oReader.ReadDouble
        Else
            ' Older payloads get True for both flags, but InitMessageData does not set them, so a
            ' message built locally starts with False.
            Me.EditMargin = True
            Me.PreTradeDisabled = True
            Me.Balance = 0
        End If

        If MessageVersion > 8 Then
            Me.AlertEmail = ReadShortString(oReader)
            ' AlertRepeatDelay uses the same default, 5, as InitMessageData when a payload is
            ' older than version 9.
            Me.AlertRepeatDelay = oReader.ReadInt32
        Else
            Me.AlertEmail = ""
            Me.AlertRepeatDelay = 5
        End If

        If MessageVersion > 9 Then
            Me.NewBackofficeImport = ReadBoolean(oReader)
        Else
            Me.NewBackofficeImport = False
        End If

        ' A new field needs a higher mciMessageVersion, a write at the end of BuildMessageBytes
        ' and a matching test after this one.
        If MessageVersion > 10 Then
            Me.UsePremium = ReadBoolean(oReader)
        Else
            Me.UsePremium = False
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXML As Xml.XmlDocument
        Dim oNode As Xml.XmlNode

        oXML = New Xml.XmlDocument
        oNode = oXML.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXML.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "FirmID", Me.FirmID)
        XMLUtil.SaveAttribute(oNode, "Firm", Me.Firm)
        XMLUtil.SaveAttribute(oNode, "Description", Me.Description)
        ' Booleans, integers and Balance are handed to SaveAttribute unformatted; its overloads
        ' decide how the text looks.
        XMLUtil.SaveAttribute(oNode, "Enabled", Me.Enabled)
        XMLUtil.SaveAttribute(oNode, "ParentFirmID", Me.ParentFirmID)

        XMLUtil.SaveAttribute(oNode, "Alias", Me.Alias)
        XMLUtil.SaveAttribute(oNode, "BrandName", Me.BrandName)
        XMLUtil.SaveAttribute(oNode, "Statements", Me.Statements)
        XMLUtil.SaveAttribute(oNode, "Salesman", Me.Salesman)

        XMLUtil.SaveAttribute(oNode, "AdministratorUserID", Me.AdministratorUserID)
        XMLUtil.SaveAttribute(oNode, "PwdComplexity", Me.PwdComplexity)
        XMLUtil.SaveAttribute(oNode, "PwdExpireDays", Me.PwdExpireDays)
        XMLUtil.SaveAttribute(oNode, "PwdHistoryDays", Me.PwdHistoryDays)

        XMLUtil.SaveAttribute(oNode, "HasLiveSim", Me.HasLiveSim)

        XMLUtil.SaveAttribute(oNode, "MaxClipSize", Me.MaxClipSize)
        XMLUtil.SaveAttribute(oNode, "MaxPosition", Me.MaxPosition)
        XMLUtil.SaveAttribute(oNode, "PwdLockout", Me.PwdLockout)

        XMLUtil.SaveAttribute(oNode, "EditMargin", Me.EditMargin)
        XMLUtil.SaveAttribute(oNode, "PreTradeDisabled", Me.PreTradeDisabled)
        XMLUtil.SaveAttribute(oNode, "Balance", Me.Balance)

        XMLUtil.SaveAttribute(oNode, "AlertEmail", Me.AlertEmail)
        XMLUtil.SaveAttribute(oNode, "AlertRepeatDelay", Me.AlertRepeatDelay)

        XMLUtil.SaveAttribute(oNode, "NewBackofficeImport", Me.NewBackofficeImport)
        XMLUtil.SaveAttribute(oNode, "UsePremium", Me.UsePremium)

        Return oNode.OuterXml
    End Function
End Class
