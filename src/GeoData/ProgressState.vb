Namespace GeoData
    Friend Module ProgressState
        ''' <summary>
        ''' This value is read once, when the module initializes. Later changes to
        ''' Settings.useProgress are not seen through this field.
        ''' </summary>
        Dim _useProgress As Boolean = SettingsModule.Settings.useProgress

        Dim _progressForm As FormSingleton = Nothing

        ''' <summary>
        ''' Shows a progress message in the dialog when the dialog is in use. Where no display can
        ''' be had, the dialog is left off for the rest of the process.
        ''' </summary>
        Friend Sub ShowProgress(ByVal sMsg As String, ByVal sTitle As String)
            If Not _useProgress Then Return
            Try
                If _progressForm Is Nothing Then _progressForm = FormSingleton.Instance
                _progressForm.Show(sMsg, sTitle)
            Catch ex As Exception
                _useProgress = False
            End Try
        End Sub

    End Module
End Namespace
