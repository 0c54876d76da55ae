Imports System.Reflection
Imports System.ComponentModel
Imports Newtonsoft.Json

Namespace T4

''' <summary>
''' Utility class managing Serializing and Deserializing with JSon
''' </summary>
Public Class JsonUtil
  ''' <summary>Tests if any property on a class that has a [Default] Attibute 
  ''' has a differernt value than it's default value</summary>
  ''' <param name="obj">Object to check</param>
  ''' <returns>
  ''' True - Some property on the object has a value differernt to it's default attribute 
  ''' False - All Properties have their default value
  ''' </returns>
  Public Shared Function ShouldSerializeProperties(obj As Object) As Boolean
    ' Public properties only. Properties without DefaultValueAttribute are not considered.
    For Each pi In obj.GetType().GetProperties()
      Dim da = pi.GetCustomAttribute(Of DefaultValueAttribute)()
      If da IsNot Nothing Then
        Dim lvDefault = da.Value
        Dim lvValue = pi.GetValue(obj)
        ' A null value never counts as different. A non-null value counts when the default is null
        ' or Equals fails. Equals compares boxed types, so a default of Integer 0 never matches a
        ' Long property holding 0.
        If lvValue IsNot Nothing AndAlso If(Not lvDefault?.Equals(lvValue), True) Then
          Return True
        End If
      End If
    Next pi
    Return False
  End Function

  ''' <summary>Convert an object to a string JSon</summary>
  ''' <param name="obj">Object to return as a string</param>
  ''' <returns>String containing Json, e.g. {&amp;quot;Name&amp;quot;:&amp;quot;value&amp;quot;}</returns>
  ''' <remarks>
  ''' Discards the following values
  ''' 1) Null values
  ''' 2) Values exactly matching the Default Attribute
  ''' </remarks>
  Public Shared Function ToJSON(obj As Object) As String
    If obj Is Nothing Then
      ' Nothing gives "{}" rather than the serializer's "null".
      Return "{}"
    End If
    Dim settings As New JsonSerializerSettings()
    settings.Formatting = Formatting.None
    settings.NullValueHandling = NullValueHandling.Ignore
    ' IgnoreAndPopulate leaves out members equal to their DefaultValue, or to the type default
    ' when there is none.
    settings.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate
    Return JsonConvert.SerializeObject(obj, settings)
  End Function

  ''' <summary>
  ''' Return a string version of the object including defautl valued items 
  ''' if all other items are discarded
  ''' </summary>
  ''' <param name="obj">Object to return as a string</param>
  ''' <returns>
  ''' String containing Json, e.g. {&amp;quot;Name&amp;quot;:&amp;quot;value&amp;quot;}
  ''' </returns>
  ''' <remarks>
  ''' Discards the following values
  ''' 1) Null values
  '''
  ''' Values exactly matching the Default Attribute will be included if all other 
  ''' values are discarded
  ''' </remarks>
  Public Shared Function ToJSON_ShowAllIfDefaults(obj As Object) As String
    Dim settings As New JsonSerializerSettings With {
        .Formatting = Formatting.Indented,
        .NullValueHandling = NullValueHandling.Ignore,
        .DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate
    }

    Dim s As String = JsonConvert.SerializeObject(obj, settings)
    ' The second pass runs only when every member was dropped. A null obj serializes as "null" and
    ' is not retried.
    If s = "{}" Then
      ' Populate writes default-valued members as well. Null members are still left out.
      settings.DefaultValueHandling = DefaultValueHandling.Populate
      s = JsonConvert.SerializeObject(obj, settings)
    End If
    Return s
  End Function


  ''' <summary>Convert an object to an Indented string JSon</summary>
  ''' <param name="obj">Object to return as a string</param>
  ''' <returns>String containing Json, e.g. {&amp;quot;Name&amp;quot;:&amp;quot;value&amp;quot;}</returns>
  ''' <remarks>
  ''' Discards the following values
  ''' 1) Null values
  ''' 2) Values exactly matching the Default Attribute
  ''' </remarks>
  Public Shared Function ToJSON_Indented(obj As Object) As String
    Dim settings As New JsonSerializerSettings With {
       .Formatting = Formatting.Indented,
        .NullValueHandling = NullValueHandling.Ignore,
       .DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate
    }
    Return JsonConvert.SerializeObject(obj, settings)
  End Function

  ''' <summary>Convert an object to an Indented string JSon</summary>
  ''' <param name="obj">Object to return as a string</param>
  ''' <returns>String containing Json, e.g. {&amp;quot;Name&amp;quot;:&amp;quot;value&amp;quot;}</returns>
  ''' <remarks>
  ''' Discards the following values
  ''' 1) Null values
  ''' These values are included
  ''' 1) Values exactly matching the Default Attribute
  ''' </remarks>
  Public Shared Function ToJSON_IndentedShowDefaults(obj As Object) As String
    Dim settings As New JsonSerializerSettings With {
      .Formatting = Formatting.Indented,
      .NullValueHandling = NullValueHandling.Ignore,
      .DefaultValueHandling = DefaultValueHandling.Populate
    }
    Return JsonConvert.SerializeObject(obj, settings)
  End Function


  ''' <summary>Convert an object from a string JSon to an object</summary>
  ''' <typeparam name="T">Type to convert to</typeparam>
  ''' <param name="json">Json string to convert</param>
  ''' <returns>Object</returns>
  Public Shared Function FromJSON(Of T)(json As String) As T
    Try
      Dim settings As New JsonSerializerSettings
      settings.Formatting = Formatting.None
      settings.NullValueHandling = NullValueHandling.Ignore
      settings.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate
      Return JsonConvert.DeserializeObject(Of T)(json, settings)
    Catch ex As Exception
      Tracing.ErrorTrace($"{NameOf(JsonUtil)}::{NameOf(FromJSON)} Error: {ex.ToString()}")
      ' Any parse error is traced and gives Nothing (0 for numeric T), which callers cannot tell
      ' apart from a JSON "null".
      Return Nothing
    End Try
  End Function

End Class

End Namespace
