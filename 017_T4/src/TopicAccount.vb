''' <summary>
''' Binds a topic to one field of an Account and produces UpdateData only when that field's current
''' value differs from the value last sent. TryCreateTopic builds an instance and runs Init, which
''' parses the topic strings into an account number and field, and hands back Nothing when they are
''' rejected. Each later call to TryGetTopicUpdate takes an Account, picks one of its properties by
''' Field, and passes it to the TryCreateUpdateData overload matching that property's type. The
''' overloads share four last-value fields, so a value is reported once and then stays silent while
''' it repeats.
''' </summary>
Friend Class TopicAccount : Inherits Topic

#Region " Members "
	''' <summary>
	''' Last value sent for this topic, one field per kind of value. Nothing means nothing has been
	''' sent yet, so the first value of any kind produces an update. mdecLastValue is shared by the
	''' Integer, Decimal and DateTime overloads, and the DateTime overload stores ticks in it.
	''' </summary>
	Private mdecLastValue As Decimal? = Nothing
	Private mstrLastValue As String = Nothing
	Private mdblLastValue As Double? = Nothing
	Private mblnLastValue As Boolean? = Nothing
	''' <summary>
	''' Built by Init as category.number.field, for example Account.A1.Balance. It is set even when
	''' Init then fails, so a two-part input gives Account.. with both parts empty.
	''' </summary>
	Private mstrUniqueID As String
	''' <summary>
	''' Set True once Init has seen exactly three strings, even if the number or field is blank and
	''' Init returns False.
	''' </summary>
	Private mbSubscribed As Boolean
	''' <summary>
	''' Copied from the second string only when Init succeeds, so it stays Nothing for rejected
	''' input.
	''' </summary>
	Private mstrAccountNumber As String
#End Region 'Members

#Region " (De)Constructors "
	''' <summary>
	''' Protected, so apart from derived types, instances come only through TryCreateTopic, which
	''' ensures Init has run on each returned topic.
	''' </summary>
	Protected Sub New(topicid As Integer)
		MyBase.New(topicid)
	End Sub
#End Region

#Region " Initializer "
	''' <summary>
	''' The first string must be "Account". Only the three-part form (category, number, field) sets
	''' Subscribe and is accepted, and both parts must be non-blank. With any other count the number
	''' and field stay empty, and Init returns False.
	''' </summary>
	Protected Friend Overrides Function Init(strings As Array) As Boolean
		Dim success As Boolean = False
		' Everything below runs only when SetStrings accepts the array. The number and field are
		' later read back through Me.Strings rather than through the argument.
		Dim IsValid As Boolean = SetStrings(strings)
		If IsValid Then
			Dim strcategory As String = strings.GetValue(0).ToString()
			Dim strnumber As String = ""
			Dim strfield As String = ""
			If strcategory = "Account" Then
				Dim ValidSubscribe As Boolean = strings.Length = 3
				If strings.Length = 3 Then
					strnumber = Me.Strings.GetValue(1).ToString()
					strfield = Me.Strings.GetValue(2).ToString()
					mbSubscribed = True
					If String.IsNullOrWhiteSpace(strnumber) OrElse String.IsNullOrWhiteSpace(strfield) Then
						ValidSubscribe = False
					End If
				End If
				' Built before the validity check, so a rejected topic still has a UniqueID. With
				' number 123 and field PL, it is Account.123.PL.
				mstrUniqueID = strcategory + "." + strnumber + "." + strfield
				If ValidSubscribe Then
					mstrAccountNumber = strnumber
					' The field string is kept in mstrField only on success, together with the
					' account number.
					mstrField = strfield
					success = True
				End If
			End If
		End If
		Return success
	End Function

  'Gets a unique id for this topic
  Public Overrides ReadOnly Property UniqueID() As String
    Get
      Return mstrUniqueID
    End Get
  End Property

	Public ReadOnly Property Subscribe() As Boolean
		Get
			Return mbSubscribed
		End Get
	End Property

	Public ReadOnly Property AccountNumber() As String
		Get
			Return mstrAccountNumber
		End Get
	End Property

#End Region

#Region " Methods "

	''' <summary>
	''' The new instance is handed out only when Init succeeds. Otherwise topic is set to Nothing
	''' and the instance is dropped, so callers must test the Boolean or topic before use.
	''' </summary>
	Public Shared Function TryCreateTopic(TopicID As Integer, strings As Array, ByRef topic As TopicAccount) As Boolean
		Dim t4topic As TopicAccount = Nothing
		t4topic = New TopicAccount(TopicID)

		If t4topic.Init(strings) Then
			topic = t4topic
			Return True
		Else
			topic = Nothing
			Return False
		End If

	End Function

	''' <summary>
	''' Integer values share the Decimal cache: 5 is compared as 5D, so a later Decimal 5.0 on the
	''' same topic counts as unchanged. updatedata is cleared first, so a False result always means
	''' there is nothing to send.
	''' </summary>
	Private Function TryCreateUpdateData(topicid As Integer, value As Integer, ByRef updatedata As UpdateData) As Boolean
		updatedata = Nothing
		Dim result As Boolean = False
		If mdecLastValue.HasValue = False OrElse mdecLastValue.Value.Equals(CDec(value)) = False Then
			mdecLastValue = value
			updatedata = New UpdateData(topicid, value)
			result = True
		End If
		Return result
	End Function

	''' <summary>
	''' A Nothing value leaves both the cache and the output empty. A field that goes from a number
	''' to Nothing therefore sends no update and keeps its old cached number.
	''' </summary>
	Private Function TryCreateUpdateData(topicid As Integer, value As Double?, ByRef updatedata As UpdateData) As Boolean
		updatedata = Nothing
		Dim result As Boolean = False
		If value.HasValue Then
			If mdblLastValue.HasValue = False OrElse mdblLastValue.Value.Equals(value.Value) = False Then
				mdblLastValue = value
				updatedata = New UpdateData(topicid, value)
				result = True
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' Same rule as the nullable overload, for a plain Double. The comparison goes through Equals,
	''' which treats NaN as equal to NaN, so a repeated NaN is sent only once.
	''' </summary>
	Private Function TryCreateUpdateData(topicid As Integer, value As Double, ByRef updatedata As UpdateData) As Boolean
		updatedata = Nothing
		Dim result As Boolean = False
		If mdblLastValue.HasValue = False OrElse mdblLastValue.Equals(value) = False Then
			mdblLastValue = value
			updatedata = New UpdateData(topicid, value)
			result = True
		End If
		Return result
	End Function

	''' <summary>
	''' Nothing is skipped, as in the Double? overload. Decimal.Equals ignores scale, so 1.0
	''' followed by 1.00 sends only the first.
	''' </summary>
	Private Function TryCreateUpdateData(topicid As Integer, value As Decimal?, ByRef updatedata As UpdateData) As Boolean
		updatedata = Nothing
		Dim result As Boolean = False
		If value.HasValue Then
			If mdecLastValue.HasValue = False OrElse mdecLastValue.Value.Equals(value.Value) = False Then
				mdecLastValue = value
				updatedata = New UpdateData(topicid, value)
				result = True
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' Writes the same mdecLastValue cache as the Integer and DateTime overloads, so a value from
	''' any of them is compared against the others.
	''' </summary>
	Private Function TryCreateUpdateData(topicid As Integer, value As Decimal, ByRef updatedata As UpdateData) As Boolean
		updatedata = Nothing
		Dim result As Boolean = False
		If mdecLastValue.HasValue = False OrElse mdecLastValue.Value.Equals(value) = False Then
			mdecLastValue = value
			updatedata = New UpdateData(topicid, value)
			result = True
		End If
		Return result
	End Function

	''' <summary>
	''' DateTime.MinValue is treated like Nothing and sends nothing. Any other date is compared by
	''' its Ticks against mdecLastValue. Equal ticks leave through Exit Function with result still
	''' False and updatedata Nothing. A new date stores its ticks and sends the DateTime itself.
	''' </summary>
	Private Function TryCreateUpdateData(topicid As Integer, value As DateTime?, ByRef updatedata As UpdateData) As Boolean
		updatedata = Nothing
		Dim result As Boolean = False
		If value.HasValue Then
			If value.Value.Equals(DateTime.MinValue) = False Then
				'If dates are equal skip subsequent checks
				If mdecLastValue.HasValue Then
					Dim lastvalue As Decimal = mdecLastValue.Value
					If lastvalue.Equals(value.Value.Ticks) Then
						Exit Function
					End If
				End If
				mdecLastValue = value.Value.Ticks
				updatedata = New UpdateData(topicid, value)
				result = True
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' Nothing sends nothing. Otherwise only a change is sent: True, then False, then False sends
	''' two updates.
	''' </summary>
	Private Function TryCreateUpdateData(topicid As Integer, value As Boolean?, ByRef updatedata As UpdateData) As Boolean
		updatedata = Nothing
		Dim result As Boolean = False
		If value.HasValue = True Then
			If mblnLastValue.HasValue = False OrElse mblnLastValue.Value.Equals(value.Value) = False Then
				mblnLastValue = value.Value
				updatedata = New UpdateData(topicid, value)
				result = True
			End If
		End If
		Return result
	End Function

	''' <summary>
	''' Null, empty or whitespace strings are replaced by -- before comparing, so all blank forms
	''' collapse to one value. Once -- has been sent, an empty string sends nothing. String.Equals
	''' here is ordinal and case-sensitive.
	''' </summary>
	Private Function TryCreateUpdateData(topicid As Integer, value As String, ByRef updatedata As UpdateData) As Boolean
		updatedata = Nothing
		Dim result As Boolean = False
		If String.IsNullOrWhiteSpace(value) Then
			value = "--"
		End If
		If mstrLastValue Is Nothing OrElse mstrLastValue.Equals(value) = False Then
			mstrLastValue = value
			updatedata = New UpdateData(topicid, value)
			result = True
		End If
		Return result
	End Function

	''' <summary>
	''' While the account's last details request is incomplete, the request response is sent on
	''' every call and the caches are not touched. The first field value after completion is
	''' therefore compared against whatever was cached before. A Nothing account, or a Field
	''' matching no Case, returns False and leaves updatedata as the caller passed it, since only
	''' the TryCreateUpdateData overloads clear it.
	''' </summary>
	Public Function TryGetTopicUpdate(account As Account, ByRef updatedata As UpdateData) As Boolean
		Dim result As Boolean = False
		If account IsNot Nothing Then
			If account.LastDetailsRequestComplete = False Then
				updatedata = New UpdateData(TopicID, account.LastDetailsRequestResponse)
				result = True
			Else


				' Each property goes to the overload chosen at compile time from its declared
				' type. Changing a property's type on Account therefore changes which cache and
				' which comparison apply to that field.
				Select Case Field
					Case "Notifications"
						result = TryCreateUpdateData(TopicID, account.LastNotification, updatedata)
					Case "AccountID"
						result = TryCreateUpdateData(TopicID, account.AccountID, updatedata)
					Case "Name"
						result = TryCreateUpdateData(TopicID, account.Name, updatedata)
					Case "Number"
						result = TryCreateUpdateData(TopicID, account.AccountNumber, updatedata)
					Case "Balance"
						result = TryCreateUpdateData(TopicID, account.Balance, updatedata)
					Case "Margin"
						result = TryCreateUpdateData(TopicID, account.Margin, updatedata)
					Case "WorkingMargin"
						result = TryCreateUpdateData(TopicID, account.WorkingMargin, updatedata)
					Case "FilledMargin"
						result = TryCreateUpdateData(TopicID, account.FilledMargin, updatedata)
					Case "WorkingDelta"
						result = TryCreateUpdateData(TopicID, account.WorkingDelta, updatedata)
					Case "FilledDelta"
						result = TryCreateUpdateData(TopicID, account.FilledDelta, updatedata)
					Case "PL"
						result = TryCreateUpdateData(TopicID, account.PL, updatedata)
					Case "OvernightUPL"
						result = TryCreateUpdateData(TopicID, account.OvernightUPL, updatedata)
					Case "RPL"
						result = TryCreateUpdateData(TopicID, account.RPL, updatedata)
					Case "UPL"
						result = TryCreateUpdateData(TopicID, account.UPL, updatedata)

					Case "Status"
						' Status and Mode go through ToString, so they use the string cache and
						' its -- substitution.
						result = TryCreateUpdateData(TopicID, account.Status.ToString, updatedata)

					Case "Cash"
						result = TryCreateUpdateData(TopicID, account.Cash, updatedata)

					Case "NetEquity"
						result = TryCreateUpdateData(TopicID, account.NetEquity, updatedata)
					Case "MinBalance"
						result = TryCreateUpdateData(TopicID, account.MinBalance, updatedata)
					Case "LossLimitPercent"
						result = TryCreateUpdateData(TopicID, account.LossLimitPC, updatedata)
					Case "LossLimit"
						result = TryCreateUpdateData(TopicID, account.LossLimit, updatedata)
					Case "Firm"
						result = TryCreateUpdateData(TopicID, account.Firm, updatedata)
					Case "WarningMargin"
						result = TryCreateUpdateData(TopicID, account.WarningMargin, updatedata)
					Case "WarningPL"
						result = TryCreateUpdateData(TopicID, account.WarningPL, updatedata)
					Case "WarningLL"
						result = TryCreateUpdateData(TopicID, account.WarningLL, updatedata)
					Case "WarningSummary"
						result = TryCreateUpdateData(TopicID, account.WarningSummary, updatedata)
					Case "WarningWorst"
						result = TryCreateUpdateData(TopicID, account.WarningWorst, updatedata)

					Case "WarningThresholdMargin"
						result = TryCreateUpdateData(TopicID, account.WarningThresholdMargin, updatedata)
					Case "WarningThresholdPL"
						result = TryCreateUpdateData(TopicID, account.WarningThresholdPL, updatedata)
					Case "WarningThresholdLL"
						result = TryCreateUpdateData(TopicID, account.WarningThresholdLL, updatedata)
					Case "WarningThresholdWorst"
						result = TryCreateUpdateData(TopicID, account.WarningThresholdWorst, updatedata)

					Case "TotalWorkingOrders"
						result = TryCreateUpdateData(TopicID, account.TotalWorkingOrders, updatedata)
					Case "TotalWorkingQuantity"
						result = TryCreateUpdateData(TopicID, account.TotalWorkingQuantity, updatedata)
					Case "TotalDayBuys"
						result = TryCreateUpdateData(TopicID, account.TotalDayBuys, updatedata)
					Case "TotalDaySells"
						result = TryCreateUpdateData(TopicID, account.TotalDaySells, updatedata)
					Case "Mode"
						result = TryCreateUpdateData(TopicID, account.Mode.ToString, updatedata)
					Case "MaxPosition"
						result = TryCreateUpdateData(TopicID, account.MaxPosition, updatedata)
					Case "Premium"
						result = TryCreateUpdateData(TopicID, account.Premium, updatedata)

					Case "SettlementPL"
						result = TryCreateUpdateData(TopicID, account.SettlementPL, updatedata)
					Case "PLPercent"
						result = TryCreateUpdateData(TopicID, account.PLPercent, updatedata)
					Case "FeesAndCommissions"
						result = TryCreateUpdateData(TopicID, account.FeesAndCommissions, updatedata)
					Case "NetSettlementPL"
						result = TryCreateUpdateData(TopicID, account.NetSettlementPL, updatedata)
					Case "NetPL"
						result = TryCreateUpdateData(TopicID, account.NetPL, updatedata)
					Case "DayPL"
						result = TryCreateUpdateData(TopicID, account.DayPL, updatedata)
					Case "NetLiq"
						result = TryCreateUpdateData(TopicID, account.NetLiq, updatedata)
					Case "ImportedNetLiq"
						result = TryCreateUpdateData(TopicID, account.ImportedNetLiq, updatedata)
					Case "ImportedNetLiqDate"
						result = TryCreateUpdateData(TopicID, account.ImportedNetLiqDate, updatedata)
					Case "PrevImportedNetLiq"
						result = TryCreateUpdateData(TopicID, account.PrevImportedNetLiq, updatedata)
					Case "PrevImportedNetLiqDate"
						result = TryCreateUpdateData(TopicID, account.PrevImportedNetLiqDate, updatedata)
					Case "NetEquitySettle"
						result = TryCreateUpdateData(TopicID, account.NetEquitySettle, updatedata)
					Case "NetEquityMidPoint"
						result = TryCreateUpdateData(TopicID, account.NetEquityMidPoint, updatedata)
					Case "NetEquityTheo"
						result = TryCreateUpdateData(TopicID, account.NetEquityTheo, updatedata)
					Case "UPLPrevDayHeldSettleSettle"
						result = TryCreateUpdateData(TopicID, account.UPLPrevDayHeldSettleSettle, updatedata)
					Case "UPLCurDayHeldSettle"
						result = TryCreateUpdateData(TopicID, account.UPLCurDayHeldSettle, updatedata)
					Case "UPLTotalSettle"
						result = TryCreateUpdateData(TopicID, account.UPLTotalSettle, updatedata)
					Case "UPLPrevDayMidPrice"
						result = TryCreateUpdateData(TopicID, account.UPLPrevDayMidPrice, updatedata)
					Case "UPLCurDayMidPrice"
						result = TryCreateUpdateData(TopicID, account.UPLCurDayMidPrice, updatedata)
					Case "UPLTotalMidPrice"
						result = TryCreateUpdateData(TopicID, account.UPLTotalMidPrice, updatedata)
					Case "UPLPrevDayTheo"
						result = TryCreateUpdateData(TopicID, account.UPLPrevDayTheo, updatedata)
					Case "UPLCurDayTheo"
						result = TryCreateUpdateData(TopicID, account.UPLCurDayTheo, updatedata)
					Case "UPLTotalTheo"
						result = TryCreateUpdateData(TopicID, account.UPLTotalTheo, updatedata)
					' Same as the Notifications case above: both field names read
					' LastNotification.
					Case "Notification"
						result = TryCreateUpdateData(TopicID, account.LastNotification, updatedata)
					Case "NotificationIsImportant"
						result = TryCreateUpdateData(TopicID, account.LastImportant, updatedata)

				End Select
			End If
		End If
		Return result
	End Function
#End Region

End Class
