' Keeps one ProgressDialog for the whole process behind a lazily created instance. The private
' constructor positions the dialog from a window position read through Win32Helper. Show sets the
' title and message, shows the dialog if hidden, and pumps pending messages so the new text paints
' at once.
Namespace GeoData
Friend Class FormSingleton
    Private Shared _instance As FormSingleton
    Private _dialog As ProgressDialog
    Private _firstValue As Integer
    Private _secondValue As Integer
    Private _thirdValue As Integer
    Private _fourthValue As Integer
    Private _flag As Boolean

    Private Sub New()
        _dialog = New ProgressDialog()
        Dim left, top As Integer
        ' The call fills left and top, which then place the dialog.
        Win32Helper.GetWindowPosition(0, left, top)
        _dialog.Left = left
        _dialog.Top = top
    End Sub

    ''' <summary>
    ''' The one progress dialog of the process, made on first use.
    ''' </summary>
    Friend Shared ReadOnly Property Instance() As FormSingleton
        Get
            If _instance Is Nothing Then _instance = New FormSingleton()
            Return _instance
        End Get
    End Property

    Friend Sub Show(ByVal sMsg As String, ByVal sTitle As String)
        _dialog.Text = sTitle
        _dialog.labDescription.Text = sMsg
        If Not _dialog.Visible Then _dialog.Show()
        ' Lets the dialog repaint even while the caller keeps the thread busy.
        System.Windows.Forms.Application.DoEvents()
    End Sub
End Class
End Namespace
