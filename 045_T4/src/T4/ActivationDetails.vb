' Holds the parameters of one order activation (submit, cancel and expiry times or delays, market
' mode, price, volume, side, implied flag and queue flag) and converts them between four forms: a
' compact semicolon-delimited text keyed by an activation type, Newtonsoft JSON, labelled display
' lines, and ISerializable entries with short keys. The instance does not store its activation
' type, so each text and display method takes one and reads only the fields that type uses. A zero
' tick count on any date or delay means unset throughout, and wherever one of a time and its delay
' is chosen, the absolute time wins. Delays become absolute times relative to
' HighResolutionDateTime.Now, either through ApplyTimeSpans or, when the text form is read,
' through GetNonJSONDateTime.
#Region " Imports "

Imports System.Runtime.Serialization

Imports Newtonsoft.Json

#End Region

Namespace T4

	''' <summary>
	''' This class provides the details related to a given Activation Type <see cref="ActivationType"/>.
	''' For example if the Activation Type is <see cref="ActivationType.AtOrAboveTradeTicks"/> then a Price will
	''' be a more useful detail to have to determine the Activation.
	''' </summary>
	<Serializable>
	Public Class ActivationDetails
		Implements ISerializable

		''' <summary>
		''' The time at which an activation has been submitted to the exchange/market.
		''' </summary>
		Public SubmitTime As DateTime
		''' <summary>
		''' The delay from the triggered time at which an activation has been submitted to the exchange/market.
		''' </summary>
		Public SubmitDelay As TimeSpan
		''' <summary>
		''' The scheduled time for cancellation. This may be due to a custom Shutdown time in the 
		''' <see cref="ActivationSchedulerMapped"/>.
		''' </summary>
		Public CancelTime As DateTime
		''' <summary>
		''' Delay from cancel
		''' </summary>
		Public CancelDelay As TimeSpan
		''' <summary>
		''' Cancellation time for the activation rather than the underlying order. 
		''' </summary>
		Public ActCancelTime As DateTime
		''' <summary>
		''' Cancellation delay for the activation rather than the underlying order.
		''' </summary>
		Public ActCancelDelay As TimeSpan
		''' <summary>
		''' For a queued order, specifies the <see cref="MarketMode"/> on or after which the queued order is to be converted into a live order.
		''' </summary>
		Public Mode As MarketMode
		''' <summary>
		''' For a price based activation, specifies the price level to be tested for.
		''' </summary>
		Public Price? As Price
		''' <summary>
		''' For an at or above / below ticks price activation, specifies the volume available at that price or higher/lower.
		''' </summary>
		Public Volume As Integer
		''' <summary>
		''' If Activation Type is related to prices then this specifies the Prices we want to look at for the Price introduced with <see cref="Price"/>.
		''' </summary>
		Public BidOffer As BidOffer
		''' <summary>
		''' If BidOffer is set then implied orders are considered, 
		''' False will ignore implied orders at a particular price level.
		''' </summary>
		Public Implied As Boolean
		''' <summary>
		''' For a queued order this gives the level at which the order will be submitted to the market using the 
		''' <see cref="IOrderBook.SubLvl"/>. If Level 3 order submission is used, then this will value will have no effect.
		''' </summary>
		Public QueueSubmit As Boolean

		''' <summary>
		''' Copy constructor
		''' </summary>
		''' <param name="poDetails"></param>
		Public Sub New(poDetails As ActivationDetails)
			' Copies every field one by one; a Nothing argument gives an instance with all fields
			' at their defaults, the same as the parameterless constructor.
			If poDetails IsNot Nothing Then
				Mode = poDetails.Mode
				SubmitTime = poDetails.SubmitTime
				ActCancelTime = poDetails.ActCancelTime
				CancelTime = poDetails.CancelTime
				Price = poDetails.Price
				SubmitDelay = poDetails.SubmitDelay
				CancelDelay = poDetails.CancelDelay
				ActCancelDelay = poDetails.ActCancelDelay
				QueueSubmit = poDetails.QueueSubmit
				Volume = poDetails.Volume
				BidOffer = poDetails.BidOffer
				Implied = poDetails.Implied
			End If
		End Sub

		''' <summary>
		''' Leaves every field at its default, which the methods here read as unset: zero-tick dates
		''' and delays, a Nothing price, zero volume and False flags.
		''' </summary>
		Public Sub New()
			' Required for serialisation
		End Sub

		''' <inheritdoc />
		Public Overrides Function ToString() As String
			' Returns the JSON text from ToInvariant, so members still at their default values are
			' left out of the result.
			Return ToInvariant(Me)
		End Function

		''' <remarks>This is related to SIM only triggering, it should be optimised for speed.</remarks>
		Public Shared Function ToNonJSONFormat(penActivationType As ActivationType,
		                                        poActivationDetails As ActivationDetails,
		                                        poMarket As Price.IMarketConversion) As String
			' Field order per type: market mode gives mode;cancel; time gives submit;cancel; trade
			' ticks gives price;expire;cancel;[volume;]; ticks gives
			' price;expire;cancel;volume;side;implied; queues give queue;expire;cancel;. Other
			' types give an empty string. A time is written as "dd MMM yyyy HH:mm:ss", a delay as
			' its total seconds, and an unset pair as an empty field so later positions stay
			' fixed. The details must not be Nothing for any listed type.
			Dim lsValue As String = ""
			With poActivationDetails
				Select Case penActivationType
					Case ActivationType.OnMarketMode, ActivationType.TriggeredOnMarketMode
						lsValue = .Mode.ToString & ";"
						' Cancel time wins over cancel delay; for example a cancel delay of 90
						' seconds with no cancel time writes "<mode name>;90;", and with neither
						' set the result is "<mode name>;;".
						If .CancelTime.Ticks > 0 Then
							lsValue &= Format(.CancelTime, "dd MMM yyyy HH:mm:ss") & ";"
						ElseIf .CancelDelay.Ticks > 0 Then
							lsValue &= .CancelDelay.TotalSeconds & ";"
						Else
							lsValue &= ";"
						End If
					Case ActivationType.AtOrAfterTime, ActivationType.TriggeredAtOrAfterTime
						' With no submit time the delay's seconds are written even when zero, so
						' an all-default instance writes "0;;", which FromNonJSONFormat reads back
						' as a submit time equal to the moment it parses.
						If .SubmitTime.Ticks > 0 Then
							lsValue = Format(.SubmitTime, "dd MMM yyyy HH:mm:ss") & ";"
						Else
							lsValue &= .SubmitDelay.TotalSeconds & ";"
						End If
						If .CancelTime.Ticks > 0 Then
							lsValue &= Format(.CancelTime, "dd MMM yyyy HH:mm:ss") & ";"
						ElseIf .CancelDelay.Ticks > 0 Then
							lsValue &= .CancelDelay.TotalSeconds & ";"
						Else
							lsValue &= ";"
						End If
					Case ActivationType.AtOrAboveTradeTicks, ActivationType.AtOrBelowTradeTicks _
					     , ActivationType.TriggeredAtOrAboveTradeTicks,
					     ActivationType.TriggeredAtOrBelowTradeTicks
						' The price goes out as a rounded tick count through the market
						' conversion; a Nothing price is written as the tick count of a default
						' Price.
						lsValue = .Price.GetValueOrDefault.ToTicksRounded(poMarket).ToString & ";"
						If .ActCancelTime.Ticks > 0 Then
							lsValue &= Format(.ActCancelTime, "dd MMM yyyy HH:mm:ss") & ";"
						ElseIf .ActCancelDelay.Ticks > 0 Then
							lsValue &= .ActCancelDelay.TotalSeconds & ";"
						Else
							lsValue &= ";"
						End If
						If .CancelTime.Ticks > 0 Then
							lsValue &= Format(.CancelTime, "dd MMM yyyy HH:mm:ss") & ";"
						ElseIf .CancelDelay.Ticks > 0 Then
							lsValue &= .CancelDelay.TotalSeconds & ";"
						Else
							lsValue &= ";"
						End If
						' Unlike the bid/offer tick types, no empty placeholder is written for a
						' zero volume; the reader's upper-bound checks accept either length.
						If .Volume > 0 Then
							lsValue &= .Volume & ";"
						End If
					Case ActivationType.AtOrAboveTicks, ActivationType.AtOrBelowTicks _
					     , ActivationType.TriggeredAtOrAboveTicks, ActivationType.TriggeredAtOrBelowTicks
						lsValue = .Price.GetValueOrDefault.ToTicksRounded(poMarket).ToString & ";"
						If .ActCancelTime.Ticks > 0 Then
							lsValue &= Format(.ActCancelTime, "dd MMM yyyy HH:mm:ss") & ";"
						ElseIf .ActCancelDelay.Ticks > 0 Then
							lsValue &= .ActCancelDelay.TotalSeconds & ";"
						Else
							lsValue &= ";"
						End If
						If .CancelTime.Ticks > 0 Then
							lsValue &= Format(.CancelTime, "dd MMM yyyy HH:mm:ss") & ";"
						ElseIf .CancelDelay.Ticks > 0 Then
							lsValue &= .CancelDelay.TotalSeconds & ";"
						Else
							lsValue &= ";"
						End If
						' The volume field is always present here because side and implied follow
						' at the fixed positions 4 and 5.
						If .Volume > 0 Then
							lsValue &= .Volume & ";"
						Else
							lsValue &= ";"
						End If
						lsValue &= CInt(.BidOffer) & ";"
						' CInt of a Boolean gives -1 for True and 0 for False; for example 100
						' ticks, no expiry, a 60 second cancel delay, volume 5, side value 1 and
						' implied True gives "100;;60;5;1;-1;".
						lsValue &= CInt(.Implied) & ";"
					Case ActivationType.Queue, ActivationType.TriggeredQueue, ActivationType.PitFilledQueue
						' The queue flag is written as -1 or 0 in the same way; mode, price and
						' volume are not part of the queue form.
						lsValue = CInt(.QueueSubmit) & ";"
						If .ActCancelTime.Ticks > 0 Then
							lsValue &= Format(.ActCancelTime, "dd MMM yyyy HH:mm:ss") & ";"
						ElseIf .ActCancelDelay.Ticks > 0 Then
							lsValue &= .ActCancelDelay.TotalSeconds & ";"
						Else
							lsValue &= ";"
						End If
						If .CancelTime.Ticks > 0 Then
							lsValue &= Format(.CancelTime, "dd MMM yyyy HH:mm:ss") & ";"
						ElseIf .CancelDelay.Ticks > 0 Then
							lsValue &= .CancelDelay.TotalSeconds & ";"
						Else
							lsValue &= ";"
						End If
				End Select
			End With

			Return lsValue
		End Function

		''' <remarks>This is related to SIM only triggering, it should be optimised for speed.</remarks>
		Public Shared Function FromNonJSONFormat(penActivationType As ActivationType,
		                                          psActivationValue As String,
		                                          poMarket As Price.IMarketConversion) As ActivationDetails
			Dim larrDetails() As String
			' A trailing ";" leaves an empty last element, so "<mode>;;" splits into three items;
			' empty items read as unset times and a failed volume parse leaves zero, but field 0
			' must be present and valid for its type.
			larrDetails = Split(psActivationValue, ";")
			' Fields that the string does not carry stay at the defaults from the parameterless
			' constructor.
			Dim loDetails As New ActivationDetails
			With loDetails
				Select Case penActivationType
					Case ActivationType.AtOrAfterTime, ActivationType.TriggeredAtOrAfterTime
						' Field 0 holds either the written submit time or the submit delay
						' seconds, and both end up in SubmitTime; field 1 holds the cancel time or
						' cancel delay in the same way.
						.SubmitTime = GetNonJSONDateTime(larrDetails(0))
						If larrDetails.GetUpperBound(0) > 0 Then
							.CancelTime = GetNonJSONDateTime(larrDetails(1))
						End If
					Case ActivationType.OnMarketMode, ActivationType.TriggeredOnMarketMode
						' Accepts either the numeric enum value or its name, matched
						' case-insensitively; ToNonJSONFormat writes the name, and an unknown name
						' makes Enum.Parse throw.
						If IsNumeric(larrDetails(0)) Then
							.Mode = Convert.ToInt32(larrDetails(0))
						Else
							.Mode = [Enum].Parse(GetType(MarketMode), larrDetails(0), True)
						End If
						If larrDetails.GetUpperBound(0) > 0 Then
							.CancelTime = GetNonJSONDateTime(larrDetails(1))
						End If
					Case ActivationType.AtOrAboveTradeTicks, ActivationType.AtOrBelowTradeTicks _
					     , ActivationType.TriggeredAtOrAboveTradeTicks, ActivationType.TriggeredAtOrBelowTradeTicks
						' Field 0 is the tick count written by ToNonJSONFormat, turned back into a
						' Price through the same market conversion; expiry, cancel and volume
						' follow at fixed positions 1 to 3.
						.Price = T4.Price.FromTicks(poMarket, larrDetails(0))
						If larrDetails.GetUpperBound(0) > 0 Then
							.ActCancelTime = GetNonJSONDateTime(larrDetails(1))
						End If
						If larrDetails.GetUpperBound(0) > 1 Then
							.CancelTime = GetNonJSONDateTime(larrDetails(2))
						End If
						If larrDetails.GetUpperBound(0) > 2 Then
							' TryParse writes straight into the field, leaving zero when the text
							' is empty or not an integer.
							Integer.TryParse(larrDetails(3), .Volume)
						End If
					Case ActivationType.AtOrAboveTicks, ActivationType.AtOrBelowTicks _
					     , ActivationType.TriggeredAtOrAboveTicks, ActivationType.TriggeredAtOrBelowTicks
						.Price = T4.Price.FromTicks(poMarket, larrDetails(0))
						If larrDetails.GetUpperBound(0) > 0 Then
							.ActCancelTime = GetNonJSONDateTime(larrDetails(1))
						End If
						If larrDetails.GetUpperBound(0) > 1 Then
							.CancelTime = GetNonJSONDateTime(larrDetails(2))
						End If
						If larrDetails.GetUpperBound(0) > 2 Then
							Integer.TryParse(larrDetails(3), .Volume)
						End If
						If larrDetails.GetUpperBound(0) > 3 Then
							' Side and implied are read only when present, and their text must
							' then be an integer, since Convert.ToInt32 and CInt throw on an empty
							' or non-numeric field.
							.BidOffer = Convert.ToInt32(larrDetails(4))
						End If
						If larrDetails.GetUpperBound(0) > 4 Then
							' CBool(CInt(...)) maps any nonzero value, including the -1 written
							' for True, to True, and "0" to False.
							.Implied = CBool(CInt(larrDetails(5)))
						End If
					Case ActivationType.Queue, ActivationType.TriggeredQueue, ActivationType.PitFilledQueue
						' The queue flag is read with the same nonzero-is-True rule; field 0 must
						' be an integer here.
						.QueueSubmit = CBool(CInt(larrDetails(0)))
						If larrDetails.GetUpperBound(0) > 0 Then
							.ActCancelTime = GetNonJSONDateTime(larrDetails(1))
						End If
						If larrDetails.GetUpperBound(0) > 1 Then
							.CancelTime = GetNonJSONDateTime(larrDetails(2))
						End If
					Case Else
						' Types with no text form give Nothing rather than an empty instance, so
						' callers must check the result.
						Return Nothing
				End Select
			End With

			Return loDetails
		End Function

		''' <summary>
		''' Converts one time field of the text form into an absolute DateTime; IsDate and CDate
		''' follow the current culture, as do the Format calls that write the dates, so text written
		''' under one culture and read under another may parse differently or fall back to tick 0.
		''' </summary>
		Private Shared Function GetNonJSONDateTime(psDateTime As String) As DateTime
			If IsNumeric(psDateTime) Then
				' A numeric field is read as seconds from now and becomes an absolute time
				' at parse, so the delay fields are never set on read. For example, "30" parsed at
				' 10:00:00 gives 10:00:30. Text that is neither a date nor a number, such as an
				' empty field, gives tick 0, which every check in this class treats as unset.
				Return HighResolutionDateTime.Now.AddSeconds(Convert.ToDouble(psDateTime))
			ElseIf IsDate(psDateTime) Then
				' Tested after the number, since a fractional delay such as "1.5" also reads as a date.
				Return CDate(psDateTime)
			Else
				Return New DateTime(0)
			End If
		End Function

		''' <summary>
		''' Checks to see if any TimeSpans have been specified, in which case the time will be set at a future point relative
		''' to the current time.
		''' </summary>
		''' <param name="poDetails"></param>
		Public Shared Sub ApplyTimeSpans(poDetails As ActivationDetails)
			' A Nothing argument is ignored. Each delay becomes an absolute time only while its
			' matching time is still unset, and the delay is then zeroed so a second call cannot
			' shift the time again. For example a cancel delay of 5 minutes applied at 09:00:00
			' gives a cancel time of 09:05:00 and a zero delay; if a cancel time was already set,
			' both values stay as they are. Now is read separately for each of the three pairs.
			If poDetails IsNot Nothing Then
				With poDetails
					If .SubmitDelay.Ticks > 0 AndAlso .SubmitTime.Ticks = 0 Then
						.SubmitTime = HighResolutionDateTime.Now.Add(.SubmitDelay)
						.SubmitDelay = New TimeSpan(0)
					End If
					If .CancelDelay.Ticks > 0 AndAlso .CancelTime.Ticks = 0 Then
						.CancelTime = HighResolutionDateTime.Now.Add(.CancelDelay)
						.CancelDelay = New TimeSpan(0)
					End If
					If .ActCancelDelay.Ticks > 0 AndAlso .ActCancelTime.Ticks = 0 Then
						.ActCancelTime = HighResolutionDateTime.Now.Add(.ActCancelDelay)
						.ActCancelDelay = New TimeSpan(0)
					End If
				End With
			End If
		End Sub

		''' <summary>
		''' A Nothing argument gives an empty string. DefaultValueHandling.Ignore omits every member
		''' still at its default value, such as zero-tick dates, zero delays, a Nothing price and
		''' False flags, so the text carries only what was set.
		''' </summary>
		Public Shared Function ToInvariant(poDetails As ActivationDetails) As String
			If poDetails Is Nothing Then Return ""
			Dim lsSer = JsonConvert.SerializeObject(poDetails, Formatting.None,
			                                        New JsonSerializerSettings() With _
			                                        {
				                                        .DefaultValueHandling = DefaultValueHandling.Ignore
			                                        })
			
			Return lsSer
		End Function

		Public Shared Function FromInvariant(psDetails As String) As ActivationDetails
			' Blank or whitespace-only text gives Nothing; members absent from the JSON stay at
			' their defaults, which matches what ToInvariant leaves out.
			If String.IsNullOrWhiteSpace(psDetails) Then Return Nothing
			
			Dim loDet = JsonConvert.DeserializeObject(Of ActivationDetails)(psDetails)
			loDet = If(loDet Is Nothing, Nothing, CType(loDet, ActivationDetails))
			Return loDet
		End Function

		Public Shared Function ToDisplay(penActivationType As ActivationType,
		                                  poActivationDetails As ActivationDetails,
		                                  poMarket As Price.IMarketConversion,
		                                  Optional psLineDelimeter As String = "  ",
		                                  Optional psDelimeter As String = ": ",
		                                  Optional pbSuppressIneqDelim As Boolean = False) As String
			' Joins the lines from ToDisplayLines with psLineDelimeter, two spaces by default, so
			' a market mode activation with a 90 second cancel delay reads like "<Mode label>:
			' <mode>  <Cancel label>: 1 min 30 secs".
			Return Join(ToDisplayLines(penActivationType, poActivationDetails, poMarket,
			                           psDelimeter, pbSuppressIneqDelim).ToArray, psLineDelimeter)
		End Function

		'sytax: column name, delimeter, value, [line delimeter, column name, delimeter, value...] repeated
		Public Shared Function ToDisplayLines(penActivationType As ActivationType,
		                                      poActivationDetails As ActivationDetails,
		                                      poMarket As Price.IMarketConversion,
		                                      Optional psDelimeter As String = ": ",
		                                      Optional pbSuppressIneqDelim As Boolean = False) As List(Of String)
			' A Nothing details or a type with no case gives an empty list. Each triggered type
			' lists only its cancel line, while untriggered types add lines for their criteria;
			' within each time/delay pair the time is shown when set, otherwise the delay when
			' positive, otherwise no line. Labels are fetched by key through
			' ResourceManager.GetResourceString for this type.
			Dim lsLines As New List(Of String)

			If poActivationDetails IsNot Nothing Then
				Dim lsIneqDelim As String = " "
				' The separator before an inequality is psDelimeter unless suppressed, when it
				' becomes a single space, so a volume of 5 shows "<Volume label> >= 5" instead of
				' "<Volume label>: >= 5".
				If pbSuppressIneqDelim = False Then lsIneqDelim = psDelimeter
				With poActivationDetails
					Select Case penActivationType
						Case ActivationType.OnMarketMode
							lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Mode") & psDelimeter &
							            .Mode.ToString)
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
						Case ActivationType.TriggeredOnMarketMode
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
						Case ActivationType.AtOrAfterTime
							If .SubmitTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Time") & psDelimeter &
								            GetDateTimeSummary(.SubmitTime))
							Else
								' A Time line is always added; with neither submit time nor delay
								' set it shows the zero delay as "0 sec".
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Time") & psDelimeter &
								            GetTimeDelaySummary(.SubmitDelay))
							End If
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
						Case ActivationType.TriggeredAtOrAfterTime
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
						Case ActivationType.AtOrAboveTradeTicks, ActivationType.AtOrBelowTradeTicks
							' The operator follows the type, ">= " for the at-or-above type and
							' "<= " for the at-or-below one, with the price formatted by
							' T4.Price.ToDisplay for the market.
							lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Price") & lsIneqDelim &
							            If(penActivationType = ActivationType.AtOrAboveTradeTicks, ">= ", "<= ") &
							            T4.Price.ToDisplay(poMarket, .Price))
							If .ActCancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Expire") & psDelimeter &
								            GetDateTimeSummary(.ActCancelTime))
							ElseIf .ActCancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Expire") & psDelimeter &
								            GetTimeDelaySummary(.ActCancelDelay))
							End If
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
							If .Volume > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Volume") & lsIneqDelim &
								            ">= " &
								            .Volume)
							End If
						Case ActivationType.TriggeredAtOrAboveTradeTicks
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
						Case ActivationType.TriggeredAtOrBelowTradeTicks
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
						Case ActivationType.AtOrAboveTicks, ActivationType.AtOrBelowTicks
							' Here the label key is the name of the BidOffer value, so the line is
							' labelled by side rather than by the word Price.
							lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, .BidOffer.ToString) & lsIneqDelim &
							            If(penActivationType = ActivationType.AtOrAboveTicks, ">= ", "<= ") &
							            T4.Price.ToDisplay(poMarket, .Price))
							If .ActCancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Expire") & psDelimeter &
								            GetDateTimeSummary(.ActCancelTime))
							ElseIf .ActCancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Expire") & psDelimeter &
								            GetTimeDelaySummary(.ActCancelDelay))
							End If
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
							If .Volume > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Volume") & lsIneqDelim &
								            ">= " &
								            .Volume)
							End If
							' An implied flag of False, which is also the default, adds the
							' "Exclude Implied" line.
							If .Implied = False Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Exclude Implied"))
							End If
						Case ActivationType.TriggeredAtOrAboveTicks
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
						Case ActivationType.TriggeredAtOrBelowTicks
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
						Case ActivationType.Queue
							' The "Queued" label is shown without the QueueSubmit value; expiry
							' and cancel lines follow.
							lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Queued"))
							If .ActCancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Expire") & psDelimeter &
								            GetDateTimeSummary(.ActCancelTime))
							ElseIf .ActCancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Expire") & psDelimeter &
								            GetTimeDelaySummary(.ActCancelDelay))
							End If
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
						Case ActivationType.TriggeredQueue
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
						Case ActivationType.PitFilledQueue
							' Unlike Queue, no expiry line is shown here, although the text form
							' writes an expiry field for this type.
							lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Pit Filled Queued"))
							If .CancelTime.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetDateTimeSummary(.CancelTime))
							ElseIf .CancelDelay.Ticks > 0 Then
								lsLines.Add(ResourceManager.GetResourceString(poActivationDetails.GetType, "Cancel") & psDelimeter &
								            GetTimeDelaySummary(.CancelDelay))
							End If
					End Select
				End With
			End If
			Return lsLines
		End Function

		Private Shared Function GetDateTimeSummary(pdValue As Date) As String
			' Uses the same pattern as the text form, so fractions of a second are not shown.
			Return Format(pdValue, "dd MMM yyyy HH:mm:ss")
		End Function

		Private Shared Function GetTimeDelaySummary(poTimespan As TimeSpan) As String
			' Builds the text from the Hours, Minutes and Seconds components rather than totals,
			' so whole days and milliseconds drop out: 25 hours shows "1 hour ", and 1 hour 30
			' seconds shows "1 hour 30 secs". "0 sec" appears only when nothing else was written.
			Dim lsSinceDisplay As String = ""
			If poTimespan.Hours > 1 Then
				lsSinceDisplay = poTimespan.Hours & " hours "
			ElseIf poTimespan.Hours = 1 Then
				lsSinceDisplay = "1 hour "
			End If
			If poTimespan.Minutes > 1 Then
				lsSinceDisplay &= poTimespan.Minutes & " mins "
			ElseIf poTimespan.Minutes = 1 Then
				lsSinceDisplay &= "1 min "
			End If
			If poTimespan.Seconds > 1 Then
				lsSinceDisplay &= poTimespan.Seconds & " secs"
			ElseIf poTimespan.Seconds = 0 And lsSinceDisplay = "" Then
				lsSinceDisplay &= "0 sec"
			ElseIf poTimespan.Seconds = 1 Then
				lsSinceDisplay &= "1 sec"
			End If
			Return lsSinceDisplay
		End Function
#Region "Serialisation"

		Public Sub New(info As SerializationInfo,
		               context As StreamingContext)
			' Reads whatever entries are present by their short names; a missing entry leaves its
			' field at the default and unknown names are skipped. Dates are rebuilt from raw tick
			' counts, so their DateTimeKind comes back as Unspecified.
			For Each lItem As SerializationEntry In info
				Select Case lItem.Name
					Case "Mode"
						Mode = Convert.ToInt32(lItem.Value)
					Case "SubTm"
						SubmitTime = New DateTime(Convert.ToInt64(lItem.Value))
					Case "ActCnclTm"
						ActCancelTime = New DateTime(Convert.ToInt64(lItem.Value))
					Case "CnclTm"
						CancelTime = New DateTime(Convert.ToInt64(lItem.Value))
					Case "Prc"
						' The price travels as the string from T4.Price.ToInvariant and is rebuilt
						' with T4.Price.FromInvariant.
						Price = T4.Price.FromInvariant(Convert.ToString(lItem.Value))
					Case "SubtDl"
						SubmitDelay = New TimeSpan(Convert.ToInt64(lItem.Value))
					Case "CnclDl"
						CancelDelay = New TimeSpan(Convert.ToInt64(lItem.Value))
					Case "ActCnclDl"
						ActCancelDelay = New TimeSpan(Convert.ToInt64(lItem.Value))
					Case "QueSub"
						QueueSubmit = Convert.ToBoolean(lItem.Value)
					Case "Vol"
						Volume = Convert.ToInt32(lItem.Value)
					Case "BidOff"
						BidOffer = Convert.ToInt32(lItem.Value)
					Case "Imp"
						' "Imp" is written as the integer -1, and Convert.ToBoolean turns any
						' nonzero integer into True.
						Implied = Convert.ToBoolean(lItem.Value)
				End Select
			Next
		End Sub

		Public Sub GetObjectData(info As SerializationInfo,
		                         context As StreamingContext) Implements ISerializable.GetObjectData
			' Only non-default values are written, which keeps the entries few and matches the
			' constructor's defaults for missing names; dates and delays go out as tick counts,
			' and a negative volume or delay is dropped just like zero.
			If Mode <> 0 Then info.AddValue("Mode", CInt(Mode))
			If SubmitTime.Ticks > 0 Then info.AddValue("SubTm", SubmitTime.Ticks)
			If ActCancelTime.Ticks > 0 Then info.AddValue("ActCnclTm", ActCancelTime.Ticks)
			If CancelTime.Ticks > 0 Then info.AddValue("CnclTm", CancelTime.Ticks)
			If Price.HasValue Then info.AddValue("Prc", T4.Price.ToInvariant(Price))
			If SubmitDelay.Ticks > 0 Then info.AddValue("SubtDl", SubmitDelay.Ticks)
			If CancelDelay.Ticks > 0 Then info.AddValue("CnclDl", CancelDelay.Ticks)
			If ActCancelDelay.Ticks > 0 Then info.AddValue("ActCnclDl", ActCancelDelay.Ticks)
			If QueueSubmit Then info.AddValue("QueSub", QueueSubmit)
			If Volume > 0 Then info.AddValue("Vol", Volume)
			If BidOffer <> 0 Then info.AddValue("BidOff", CInt(BidOffer))
			If Implied = True Then info.AddValue("Imp", CInt(Implied))
		End Sub

#End Region

	End Class

End Namespace
