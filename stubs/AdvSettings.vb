' Stand-in for the maker's advanced settings assembly: it only carries the user settings file.
Namespace VELROLIXAdvancedSettings

    Public Class AdvSettings
        Public Property UserSettingsFile As String
    End Class

End Namespace
