Namespace GeoData
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProgressDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pBar = New System.Windows.Forms.ProgressBar()
        Me.labProgress = New System.Windows.Forms.Label()
        Me.labDescription = New System.Windows.Forms.Label()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        Me.labDescription.Location = New System.Drawing.Point(12, 9)
        Me.labDescription.Size = New System.Drawing.Size(360, 40)
        Me.pBar.Location = New System.Drawing.Point(12, 56)
        Me.pBar.Size = New System.Drawing.Size(360, 20)
        Me.labProgress.Location = New System.Drawing.Point(12, 82)
        Me.labProgress.Size = New System.Drawing.Size(270, 20)
        Me.cmdCancel.Location = New System.Drawing.Point(297, 80)
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.Text = "Cancel"
        Me.ClientSize = New System.Drawing.Size(384, 112)
        Me.Controls.Add(Me.labDescription)
        Me.Controls.Add(Me.pBar)
        Me.Controls.Add(Me.labProgress)
        Me.Controls.Add(Me.cmdCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents pBar As System.Windows.Forms.ProgressBar
    Friend WithEvents labProgress As System.Windows.Forms.Label
    Friend WithEvents labDescription As System.Windows.Forms.Label
    Friend WithEvents cmdCancel As System.Windows.Forms.Button

End Class
End Namespace
