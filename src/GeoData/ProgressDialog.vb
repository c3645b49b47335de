' Partial form holding the title, status, description, progress range values and a cancel flag as
' public fields; its constructor turns on visual styles before building the designer's controls.
Namespace GeoData
Partial Friend Class ProgressDialog
    Public _title As String
    Public _status As String
    Public _description As String
    Public _progress As Integer
    Public _maximumProgress As Integer
    Public _minimumValue As Integer
    Public _maximumValue As Integer
    Public _isCancelled As Boolean
    Dim _timer As Timer

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        System.Windows.Forms.Application.EnableVisualStyles()
        InitializeComponent()

    End Sub

End Class
End Namespace
