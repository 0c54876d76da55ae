' Describes one exchange: its ID, description, disabled flag, contract type, UDS flag, clearing
' exchange and MIC code, plus a nested Data class for tag data. Public properties wrap private
' fields and set Changed only when a new value differs. ApplyChanges pushes another instance's
' values through those properties, so Changed shows whether anything moved. The binary form is at
' version 6: ParseMessageBytes reads later fields only when the payload version allows, and
' BuildMessageBytes writes the full layout, including two placeholder booleans that the parser
' reads and discards.
Option Explicit On
Option Strict On

''' <summary>
''' API To Client (Application) - An tagged message detailing an exchange
''' </summary>
Public Class MsgExchangeDetails2
    Inherits Message

#Region "constants"
    Private Const mciMessageVersion As Short = 6
#End Region

#Region " Declarations "

    ''' <summary>
    ''' The property setters set Changed and nothing in this class clears it. InitMessageData and
    ''' ParseMessageBytes assign the private fields directly and so leave Changed as it is.
    ''' </summary>
    Public Changed As Boolean

    Private msExchangeID As String
    Private msDescription As String
    Private mbDisabled As Boolean
    Private menContractType As ContractType
    Private mbUDS As Boolean
    Private msClearingExchange As String
    Private msMICCode As String

    ' Tagged data
    Public WorkingData As Data

    ''' <summary>
    ''' This object contains 'tag' data.
    ''' </summary>
    Public Class Data
        ''' <summary>
        ''' The Data constructor sets these tag-data defaults. BuildMessageBytes and BuildMessageXML
        ''' write none of these values.
        ''' </summary>
        Public DataDelay As Integer
        Public DataDelayRelatedExchange As String
        Public ChartDataRelations As List(Of String)

        ' Non-Tradable
        Public NonTradable As Boolean

        ' Name Prefix
        Public NamePrefix As String

        Public Sub New()
            DataDelay = 0
            DataDelayRelatedExchange = ""
            ChartDataRelations = New List(Of String)
            NonTradable = False
            NamePrefix = ""
        End Sub

    End Class

    Public Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
        Set(ByVal Value As String)
            ' Each setter compares first, so assigning the current value leaves Changed untouched.
            ' For strings, the VB <> operator treats Nothing and an empty string as equal.
            If msExchangeID <> Value Then msExchangeID = Value : Changed = True
        End Set
    End Property
    Public Property Description() As String
        Get
            Return msDescription
        End Get
        Set(ByVal Value As String)
            If msDescription <> Value Then msDescription = Value : Changed = True
        End Set
    End Property
    Public Property Disabled() As Boolean
        Get
            Return mbDisabled
        End Get
        Set(ByVal Value As Boolean)
            If mbDisabled <> Value Then mbDisabled = Value : Changed = True
        End Set
    End Property
    Public Property ContractType() As ContractType
        Get
            Return menContractType
        End Get
        Set(ByVal Value As ContractType)
            If menContractType <> Value Then menContractType = Value : Changed = True
        End Set
    End Property
    Public Property UDS() As Boolean
        Get
            Return mbUDS
        End Get
        Set(ByVal Value As Boolean)
            If mbUDS <> Value Then mbUDS = Value : Changed = True
        End Set
    End Property
    Public Property ClearingExchange() As String
        Get
            Return msClearingExchange
        End Get
        Set(ByVal Value As String)
            If msClearingExchange <> Value Then msClearingExchange = Value : Changed = True
        End Set
    End Property
    Public Property MICCode() As String
        Get
            Return msMICCode
        End Get
        Set(ByVal Value As String)
            If msMICCode <> Value Then msMICCode = Value : Changed = True
        End Set
    End Property
#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.ExchangeDetails2, T4.Messages.MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.ExchangeDetails2, T4.Messages.MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub

    Public Sub New(ByVal poCopyFrom As MsgExchangeDetails2)
        ' The copy is built by re-parsing the source's Bytes at its MessageVersion rather than by
        ' copying fields, so it receives only the values present in those bytes.
        MyBase.New(T4.Messages.MessageType.ExchangeDetails2, T4.Messages.MessageCategory.Depth, poCopyFrom.MessageVersion, mciMessageVersion, poCopyFrom.Bytes)
    End Sub
#End Region

#Region " Property Data Storage "
    ''' <summary>
    ''' Only the strings are reset. The Booleans and ContractType keep their field defaults of False
    ''' and 0.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

        msExchangeID = ""
        msDescription = ""
        msClearingExchange = ""
        msMICCode = ""

    End Sub

#End Region

#Region " Message Data Handling "
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oMS As New System.IO.MemoryStream
        Dim oWriter As New System.IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)

        WriteShortString(oWriter, msExchangeID)
        WriteShortString(oWriter, msDescription)
        WriteBoolean(oWriter, mbDisabled)
        WriteInt(oWriter, CType(menContractType, Int32), IntSize.Byte)
        ' These two False values fill the slots that ParseMessageBytes reads and discards for
        ' version 3 and above.
        WriteBoolean(oWriter, False)
        WriteBoolean(oWriter, False)
        WriteBoolean(oWriter, UDS)
        WriteShortString(oWriter, msClearingExchange)
        WriteShortString(oWriter, msMICCode)

        Return oMS.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        ' This function should be called from the message constructor

        Dim oMS As New System.IO.MemoryStream(pbData)
        Dim oReader As New System.IO.BinaryReader(oMS, System.Text.Encoding.UTF8)

        msExchangeID = ReadShortString(oReader)
        msDescription = ReadShortString(oReader)
        mbDisabled = ReadBoolean(oReader)

        ' Fields depend on the payload version. For example, a version-4 payload reads the
        ' contract type, the two discarded flags and UDS, but leaves ClearingExchange and MICCode
        ' unassigned.
        If MessageVersion > 1 Then
            menContractType = CType(ReadInt(oReader, IntSize.Byte), ContractType)
        Else
            menContractType = CType(0, ContractType)
        End If

        If MessageVersion > 2 Then
            ' For backward compatibility as we move this to the tag data - MOVED
            ReadBoolean(oReader) ' non-tradable
            ReadBoolean(oReader) ' name prefix
        End If

        ' Below version 4 mbUDS is not assigned. Likewise the clearing exchange is not assigned
        ' below 5 and the MIC code below 6, so these keep their earlier values.
        If MessageVersion > 3 Then
            mbUDS = ReadBoolean(oReader)
        End If

        If MessageVersion > 4 Then
            msClearingExchange = ReadShortString(oReader)
        End If

        If Messageversion > 5 Then
            msMICCode = ReadShortString(oReader)
        End If

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As New System.Xml.XmlDocument
        Dim oNode As System.Xml.XmlNode

        oNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oNode)
        XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oNode, "Description", Description)
        XMLUtil.SaveAttribute(oNode, "Disabled", Disabled.ToString)
        XMLUtil.SaveAttribute(oNode, "ContractType", Me.ContractType.ToString)
        XMLUtil.SaveAttribute(oNode, "UDS", UDS)
        XMLUtil.SaveAttribute(oNode, "ClearingExchange", ClearingExchange)
        XMLUtil.SaveAttribute(oNode, "MICCode", MICCode)

        Return oNode.OuterXml

    End Function

    Public Sub ApplyChanges(poNew As MsgExchangeDetails2)
        ' A Nothing argument makes this call do nothing.
        If poNew Is Nothing = False Then
            ' Have to set the bytes to the message so if we serialise it that it comes out correctly
            MICCode = poNew.MICCode
            ClearingExchange = poNew.ClearingExchange
            ContractType = poNew.ContractType
            Description = poNew.Description
            Disabled = poNew.Disabled
            ExchangeID = poNew.ExchangeID
            UDS = poNew.UDS

            TagDataCopyFrom(poNew)
            ' Because Changed is never reset here, Unprepared runs on every call once an earlier
            ' change has set it.
            If Changed Then
                Unprepared()
            End If
        End If
    End Sub
#End Region

End Class
