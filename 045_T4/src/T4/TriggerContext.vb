' Models a context that holds triggers, where each trigger holds actions, for serialization with
' Json.NET. Enums are written as their names, and empty lists are omitted.
' TriggerContext.AddTriggerAction finds or creates the trigger for a type, then delegates to
' Trigger.AddAction, which finds or creates the action. Repeated calls with the same types
' therefore return the existing objects instead of appending new ones. HasTriggerAction performs
' the matching read-only lookup.
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.Linq

Namespace T4
	Public Class Trigger
		<JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
		<DefaultValue(0)>
		Public Property TriggerType As TriggerType
			Get
				' InsufficiantMargin is never returned; the getter reports it as
				' InsufficientMargin, and the setter stores it that way.
				If meTriggerType = T4.TriggerType.InsufficiantMargin Then meTriggerType = T4.TriggerType.InsufficientMargin
				Return meTriggerType
			End Get
			Set(value As TriggerType)
				meTriggerType = value
				If meTriggerType = T4.TriggerType.InsufficiantMargin Then meTriggerType = T4.TriggerType.InsufficientMargin
			End Set
		End Property
		Private meTriggerType As TriggerType

		Public Property Actions As New List(Of TriggerAction)

		''' <summary>
		''' Json.NET finds this method by naming convention, so an empty Actions list is left out of
		''' the output.
		''' </summary>
		Public Function ShouldSerializeActions() As Boolean
			Return Me.Actions.Count > 0
		End Function

		Public Function AddAction(triggerActionType As TriggerActionType) As TriggerAction

			' Returns the first existing action of this type when there is one, so two calls with
			' the same type leave a single entry.
			Dim action As TriggerAction = Actions.Where(Function(a) a.ActionType = triggerActionType).FirstOrDefault()
			If action Is Nothing Then
				action = New TriggerAction() With {.ActionType = triggerActionType}
				Me.Actions.Add(action)
			End If
			Return action

		End Function

	End Class

	Public Class TriggerAction

		<JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
		<DefaultValue(0)>
		Public ActionType As TriggerActionType

	End Class

	Public Class TriggerContext

		<JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
		<DefaultValue(0)>
		Public ContextType As TriggerContextType

		Public Property Triggers As New List(Of Trigger)

		Public Function ShouldSerializeTriggers() As Boolean
			Return Me.Triggers.Count > 0
		End Function

		Public Function HasTriggerAction(triggerType As TriggerType, actionType As TriggerActionType) As Boolean

			Dim trigger As Trigger = Nothing
			Dim action As TriggerAction = Nothing

			' Only the first trigger with this type is searched. If there is none, action stays
			' Nothing and the result is False.
			trigger = Me.Triggers.Where(Function(t) t.TriggerType = triggerType).FirstOrDefault()
			If trigger IsNot Nothing Then
				action = trigger.Actions.Where(Function(a) a.ActionType = actionType).FirstOrDefault()
			End If

			Return action IsNot Nothing

		End Function

		Public Function AddTriggerAction(triggerType As TriggerType, triggerActionType As TriggerActionType) As TriggerAction
			Dim trigger As Trigger = Nothing
			trigger = Me.Triggers.Where(Function(t) t.TriggerType = triggerType).FirstOrDefault()
			If trigger Is Nothing Then
				trigger = New Trigger() With {.TriggerType = triggerType}
				Me.Triggers.Add(trigger)
			End If

			' Delegating keeps the find-or-create rule for actions in one method.
			Return trigger.AddAction(triggerActionType)

		End Function

	End Class

End Namespace
