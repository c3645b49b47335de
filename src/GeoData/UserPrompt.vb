Namespace GeoData
    ''' <summary>
    ''' Questions put to the user of the calling application.
    ''' </summary>
    Friend Module UserPrompt
        ''' <summary>
        ''' Asks for another temp folder, starting at the current one, and stores the folder picked as
        ''' TempDirectory. False when the dialog is cancelled.
        ''' </summary>
        Friend Function SelectFolder() As Boolean
            Using dlg As New FolderBrowserDialog()
                dlg.SelectedPath = Win32Helper.GetSetting("TempDirectory")
                If dlg.ShowDialog() <> DialogResult.OK Then Return False
                Return Win32Helper.SetSetting("TempDirectory", dlg.SelectedPath)
            End Using
        End Function
    End Module
End Namespace
