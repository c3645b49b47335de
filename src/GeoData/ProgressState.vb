Namespace GeoData
    Friend Module ProgressState
        ''' <summary>
        ''' This value is read once, when the module initializes. Later changes to
        ''' Settings.useProgress are not seen through this field.
        ''' </summary>
        Dim _useProgress As Boolean = SettingsModule.Settings.useProgress

        Dim _progressForm As FormSingleton = Nothing

    End Module
End Namespace
