' Writes chosen or all My.Settings values to an indented JSON object keyed by setting name, and
' reads such a file back into the settings. Export turns a StringCollection into a list of strings
' and any non-IConvertible value into its TypeConverter's invariant text through ToExportValue.
' Import parses each entry as a JsonElement, and ConvertJsonElement turns it back into the
' setting's PropertyType, falling back to ConvertValue. Each import variant assigns values first
' and calls My.Settings.Save once at the end.
Imports System.Configuration
Imports System.IO
Imports System.Text.Json

Public NotInheritable Class SettingsHelper
    ''' <summary>
    ''' Private constructor: only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub


    Public Shared Sub ExportSelectedSettings(filePath As String, ParamArray settingNames() As String)
        ' Keys ignore case, so names differing only in case share one entry and a repeated name
        ' overwrites its value.
        Dim exportData As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        For Each settingName In settingNames
            ' An unknown name throws before the file is written, so a bad list produces no file.
            If My.Settings.Properties(settingName) Is Nothing Then
                Throw New ArgumentException($"Setting '{settingName}' findes ikke.", NameOf(settingNames))
            End If

            Dim value = My.Settings(settingName)
            If TypeOf value Is System.Collections.Specialized.StringCollection Then
                exportData(settingName) = DirectCast(value, System.Collections.Specialized.StringCollection).Cast(Of String)().ToList()
            Else
                exportData(settingName) = ToExportValue(value)
            End If
        Next

        Dim json = JsonSerializer.Serialize(exportData, New JsonSerializerOptions With {.WriteIndented = True})
        File.WriteAllText(filePath, json)
    End Sub

    Public Shared Sub ImportSelectedSettings(filePath As String, ParamArray settingNames() As String)
        Dim json = File.ReadAllText(filePath)
        ' The deserialized dictionary uses the default case-sensitive comparer, so keys must match
        ' setting names exactly; a file holding JSON null returns early with nothing saved.
        Dim importedValues = JsonSerializer.Deserialize(Of Dictionary(Of String, JsonElement))(json)

        If importedValues Is Nothing Then Return

        For Each settingName In settingNames
            Dim setting = My.Settings.Properties(settingName)
            If setting Is Nothing Then
                ' Throwing here skips Save, but settings assigned earlier in the loop keep their
                ' new values in memory.
                Throw New ArgumentException($"Setting '{settingName}' findes ikke.", NameOf(settingNames))
            End If

            ' Names absent from the file keep their current values.
            If importedValues.ContainsKey(settingName) Then
                My.Settings(settingName) = ConvertJsonElement(importedValues(settingName), setting.PropertyType)
            End If
        Next

        My.Settings.Save()
    End Sub

    Public Shared Sub ExportAllSettings(filePath As String)
        Dim exportData As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ' Walks every defined setting, so the file mirrors the whole settings set.
        For Each setting As SettingsProperty In My.Settings.Properties
            Dim value = My.Settings(setting.Name)
            If TypeOf value Is System.Collections.Specialized.StringCollection Then
                exportData(setting.Name) = DirectCast(value, System.Collections.Specialized.StringCollection).Cast(Of String)().ToList()
            Else
                exportData(setting.Name) = ToExportValue(value)
            End If
        Next

        Dim json = JsonSerializer.Serialize(exportData, New JsonSerializerOptions With {.WriteIndented = True})
        File.WriteAllText(filePath, json)
    End Sub

    Public Shared Sub ImportAllSettings(filePath As String)
        Dim json = File.ReadAllText(filePath)
        Dim importedValues = JsonSerializer.Deserialize(Of Dictionary(Of String, JsonElement))(json)

        If importedValues Is Nothing Then Return

        For Each kvp In importedValues
            Dim setting = My.Settings.Properties(kvp.Key)
            ' Keys in the file that name no setting are ignored.
            If setting IsNot Nothing Then
                My.Settings(kvp.Key) = ConvertJsonElement(kvp.Value, setting.PropertyType)
            End If
        Next

        My.Settings.Save()
    End Sub

    Public Shared Sub ImportMatchingSettings(filePath As String)
        Dim json = File.ReadAllText(filePath)
        Dim importedValues = JsonSerializer.Deserialize(Of Dictionary(Of String, JsonElement))(json)

        If importedValues Is Nothing Then Return

        ' Driven by the defined settings rather than the file's keys; each setting the file
        ' contains is applied and extra keys are ignored.
        For Each setting As SettingsProperty In My.Settings.Properties
            If importedValues.ContainsKey(setting.Name) Then
                My.Settings(setting.Name) = ConvertJsonElement(importedValues(setting.Name), setting.PropertyType)
            End If
        Next

        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' A structured value such as a Color, Size or TimeSpan is written as its TypeConverter's
    ''' invariant text, which ConvertValue reads back; any other value is written as it is.
    ''' </summary>
    Private Shared Function ToExportValue(value As Object) As Object
        ' E.g. a TimeSpan of 90 minutes is not IConvertible and is exported as "01:30:00"; a
        ' String, Integer or Boolean passes through unchanged.
        If value IsNot Nothing AndAlso Not TypeOf value Is IConvertible Then
            Return System.ComponentModel.TypeDescriptor.GetConverter(value).ConvertToInvariantString(value)
        End If
        Return value
    End Function

    Private Shared Function ConvertJsonElement(element As JsonElement, targetType As Type) As Object
        ' A JSON null becomes Nothing whatever the target type.
        If element.ValueKind = JsonValueKind.Null Then Return Nothing

        If targetType Is GetType(System.Collections.Specialized.StringCollection) Then
            Dim collection As New System.Collections.Specialized.StringCollection()
            ' Requires a JSON array, and GetString throws for an item that is neither a string nor
            ' null.
            For Each item In element.EnumerateArray()
                collection.Add(item.GetString()) ' string, Nothing håndteres
            Next
            Return collection
        ElseIf targetType Is GetType(String) Then
            Return element.GetString() ' returnerer Nothing ved null
        ElseIf targetType Is GetType(Boolean) Then
            Return element.GetBoolean()
        ElseIf targetType Is GetType(Integer) Then
            ' GetInt32 throws for a non-number or a value outside Integer range, e.g. 3000000000.
            Return element.GetInt32()
        ElseIf targetType Is GetType(Decimal) Then
            Return element.GetDecimal()
        Else
            ' Other types receive the element's text: the unquoted value of a JSON string,
            ' otherwise the raw JSON, e.g. 1.5 for a Double.
            Return ConvertValue(element.ToString(), targetType)
        End If
    End Function
    Private Shared Function ConvertValue(value As Object, targetType As Type) As Object
        If value Is Nothing Then Return Nothing

        ' A value already of the target type, such as text for a String target, is returned as is.
        If targetType.IsInstanceOfType(value) Then Return value

        If targetType Is GetType(System.Collections.Specialized.StringCollection) Then
            ' Only a sequence of strings is accepted here; anything else throws
            ' InvalidCastException.
            Dim strings = TryCast(value, IEnumerable(Of String))
            If strings Is Nothing Then
                Throw New InvalidCastException("Vaerdien kan ikke konverteres til StringCollection.")
            End If

            Dim collection As New System.Collections.Specialized.StringCollection()
            collection.AddRange(strings.ToArray())
            Return collection
        End If

        ' Types that are not IConvertible are read from the invariant text their TypeConverter gave
        ' on export.
        If Not GetType(IConvertible).IsAssignableFrom(targetType) Then
            Return System.ComponentModel.TypeDescriptor.GetConverter(targetType).ConvertFromInvariantString(CStr(value))
        End If

        ' JSON text is invariant, so it is parsed with the invariant culture. Throws
        ' InvalidCastException when no conversion exists and FormatException for text that cannot
        ' be parsed.
        Return Convert.ChangeType(value, targetType, System.Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
