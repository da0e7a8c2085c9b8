Imports System.IO
Imports System.Text.Json

Public NotInheritable Class AppSettingsStore
    ''' <summary>
    ''' Load and Save share these options; indentation affects only the written text.
    ''' </summary>
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions With {
        .WriteIndented = True
    }

    ''' <summary>
    ''' The private constructor allows no instances, so only the shared members are used.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Never throws: a missing file, a read error or malformed JSON all yield defaults, so callers
    ''' always get an instance that is not Nothing.
    ''' </summary>
    Public Shared Function Load(settingsPath As String) As AppSettings
        Try
            If Not File.Exists(settingsPath) Then
                Return New AppSettings()
            End If

            Dim loaded As AppSettings = JsonSerializer.Deserialize(Of AppSettings)(File.ReadAllText(settingsPath), JsonOptions)
            ' Deserialize returns Nothing when the file holds the JSON literal null.
            If loaded Is Nothing Then
                Return New AppSettings()
            End If

            NormalizeLegacyValues(loaded)
            Return loaded
        Catch
            Return New AppSettings()
        End Try
    End Function

    ''' <summary>
    ''' Unlike Load, errors from creating the directory or writing the file reach the caller.
    ''' </summary>
    Public Shared Sub Save(settingsPath As String, settings As AppSettings)
        Dim settingsDir As String = Path.GetDirectoryName(settingsPath)
        ' A bare file name has an empty directory part, so nothing is created and the path
        ' resolves against the current directory.
        If Not String.IsNullOrWhiteSpace(settingsDir) Then
            Directory.CreateDirectory(settingsDir)
        End If

        Dim payload As String = JsonSerializer.Serialize(settings, JsonOptions)
        File.WriteAllText(settingsPath, payload)
    End Sub

    Private Shared Sub NormalizeLegacyValues(settings As AppSettings)
        settings.RecordingDevice = NormalizeLegacyDeviceName(settings.RecordingDevice)
        settings.PlaybackDevice = NormalizeLegacyDeviceName(settings.PlaybackDevice)
    End Sub

    ''' <summary>
    ''' Compares without regard to case, so "(KHONG CO)" becomes "(Not available)"; any other name
    ''' passes through unchanged.
    ''' </summary>
    Private Shared Function NormalizeLegacyDeviceName(deviceName As String) As String
        If String.IsNullOrWhiteSpace(deviceName) Then
            Return "(None)"
        End If

        If String.Equals(deviceName, "(Khong dung)", StringComparison.OrdinalIgnoreCase) Then
            Return "(None)"
        End If

        If String.Equals(deviceName, "(Khong co)", StringComparison.OrdinalIgnoreCase) Then
            Return "(Not available)"
        End If

        If String.Equals(deviceName, "(Khong ho tro)", StringComparison.OrdinalIgnoreCase) Then
            Return "(Not supported)"
        End If

        Return deviceName
    End Function
End Class
