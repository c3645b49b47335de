Namespace GeoData
    Friend Module Win32Helper
        ''' <summary>
        ''' 4194304 bytes is 4 MiB (4 × 1024 × 1024).
        ''' </summary>
        Public Const BufferLimit As Integer = 4194304
        Public ErrorCount As Integer
        ''' <summary>
        ''' Serves both as the fallback corner and as the inset added to a window's corner in
        ''' GetWindowPosition, so a window whose top-left is at 100,200 gives a dialog corner of
        ''' 150,250.
        ''' </summary>
        Private Const DefaultOffset As Integer = 50

        ''' <summary>
        ''' Win32 GetWindowRect returns nonzero on success and zero on failure, and writes the
        ''' window's screen rectangle into rect through the ByRef parameter.
        ''' </summary>
        Declare Function GetWindowRect Lib "user32.dll" Alias "GetWindowRect"(ByVal hWnd As Integer,
                                                         ByRef rect As WindowRect) As Integer

        ''' <summary>
        ''' Supplies the desktop's handle when GetWindowPosition is passed 0, so that a 0 handle
        ''' measures the whole desktop.
        ''' </summary>
        Private Declare Function GetDesktopWindow Lib "user32.dll" Alias "GetDesktopWindow"() As Integer

        Public DefaultDelay As Integer = 2000

        ''' <summary>
        ''' The field order Left, Top, Right, Bottom matches the Win32 RECT layout that
        ''' GetWindowRect fills.
        ''' </summary>
        Public Structure WindowRect
            ''' <summary>
            ''' A VB Structure is laid out sequentially by default, so these four Integers are
            ''' marshaled in declaration order; reordering or adding fields would misplace the
            ''' values GetWindowRect writes.
            ''' </summary>
            Public Left As Integer
            Public Top As Integer
            Public Right As Integer
            Public Bottom As Integer
        End Structure

        ''' <summary>
        ''' Module fields live for the whole process, so every SetSetting call is visible to later
        ''' GetSetting and LogFilePath calls; keys use the default case-sensitive string comparer.
        ''' </summary>
        Private _settings As New Dictionary(Of String, String)

        ''' <summary>
        ''' Speaks to the caller: the message goes to standard output, after its title when there is
        ''' one. A progress message also goes to the progress dialog when that is in use.
        ''' </summary>
        Friend Function ShowMessage(ByVal sMsg As String, ByVal sTitle As String, ByVal bProgress As Boolean) As Boolean
            ' VB's = treats Nothing as equal to "", so a Nothing title also prints the bare
            ' message.
            If sTitle = "" Then
                Console.WriteLine(sMsg)
            Else
                Console.WriteLine(sTitle & ": " & sMsg)
            End If
            ' The console line is written first, and the progress dialog receives the same message
            ' and title only when bProgress is set.
            If bProgress Then ProgressState.ShowProgress(sMsg, sTitle)
            ' Always True, so callers cannot learn from the result whether anything was shown.
            Return True
        End Function

        ''' <summary>
        ''' This and the six functions below it forward unchanged to ShowMessage, so a change there
        ''' alters all seven.
        ''' </summary>
        Friend Function LogMessage(ByVal sMsg As String, ByVal sTitle As String, ByVal bProgress As Boolean) As Boolean
            Return ShowMessage(sMsg, sTitle, bProgress)
        End Function

        Friend Function DispMsg(ByVal sMsg As String, ByVal sTitle As String, ByVal bProgress As Boolean) As Boolean
            Return ShowMessage(sMsg, sTitle, bProgress)
        End Function

        Friend Function ReportMessage(ByVal sMsg As String, ByVal sTitle As String, ByVal bProgress As Boolean) As Boolean
            Return ShowMessage(sMsg, sTitle, bProgress)
        End Function

        Friend Function EchoMsgtoCaller(ByVal sMsg As String, ByVal sTitle As String, ByVal bProgress As Boolean) As Boolean
            Return ShowMessage(sMsg, sTitle, bProgress)
        End Function

        Friend Function subLogWriter(ByVal sMsg As String, ByVal sTitle As String, ByVal bProgress As Boolean) As Boolean
            Return ShowMessage(sMsg, sTitle, bProgress)
        End Function

        Friend Function AddHistoryMessage(ByVal sMsg As String, ByVal sTitle As String, ByVal bProgress As Boolean) As Boolean
            Return ShowMessage(sMsg, sTitle, bProgress)
        End Function

        Friend Function AppProgressMsgAdd(ByVal sMsg As String, ByVal sTitle As String, ByVal bProgress As Boolean) As Boolean
            Return ShowMessage(sMsg, sTitle, bProgress)
        End Function

        Friend Function GetLineBreak() As String
            Return Environment.NewLine
        End Function

        ''' <summary>
        ''' Environment.NewLine is CR LF on Windows but LF alone on Unix-like systems, despite this
        ''' function's name.
        ''' </summary>
        Friend Function SysCrLf() As String
            Return GetLineBreak()
        End Function

        ''' <summary>
        ''' GDAL's last error message, if any, followed by a line break.
        ''' </summary>
        Friend Function GetLastErrorMessage() As String
            Dim sErr As String = OSGeo.GDAL.Gdal.GetLastErrorMsg()
            ' With no pending GDAL message, only the line break comes back, so appending the
            ' result to a caller's text never leaves a dangling space.
            If String.IsNullOrEmpty(sErr) Then Return GetLineBreak()
            ' The leading space lets callers append the result directly. For example, "Open
            ' failed" & GetLastErrorMessage() becomes "Open failed", a space, GDAL's message and a
            ' line break.
            Return " " & sErr & GetLineBreak()
        End Function

        ''' <summary>
        ''' GetErrorDetail, GetErrorDetails and GetErrorText all return exactly what
        ''' GetLastErrorMessage returns.
        ''' </summary>
        Friend Function GetErrorDetail() As String
            Return GetLastErrorMessage()
        End Function

        Friend Function GetErrorDetails() As String
            Return GetLastErrorMessage()
        End Function

        Friend Function GetErrorText() As String
            Return GetLastErrorMessage()
        End Function

        Friend Function GetStackTrace() As String
            ' The line break puts the trace on its own line when appended to other text;
            ' Environment.StackTrace includes this method's own frame.
            Return GetLineBreak() & Environment.StackTrace
        End Function

        ''' <summary>
        ''' The operation log: one tab-separated line per finished run, in the temp directory.
        ''' </summary>
        Friend Function LogFilePath() As String
            ' The directory comes from GetSetting, so a custom location takes effect only after
            ' SetSetting("TempDirectory", ...); otherwise the file goes in the system temp folder.
            Return IO.Path.Combine(GetSetting("TempDirectory"), "PelmeVik.log")
        End Function

        Friend Function LogOperation(ByVal sFunction As String, ByVal sInput As String, ByVal sOutput As String,
                                     Optional ByVal sStatus As String = "", Optional ByVal sParameters As String = "",
                                     Optional ByVal sOther As String = "") As Boolean
            Try
                ' Each row holds seven columns in this order. The "s" format gives a sortable
                ' local timestamp without a time zone, such as 2000-01-31T13:05:09. AppendAllText
                ' creates the file when missing but not its directory.
                IO.File.AppendAllText(LogFilePath(), String.Join(vbTab, New String() {Date.Now.ToString("s"), sFunction, sInput,
                                      sOutput, sStatus, sParameters, sOther}) & Environment.NewLine)
                Return True
            Catch ex As Exception
                ' Any failure, such as a missing directory, a locked file or denied access, is
                ' swallowed, and False is the only sign of it.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' This and the seven functions below it pass all six arguments unchanged to LogOperation,
        ''' including the optional ones, which default to "".
        ''' </summary>
        Friend Function WriteToETSLogFile(ByVal sFunction As String, ByVal sInput As String, ByVal sOutput As String, Optional ByVal sStatus As String = "", Optional ByVal sParameters As String = "", Optional ByVal sOther As String = "") As Boolean
            Return LogOperation(sFunction, sInput, sOutput, sStatus, sParameters, sOther)
        End Function

        Friend Function WriteToPrivoViaLogFile(ByVal sFunction As String, ByVal sInput As String, ByVal sOutput As String, Optional ByVal sStatus As String = "", Optional ByVal sParameters As String = "", Optional ByVal sOther As String = "") As Boolean
            Return LogOperation(sFunction, sInput, sOutput, sStatus, sParameters, sOther)
        End Function

        Friend Function ProcessHistoryUpdate(ByVal sFunction As String, ByVal sInput As String, ByVal sOutput As String, Optional ByVal sStatus As String = "", Optional ByVal sParameters As String = "", Optional ByVal sOther As String = "") As Boolean
            Return LogOperation(sFunction, sInput, sOutput, sStatus, sParameters, sOther)
        End Function

        Friend Function subRunLogWriter(ByVal sFunction As String, ByVal sInput As String, ByVal sOutput As String, Optional ByVal sStatus As String = "", Optional ByVal sParameters As String = "", Optional ByVal sOther As String = "") As Boolean
            Return LogOperation(sFunction, sInput, sOutput, sStatus, sParameters, sOther)
        End Function

        Friend Function LogCommand(ByVal sFunction As String, ByVal sInput As String, ByVal sOutput As String, Optional ByVal sStatus As String = "", Optional ByVal sParameters As String = "", Optional ByVal sOther As String = "") As Boolean
            Return LogOperation(sFunction, sInput, sOutput, sStatus, sParameters, sOther)
        End Function

        Friend Function WriteAuditLog(ByVal sFunction As String, ByVal sInput As String, ByVal sOutput As String, Optional ByVal sStatus As String = "", Optional ByVal sParameters As String = "", Optional ByVal sOther As String = "") As Boolean
            Return LogOperation(sFunction, sInput, sOutput, sStatus, sParameters, sOther)
        End Function

        Friend Function WriteOperationLog(ByVal sFunction As String, ByVal sInput As String, ByVal sOutput As String, Optional ByVal sStatus As String = "", Optional ByVal sParameters As String = "", Optional ByVal sOther As String = "") As Boolean
            Return LogOperation(sFunction, sInput, sOutput, sStatus, sParameters, sOther)
        End Function

        Friend Function LogTransformation(ByVal sFunction As String, ByVal sInput As String, ByVal sOutput As String, Optional ByVal sStatus As String = "", Optional ByVal sParameters As String = "", Optional ByVal sOther As String = "") As Boolean
            Return LogOperation(sFunction, sInput, sOutput, sStatus, sParameters, sOther)
        End Function

        Friend Function SetSetting(ByVal sName As String, ByVal sValue As String) As Boolean
            ' The indexer adds a new key or overwrites an existing one, so a repeated name keeps
            ' only the latest value; a Nothing name throws.
            _settings(sName) = sValue
            Return True
        End Function

        ''' <summary>
        ''' A stored setting; TempDirectory falls back to the system temp folder.
        ''' </summary>
        Friend Function GetSetting(ByVal sName As String) As String
            ' A stored value wins even when it is empty, which also overrides the TempDirectory
            ' fallback.
            If _settings.ContainsKey(sName) Then Return _settings(sName)
            ' GetTempPath ends with a directory separator, which Path.Combine handles when
            ' LogFilePath appends the file name.
            If sName = "TempDirectory" Then Return IO.Path.GetTempPath()
            ' An unknown name gives an empty string rather than Nothing, so callers can
            ' concatenate the result without a null check.
            Return String.Empty
        End Function

        ''' <summary>
        ''' The top-left corner for a dialog: the corner of the window (of the desktop for 0) moved in
        ''' by DefaultOffset; where user32 is not there, DefaultOffset alone.
        ''' </summary>
        Friend Sub GetWindowPosition(ByVal hWnd As Integer, ByRef left As Integer, ByRef top As Integer)
            ' The defaults are assigned before the call, so they remain the result whenever the
            ' Win32 call fails or throws.
            left = DefaultOffset
            top = DefaultOffset
            Try
                Dim rect As WindowRect
                ' A zero return leaves the defaults in place. For handle 0, a desktop whose corner
                ' is at 0,0 yields 50,50, the same as the fallback.
                If GetWindowRect(If(hWnd = 0, GetDesktopWindow(), hWnd), rect) <> 0 Then
                    left = rect.Left + DefaultOffset
                    top = rect.Top + DefaultOffset
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Module
End Namespace
