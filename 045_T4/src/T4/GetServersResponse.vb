' Holds a server-list reply: the server time, endpoint URLs, sign-in methods, support and extra
' configuration maps, connection lists and upgrade details. The DefaultValue attributes and the
' ShouldSerialize functions let a serializer that follows that naming pattern omit members still
' at their defaults. Empty collections are left out, and NewVersion is written only when one of
' its fields differs from its declared default.
Namespace T4
Public Class GetServersResponse
    Public Sub New()
    End Sub

    Public UTCDate As DateTime
    <ComponentModel.DefaultValue("")> Public Url As String = ""
    <ComponentModel.DefaultValue("")> Public UrlQuoteStream As String = ""
    <ComponentModel.DefaultValue(SimpleSignInMethod.None)> Public SSIMethods As SimpleSignInMethod = SimpleSignInMethod.None
    Public Support As New Dictionary(Of String, String)
    Public ExConfig As New Dictionary(Of String, String)
    Public Connections As New List(Of GetServersResponse.ServerConnection)
    Public ChartDataConnections As New List(Of GetServersResponse.ServerConnection)
    Public NewVersion As New Version
    <ComponentModel.DefaultValue("")> Public Message As String = ""
    <ComponentModel.DefaultValue("")> Public SystemStatus As String = ""

    Public Function ShouldSerializeSupport() As Boolean
        Return Support.Count > 0
    End Function

    Public Function ShouldSerializeConnections() As Boolean
        Return Connections.Count > 0
    End Function

    Public Function ShouldSerializeChartDataConnections() As Boolean
        Return ChartDataConnections.Count > 0
    End Function

    ''' <summary>
    ''' Reflects over Version's public fields and compares each value with its DefaultValue
    ''' attribute, skipping fields without one. For example, a Version whose URL is "x" returns
    ''' True, while one with every field "" returns False; a field set to Nothing also counts as
    ''' differing.
    ''' </summary>
    Public Function ShouldSerializeNewVersion() As Boolean
        Dim lFields As Reflection.FieldInfo() = NewVersion.GetType.GetFields
        For Each lField As Reflection.FieldInfo In lFields
            Dim lDefaultValue As ComponentModel.DefaultValueAttribute = CType(Reflection.CustomAttributeExtensions.GetCustomAttribute(lField, GetType(ComponentModel.DefaultValueAttribute)), ComponentModel.DefaultValueAttribute)
            If Not lDefaultValue Is Nothing Then
                If Not lDefaultValue.Value.Equals(lField.GetValue(NewVersion)) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Function ShouldSerializeExConfig() As Boolean
        Return ExConfig.Count > 0
    End Function

    ''' <summary>
    ''' Every field starts at "" and declares a matching DefaultValue of "", which
    ''' ShouldSerializeNewVersion depends on to detect changes.
    ''' </summary>
    Public Class Version
        <ComponentModel.DefaultValue("")> Public URL As String = ""
        <ComponentModel.DefaultValue("")> Public UpgradeURL As String = ""
        <ComponentModel.DefaultValue("")> Public BetaURL As String = ""
        <ComponentModel.DefaultValue("")> Public LatestVersion As String = ""
        <ComponentModel.DefaultValue("")> Public BetaLatestVersion As String = ""
        <ComponentModel.DefaultValue("")> Public ch As String = ""
        <ComponentModel.DefaultValue("")> Public MinVersion As String = ""

    End Class

    ''' <summary>
    ''' Connection settings are held as strings, so Timer and MaxPendingHeartbeats are not parsed
    ''' here.
    ''' </summary>
    Public Class ServerConnection
        <ComponentModel.DefaultValue("")> Public HostAddress As String = ""
        <ComponentModel.DefaultValue("")> Public Type As String = ""
        <ComponentModel.DefaultValue("")> Public Timer As String = ""
        <ComponentModel.DefaultValue("")> Public MaxPendingHeartbeats As String = ""
        <ComponentModel.DefaultValue("")> Public InternetProvider As String = ""

    End Class
End Class
End Namespace
