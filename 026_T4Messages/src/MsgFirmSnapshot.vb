' Holds one firm's complete state: an ID, a connection flag, a set of clearing exchanges and a set
' of contracts. It converts that state to and from a binary payload and renders it as XML.
' Contracts are delta-encoded: for each contract a flags word lists only the fields that differ
' from the contract before it, and the reader fills every unlisted field from the contract it
' decoded just before. ActiveMonth goes in a second pass over the same contracts in the same
' order, and it is read only when MessageVersion is above 1. The two Update overloads merge single
' contract or exchange messages into the dictionaries and use each entry's Changed flag to report
' whether anything moved.
Imports System.IO
Imports System.Text
Imports System.Xml

'-----------------------------------------------------------------------------------------------------------------------
Public Class MsgFirmSnapshot
  Inherits Message

#Region "Member Variables"

  ''' <summary>
  ''' Current layout version, given to the base constructor; BuildMessageBytes always writes the
  ''' version-2 ActiveMonth pass, while ParseMessageBytes reads it only when the received version is
  ''' above 1.
  ''' </summary>
  Private Const mciMessageVersion As Short = 2

  ''' <summary>
  ''' ParseMessageBytes upper-cases this on read, but BuildMessageBytes writes it exactly as set.
  ''' </summary>
  Public FirmID As String 'Short String
  Public DueToConnection As Boolean

  'Clearing Exchanges
  Public Class ClearingExchange
    Private msClearingExchange As String 'Short String
    ''' <summary>
    ''' The setter marks Changed only when the name actually differs; nothing in this class clears
    ''' Changed again, so ParseMessageBytes and Update reset it themselves.
    ''' </summary>
    Public Property ClearingExchange As String
      Get
        Return msClearingExchange
      End Get
      Set(value As String)
        If Not (msClearingExchange = value) Then
          msClearingExchange = value
          Changed = True
        End If
      End Set
    End Property

    Private mbEnabled As Boolean
    Public Property Enabled As Boolean
      Get
        Return mbEnabled
      End Get
      Set(value As Boolean)
        If (mbEnabled <> value) Then
          mbEnabled = value
          Changed = True
        End If
      End Set
    End Property

    ''' <summary>
    ''' Set by any setter that stores a different value and cleared only by outside code, so it
    ''' records every difference since it was last cleared.
    ''' </summary>
    Public Changed As Boolean
  End Class
  ''' <summary>
  ''' Keyed by the exchange name; ParseMessageBytes and Update both insert by that name, so a
  ''' repeated name replaces the earlier entry.
  ''' </summary>
  Public ClearingExchanges As Dictionary(Of String, ClearingExchange)

  'Contracts
  Public Class Contract
    ''' <summary>
    ''' Every property in this class follows one pattern: store the value and set Changed only when
    ''' it differs, so assigning an equal value leaves Changed untouched.
    ''' </summary>
    Private msExchangeID As String ' Short String
    Public Property ExchangeID As String
      Get
        Return msExchangeID
      End Get
      Set(value As String)
        If Not (msExchangeID = value) Then
          msExchangeID = value
          Changed = True
        End If
      End Set
    End Property

    Private msContractID As String ' Short String
    Public Property ContractID As String
      Get
        Return msContractID
      End Get
      Set(value As String)
        If Not (msContractID = value) Then
          msContractID = value
          Changed = True
        End If
      End Set
    End Property

    Private mbEnabled As Boolean
    Public Property Enabled As Boolean
      Get
        Return mbEnabled
      End Get
      Set(value As Boolean)
        If (mbEnabled <> value) Then
          mbEnabled = value
          Changed = True
        End If
      End Set
    End Property

    Private mdblMargin As Double
    Public Property Margin As Double
      Get
        Return mdblMargin
      End Get
      Set(value As Double)
        ' With Double, NaN <> NaN is True, so assigning NaN always marks Changed even when the
        ' stored value is already NaN.
        If (mdblMargin <> value) Then
          mdblMargin = value
          Changed = True
        End If
      End Set
    End Property

    Private mdblStrategyMargin As Double
    Public Property StrategyMargin As Double
      Get
        Return mdblStrategyMargin
      End Get
      Set(value As Double)
        If (mdblStrategyMargin <> value) Then
          mdblStrategyMargin = value
          Changed = True
        End If
      End Set
    End Property

    Private mdblCustomerFee As Double
    Public Property CustomerFee As Double
      Get
        Return mdblCustomerFee
      End Get
      Set(value As Double)
        If (mdblCustomerFee <> value) Then
          mdblCustomerFee = value
          Changed = True
        End If
      End Set
    End Property

    Private mdblMemberFee As Double
    Public Property MemberFee As Double
      Get
        Return mdblMemberFee
      End Get
      Set(value As Double)
        If (mdblMemberFee <> value) Then
          mdblMemberFee = value
          Changed = True
        End If
      End Set
    End Property

    Private miBlockExpiring As Integer
    Public Property BlockExpiring As Integer
      Get
        Return miBlockExpiring
      End Get
      Set(value As Integer)
        If Not (miBlockExpiring = value) Then
          miBlockExpiring = value
          Changed = True
        End If
      End Set
    End Property

    Private mbBlockExpiringCanOverride As Boolean
    Public Property BlockExpiringCanOverride As Boolean
      Get
        Return mbBlockExpiringCanOverride
      End Get
      Set(value As Boolean)
        If Not (mbBlockExpiringCanOverride = value) Then
          mbBlockExpiringCanOverride = value
          Changed = True
        End If
      End Set
    End Property

    Private mbFixedMargin As Boolean
    Public Property FixedMargin As Boolean
      Get
        Return mbFixedMargin
      End Get
      Set(value As Boolean)
        If Not (mbFixedMargin = value) Then
          mbFixedMargin = value
          Changed = True
        End If
      End Set
    End Property

    Private moAutoLiquidate As AutoLiquidateDetails
    Public Property AutoLiquidate As AutoLiquidateDetails
      Get
        Return moAutoLiquidate
      End Get
      Set(value As AutoLiquidateDetails)
        ' Compares the invariant string forms rather than the references, so a different instance
        ' with the same content does not mark Changed; on a fresh contract the stored side is
        ' Nothing.
        If Not AutoLiquidateDetails.ToInvariant(moAutoLiquidate) = AutoLiquidateDetails.ToInvariant(value) Then
          moAutoLiquidate = value
          Changed = True
        End If
      End Set
    End Property

    Private moActiveMonth As ActiveMonthDetails
    Public Property ActiveMonth As ActiveMonthDetails
      Get
        Return moActiveMonth
      End Get
      Set(value As ActiveMonthDetails)
        If Not (ActiveMonthDetails.ToInvariant(moActiveMonth) = ActiveMonthDetails.ToInvariant(value)) Then
          moActiveMonth = value
          Changed = True
        End If
      End Set
    End Property

    Public Changed As Boolean

    ''' <summary>
    ''' Dictionary key for Contracts; for example ExchangeID "X1" and ContractID "C7" give "X1_C7".
    ''' </summary>
    ReadOnly Property Key As String
      Get
        Return GenerateKey(ExchangeID, ContractID)
      End Get
    End Property

    ''' <summary>
    ''' Shared so that Update can build the lookup key from an incoming message without first
    ''' creating a Contract.
    ''' </summary>
    Public Shared Function GenerateKey(psExchangeID As String, psContractID As String) As String
      Return String.Format("{0}_{1}", psExchangeID, psContractID)
    End Function

  End Class
  ''' <summary>
  ''' Keyed by Contract.Key; the enumeration order of Values is the order in which contracts are
  ''' delta-encoded against each other.
  ''' </summary>
  Public Contracts As Dictionary(Of String, Contract)

  ''' <summary>
  ''' One bit per contract field, written with Write7BitInt as each contract's header; ExchangeID
  ''' through AutoLiquidate are used in the first pass and ActiveMonth only in the second.
  ''' </summary>
  <Flags> Private Enum ContractFields
    None = 0
    ExchangeID = &H1
    ContractID = &H2
    Enabled = &H4
    Margin = &H8
    StrategyMargin = &H10
    CustomerFee = &H20
    MemberFee = &H40
    BlockExpiring = &H80
    BlockExpiringCanOverride = &H100
    FixedMargin = &H200
    AutoLiquidate = &H400
    ActiveMonth = &H800
  End Enum

#End Region

#Region " Infrastructure "

  ''' <summary>
  ''' Used for outgoing messages, stamped with the current layout version.
  ''' </summary>
  Public Sub New()
    MyBase.New(MessageType.FirmSnapshot, MessageCategory.Account, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Used for received data; the sender's version and this class's current version are both handed
  ''' to the base along with the bytes.
  ''' </summary>
  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.FirmSnapshot, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Resets to an empty snapshot: a blank firm ID and fresh, empty dictionaries.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    FirmID = ""
    DueToConnection = False

    ClearingExchanges = New Dictionary(Of String, ClearingExchange)
    Contracts = New Dictionary(Of String, Contract)
  End Sub

  ''' <summary>
  ''' Layout: FirmID, DueToConnection, the exchange count followed by name/enabled pairs, the
  ''' contract count, the delta-encoded first pass, then the ActiveMonth pass. The order must match
  ''' ParseMessageBytes exactly.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loStream As New MemoryStream()
    Dim loWriter As New BinaryWriter(loStream, Encoding.UTF8)

    WriteShortString(loWriter, Me.FirmID)
    WriteBoolean(loWriter, Me.DueToConnection)

    'Write Clearing Exchanges
    Write7BitInt(loWriter, Me.ClearingExchanges.Count)
    For Each Exchange In Me.ClearingExchanges.Values
      WriteShortString(loWriter, Exchange.ClearingExchange)
      WriteBoolean(loWriter, Exchange.Enabled)
    Next

    'Write Contracts
    Write7BitInt(loWriter, Me.Contracts.Count)
    ' The baseline starts as a fresh Contract (Nothing strings, False, 0), as in the reader. A
    ' first contract with Margin 0 therefore omits Margin, and the reader takes 0 from its own
    ' fresh baseline. A second contract on the same ExchangeID also omits ExchangeID.
    Dim loLastMessage As New Contract
    For Each oMessage In Me.Contracts.Values

      Dim lePartialContractFields As ContractFields
      If Not (loLastMessage.ExchangeID = oMessage.ExchangeID) Then lePartialContractFields = lePartialContractFields Or ContractFields.ExchangeID
      If Not (loLastMessage.ContractID = oMessage.ContractID) Then lePartialContractFields = lePartialContractFields Or ContractFields.ContractID
      If Not (loLastMessage.Enabled = oMessage.Enabled) Then lePartialContractFields = lePartialContractFields Or ContractFields.Enabled
      If Not (loLastMessage.Margin = oMessage.Margin) Then lePartialContractFields = lePartialContractFields Or ContractFields.Margin
      If Not (loLastMessage.StrategyMargin = oMessage.StrategyMargin) Then lePartialContractFields = lePartialContractFields Or ContractFields.StrategyMargin
      If Not (loLastMessage.CustomerFee = oMessage.CustomerFee) Then lePartialContractFields = lePartialContractFields Or ContractFields.CustomerFee
      If Not (loLastMessage.MemberFee = oMessage.MemberFee) Then lePartialContractFields = lePartialContractFields Or ContractFields.MemberFee
      If Not (loLastMessage.BlockExpiring = oMessage.BlockExpiring) Then lePartialContractFields = lePartialContractFields Or ContractFields.BlockExpiring
      If Not (loLastMessage.BlockExpiringCanOverride = oMessage.BlockExpiringCanOverride) Then lePartialContractFields = lePartialContractFields Or ContractFields.BlockExpiringCanOverride
      If Not (loLastMessage.FixedMargin = oMessage.FixedMargin) Then lePartialContractFields = lePartialContractFields Or ContractFields.FixedMargin
      ' ActiveMonth is deliberately not compared here; it is handled in the second pass.
      If Not (AutoLiquidateDetails.ToInvariant(loLastMessage.AutoLiquidate) = AutoLiquidateDetails.ToInvariant(oMessage.AutoLiquidate)) Then lePartialContractFields = lePartialContractFields Or ContractFields.AutoLiquidate
      ' The flags go before the field values so that the reader knows which optional values follow
      ' and in what order.
      Write7BitInt(loWriter, lePartialContractFields)

      If lePartialContractFields.HasFlag(ContractFields.ExchangeID) Then WriteShortString(loWriter, oMessage.ExchangeID)
      If lePartialContractFields.HasFlag(ContractFields.ContractID) Then WriteShortString(loWriter, oMessage.ContractID)
      If lePartialContractFields.HasFlag(ContractFields.Enabled) Then WriteBoolean(loWriter, oMessage.Enabled)
      If lePartialContractFields.HasFlag(ContractFields.Margin) Then loWriter.Write(oMessage.Margin)
      If lePartialContractFields.HasFlag(ContractFields.StrategyMargin) Then loWriter.Write(oMessage.StrategyMargin)
      If lePartialContractFields.HasFlag(ContractFields.CustomerFee) Then loWriter.Write(oMessage.CustomerFee)
      If lePartialContractFields.HasFlag(ContractFields.MemberFee) Then loWriter.Write(oMessage.MemberFee)
      If lePartialContractFields.HasFlag(ContractFields.BlockExpiring) Then Write7BitInt(loWriter, oMessage.BlockExpiring)
      If lePartialContractFields.HasFlag(ContractFields.BlockExpiringCanOverride) Then WriteBoolean(loWriter, oMessage.BlockExpiringCanOverride)
      If lePartialContractFields.HasFlag(ContractFields.FixedMargin) Then WriteBoolean(loWriter, oMessage.FixedMargin)
      ' AutoLiquidate is written as a length-prefixed BinaryWriter string of its invariant form,
      ' not as a short string, and the reader matches it with ReadString.
      If lePartialContractFields.HasFlag(ContractFields.AutoLiquidate) Then loWriter.Write(AutoLiquidateDetails.ToInvariant(oMessage.AutoLiquidate))

      ' Copy this contract into the baseline so that the next contract is compared with exactly
      ' what the reader will have reconstructed at this point.
      loLastMessage.ExchangeID = oMessage.ExchangeID
      loLastMessage.ContractID = oMessage.ContractID
      loLastMessage.Enabled = oMessage.Enabled
      loLastMessage.Margin = oMessage.Margin
      loLastMessage.StrategyMargin = oMessage.StrategyMargin
      loLastMessage.CustomerFee = oMessage.CustomerFee
      loLastMessage.MemberFee = oMessage.MemberFee
      loLastMessage.BlockExpiring = oMessage.BlockExpiring
      loLastMessage.BlockExpiringCanOverride = oMessage.BlockExpiringCanOverride
      loLastMessage.FixedMargin = oMessage.FixedMargin
      ' The baseline holds the same AutoLiquidate instance as the contract; the comparison above
      ' uses only its invariant text.
      loLastMessage.AutoLiquidate = oMessage.AutoLiquidate

    Next

    'Write Contract Version 2+ Fields
    loLastMessage = New Contract
    ' The same dictionary is enumerated again with no change in between, so this pass visits
    ' contracts in the first pass's order; the reader pairs them by index.
    For Each oMessage In Contracts.Values
      Dim lePartialContractFields As ContractFields
      If Not (ActiveMonthDetails.ToInvariant(loLastMessage.ActiveMonth) = ActiveMonthDetails.ToInvariant(oMessage.ActiveMonth)) Then lePartialContractFields = lePartialContractFields Or ContractFields.ActiveMonth

      Write7BitInt(loWriter, lePartialContractFields)
      ' Written as a length-prefixed string of the invariant form, read back with ReadString and
      ' FromInvariant.
      If lePartialContractFields.HasFlag(ContractFields.ActiveMonth) Then loWriter.Write(ActiveMonthDetails.ToInvariant(oMessage.ActiveMonth))

      ' Only ActiveMonth needs tracking in this pass, because it is the only field compared here.
      loLastMessage.ActiveMonth = oMessage.ActiveMonth
    Next


    Return loStream.ToArray()

  End Function

  ''' <summary>
  ''' Reads fields in the same order BuildMessageBytes writes them and replaces both dictionaries
  ''' with new ones instead of merging.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

    Dim loStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loStream, Encoding.UTF8)

    ' Upper-cased on read, so a snapshot written with "abc" comes back as "ABC".
    Me.FirmID = UCase(ReadShortString(loReader))
    Me.DueToConnection = ReadBoolean(loReader)

    'Read Clearing Exchanges
    ClearingExchanges = New Dictionary(Of String, ClearingExchange)
    ' The count is read once, as the loop bound; a count of 0 reads no pairs.
    For lii As Integer = 0 To Read7BitInt(loReader) - 1

      Dim loExchange As New ClearingExchange
      loExchange.ClearingExchange = ReadShortString(loReader)
      loExchange.Enabled = ReadBoolean(loReader)
      ' The setters above set Changed while filling a fresh object, so it is cleared to show that
      ' a decoded entry has no pending change.
      loExchange.Changed = False
      ' A repeated exchange name in the payload keeps only the last entry.
      ClearingExchanges(loExchange.ClearingExchange) = loExchange

    Next

    'Read Contracts
    Dim loMessages As New List(Of Contract)
    ' Kept in a variable because the version-2 pass walks the same number of contracts.
    Dim liCount As Integer = Read7BitInt(loReader)
    ' A fresh baseline mirroring the writer, so unlisted fields of the first contract take the
    ' Contract defaults.
    Dim loLastMessage As New Contract
    For lii As Integer = 0 To liCount - 1

      Dim loMessage As New Contract

      Dim lePartialContractFields As ContractFields = Read7BitInt(loReader)
      ' Each unlisted field is copied from the previously decoded contract; a listed field
      ' consumes its value from the stream in enum order.
      If lePartialContractFields.HasFlag(ContractFields.ExchangeID) Then loMessage.ExchangeID = ReadShortString(loReader) Else loMessage.ExchangeID = loLastMessage.ExchangeID
      If lePartialContractFields.HasFlag(ContractFields.ContractID) Then loMessage.ContractID = ReadShortString(loReader) Else loMessage.ContractID = loLastMessage.ContractID
      If lePartialContractFields.HasFlag(ContractFields.Enabled) Then loMessage.Enabled = ReadBoolean(loReader) Else loMessage.Enabled = loLastMessage.Enabled
      If lePartialContractFields.HasFlag(ContractFields.Margin) Then loMessage.Margin = loReader.ReadDouble() Else loMessage.Margin = loLastMessage.Margin
      If lePartialContractFields.HasFlag(ContractFields.StrategyMargin) Then loMessage.StrategyMargin = loReader.ReadDouble() Else loMessage.StrategyMargin = loLastMessage.StrategyMargin
      If lePartialContractFields.HasFlag(ContractFields.CustomerFee) Then loMessage.CustomerFee = loReader.ReadDouble() Else loMessage.CustomerFee = loLastMessage.CustomerFee
      If lePartialContractFields.HasFlag(ContractFields.MemberFee) Then loMessage.MemberFee = loReader.ReadDouble() Else loMessage.MemberFee = loLastMessage.MemberFee
      If lePartialContractFields.HasFlag(ContractFields.BlockExpiring) Then loMessage.BlockExpiring = Read7BitInt(loReader) Else loMessage.BlockExpiring = loLastMessage.BlockExpiring
      If lePartialContractFields.HasFlag(ContractFields.BlockExpiringCanOverride) Then loMessage.BlockExpiringCanOverride = ReadBoolean(loReader) Else loMessage.BlockExpiringCanOverride = loLastMessage.BlockExpiringCanOverride
      If lePartialContractFields.HasFlag(ContractFields.FixedMargin) Then loMessage.FixedMargin = ReadBoolean(loReader) Else loMessage.FixedMargin = loLastMessage.FixedMargin
      ' When not listed, the contract gets its own AutoLiquidateDetails built from the previous
      ' one, so that decoded contracts do not share one instance.
      If lePartialContractFields.HasFlag(ContractFields.AutoLiquidate) Then loMessage.AutoLiquidate = AutoLiquidateDetails.FromInvariant(loReader.ReadString()) Else loMessage.AutoLiquidate = New AutoLiquidateDetails(loLastMessage.AutoLiquidate)

      ' The baseline advances to the contract just decoded, matching the writer's copy step.
      loLastMessage = loMessage
      loMessages.Add(loMessage)

    Next

    'Read Contract Version 2+ Fields
    If Me.MessageVersion > 1 Then
      ' The baseline resets for the second pass, as the writer does, so that the first contract's
      ' ActiveMonth is compared against a fresh Contract.
      loLastMessage = New Contract
      For lii As Integer = 0 To liCount - 1

        ' Contracts are taken by index, so each ActiveMonth attaches to the contract in the same
        ' position as in the first pass.
        Dim loMessage As Contract = loMessages(lii)

        Dim lePartialContractFields As ContractFields = Read7BitInt(loReader)
        ' When not listed, a new ActiveMonthDetails is built from the previous contract's value
        ' rather than sharing that value.
        If lePartialContractFields.HasFlag(ContractFields.ActiveMonth) Then loMessage.ActiveMonth = ActiveMonthDetails.FromInvariant(loReader.ReadString()) Else loMessage.ActiveMonth = New ActiveMonthDetails(loLastMessage.ActiveMonth)

        loLastMessage = loMessage
      Next
    End If

    ' The dictionary is built only after both passes so that Changed can be cleared once every
    ' setter, including ActiveMonth, has run.
    Contracts = New Dictionary(Of String, Contract)
    For Each loMessage In loMessages
      loMessage.Changed = False
      ' A repeated ExchangeID/ContractID pair keeps only the last contract.
      Contracts(loMessage.Key) = loMessage
    Next

  End Sub

  ''' <summary>
  ''' One root element named after MessageType carrying FirmID and DueToConnection, with one
  ''' ClearingExchange child per exchange and one Contract child per contract; ActiveMonth is
  ''' included whatever the version.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String

    Dim loDoc As New XmlDocument
    Dim loNode As XmlNode : loNode = loDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    loDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "FirmID", Me.FirmID)
    XMLUtil.SaveAttribute(loNode, "DueToConnection", Me.DueToConnection)
    For Each Exchange In Me.ClearingExchanges.Values
      Dim loExchangeNode As XmlNode = loDoc.CreateNode(XmlNodeType.Element, "ClearingExchange", "")
      loNode.AppendChild(loExchangeNode)
      XMLUtil.SaveAttribute(loExchangeNode, "ClearingExchange", Exchange.ClearingExchange)
      XMLUtil.SaveAttribute(loExchangeNode, "Enabled", Exchange.Enabled)
    Next

    For Each loContract In Me.Contracts.Values
      Dim loContractNode As XmlNode = loDoc.CreateNode(XmlNodeType.Element, "Contract", "")
      loNode.AppendChild(loContractNode)
      XMLUtil.SaveAttribute(loContractNode, "ExchangeID", loContract.ExchangeID)
      XMLUtil.SaveAttribute(loContractNode, "ContractID", loContract.ContractID)
      XMLUtil.SaveAttribute(loContractNode, "Enabled", loContract.Enabled)
      XMLUtil.SaveAttribute(loContractNode, "Margin", loContract.Margin)
      XMLUtil.SaveAttribute(loContractNode, "StrategyMargin", loContract.StrategyMargin)
      XMLUtil.SaveAttribute(loContractNode, "CustomerFee", loContract.CustomerFee)
      XMLUtil.SaveAttribute(loContractNode, "MemberFee", loContract.MemberFee)
      XMLUtil.SaveAttribute(loContractNode, "BlockExpiring", loContract.BlockExpiring)
      XMLUtil.SaveAttribute(loContractNode, "BlockExpiringCanOverride", loContract.BlockExpiringCanOverride)
      XMLUtil.SaveAttribute(loContractNode, "FixedMargin", loContract.FixedMargin)
      XMLUtil.SaveAttribute(loContractNode, "AutoLiquidate", AutoLiquidateDetails.ToInvariant(loContract.AutoLiquidate))
      XMLUtil.SaveAttribute(loContractNode, "ActiveMonth", ActiveMonthDetails.ToInvariant(loContract.ActiveMonth))
    Next

    Return loNode.OuterXml

  End Function

#End Region

#Region "Update Functions"

  ''' <summary>
  ''' Merges one contract message into Contracts. The method returns True when the contract is new
  ''' or when any of its setters stored a different value. The existing entry is found by
  ''' GenerateKey on the message's ExchangeID and ContractID.
  ''' </summary>
  Public Function Update(poMessage As MsgFirmContract) As Boolean

    Dim lbChanged As Boolean = False
    Dim loContract As Contract = Nothing

    ' ExchangeID and ContractID are not reassigned on a match, because the key already equals
    ' them.
    If Me.Contracts.TryGetValue(Contract.GenerateKey(poMessage.ExchangeID, poMessage.ContractID), loContract) Then
      loContract.ActiveMonth = poMessage.ActiveMonth
      loContract.AutoLiquidate = poMessage.AutoLiquidate
      loContract.BlockExpiring = poMessage.BlockExpiring
      loContract.BlockExpiringCanOverride = poMessage.BlockExpiringCanOverride
      loContract.CustomerFee = poMessage.CustomerFee
      ' Enabled is assigned only when the message's value is not ThreeState.Unknown; in that case
      ' the stored flag stays as it was.
      If Not (poMessage.Enabled = ThreeState.Unknown) Then loContract.Enabled = poMessage.Enabled
      loContract.FixedMargin = poMessage.FixedMargin
      loContract.Margin = poMessage.Margin
      loContract.MemberFee = poMessage.MemberFee
      loContract.StrategyMargin = poMessage.StrategyMargin
      ' Reports every change recorded since Changed was last cleared, then clears it so that the
      ' next Update reports only its own changes.
      lbChanged = loContract.Changed
      loContract.Changed = False
    Else
      ' A new contract starts with Enabled False, and it keeps that value when the message's
      ' Enabled is ThreeState.Unknown.
      loContract = New Contract
      loContract.ExchangeID = poMessage.ExchangeID
      loContract.ContractID = poMessage.ContractID
      loContract.ActiveMonth = poMessage.ActiveMonth
      loContract.AutoLiquidate = poMessage.AutoLiquidate
      loContract.BlockExpiring = poMessage.BlockExpiring
      loContract.BlockExpiringCanOverride = poMessage.BlockExpiringCanOverride
      loContract.CustomerFee = poMessage.CustomerFee
      If Not (poMessage.Enabled = ThreeState.Unknown) Then loContract.Enabled = poMessage.Enabled
      loContract.FixedMargin = poMessage.FixedMargin
      loContract.Margin = poMessage.Margin
      loContract.MemberFee = poMessage.MemberFee
      loContract.StrategyMargin = poMessage.StrategyMargin
      ' The setters above set Changed while populating, so it is cleared here; the result is True
      ' regardless, because an entry was added.
      loContract.Changed = False
      Me.Contracts(loContract.Key) = loContract
      lbChanged = True
    End If

    Return lbChanged

  End Function

  ''' <summary>
  ''' Same merge pattern for exchanges, keyed by exchange name; only Enabled can change on an
  ''' existing entry.
  ''' </summary>
  Public Function Update(poMessage As MsgFirmClearingExchange) As Boolean

    Dim lbChanged As Boolean = False
    Dim loExchange As ClearingExchange = Nothing

    If Me.ClearingExchanges.TryGetValue(poMessage.ClearingExchange, loExchange) Then
      loExchange.Enabled = poMessage.Enabled
      ' Taken before clearing, so it reflects whether this Enabled assignment or an earlier
      ' unreported one altered the entry.
      lbChanged = loExchange.Changed
      loExchange.Changed = False
    Else
      loExchange = New ClearingExchange
      loExchange.ClearingExchange = poMessage.ClearingExchange
      loExchange.Enabled = poMessage.Enabled
      loExchange.Changed = False
      Me.ClearingExchanges(poMessage.ClearingExchange) = loExchange
      ' Adding a new exchange always counts as a change, even though its Changed flag was just
      ' cleared.
      lbChanged = True
    End If

    Return lbChanged

  End Function

#End Region

End Class
