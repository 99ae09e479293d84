<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class About
    Inherits System.Windows.Forms.Form

    'Form overrides dispose.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents license As System.Windows.Forms.Label
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents title As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.title = New System.Windows.Forms.Label
        Me.license = New System.Windows.Forms.Label
        Me.OKButton = New System.Windows.Forms.Button
        '
        'title
        '
        Me.title.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular)
        Me.title.Location = New System.Drawing.Point(16, 24)
        Me.title.Size = New System.Drawing.Size(200, 25)
        Me.title.Text = "PlusCalc"
        Me.title.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'license
        '
        Me.license.Location = New System.Drawing.Point(16, 64)
        Me.license.Size = New System.Drawing.Size(208, 144)
        Me.license.Text = "license"
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(80, 232)
        Me.OKButton.Text = "OK"
        '
        'About
        '
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.license)
        Me.Controls.Add(Me.title)
        Me.Text = "About"

    End Sub

End Class
