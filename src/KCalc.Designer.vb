Partial Class KCalc

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents result As System.Windows.Forms.TextBox
    Friend WithEvents expression As System.Windows.Forms.TextBox
    Friend WithEvents numeric As System.Windows.Forms.Panel
    Friend WithEvents navigate As System.Windows.Forms.Panel
    Friend WithEvents keyPadChooser As System.Windows.Forms.Panel
    Friend WithEvents MainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents mathPanel As System.Windows.Forms.Panel
    Friend WithEvents lblAngle As System.Windows.Forms.Label
    Friend WithEvents lblBase As System.Windows.Forms.Label
    Friend WithEvents statusPanel As System.Windows.Forms.Panel
    Friend WithEvents funCatChooser As System.Windows.Forms.Panel
    Friend WithEvents mnuAbout As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCopy As System.Windows.Forms.MenuItem
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(KCalc))
        Me.result = New System.Windows.Forms.TextBox
        Me.numeric = New System.Windows.Forms.Panel
        Me.expression = New System.Windows.Forms.TextBox
        Me.navigate = New System.Windows.Forms.Panel
        Me.keyPadChooser = New System.Windows.Forms.Panel
        Me.MainMenu = New System.Windows.Forms.MainMenu
        Me.mnuAbout = New System.Windows.Forms.MenuItem
        Me.mnuCopy = New System.Windows.Forms.MenuItem
        Me.mathPanel = New System.Windows.Forms.Panel
        Me.statusPanel = New System.Windows.Forms.Panel
        Me.lblBase = New System.Windows.Forms.Label
        Me.lblAngle = New System.Windows.Forms.Label
        Me.funCatChooser = New System.Windows.Forms.Panel
        '
        'result
        '
        Me.result.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular)
        Me.result.Location = New System.Drawing.Point(4, 4)
        Me.result.Multiline = True
        Me.result.Size = New System.Drawing.Size(232, 40)
        Me.result.Text = ""
        Me.result.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.result.WordWrap = False
        '
        'numeric
        '
        Me.numeric.Location = New System.Drawing.Point(32, 161)
        Me.numeric.Size = New System.Drawing.Size(208, 108)
        '
        'expression
        '
        Me.expression.Location = New System.Drawing.Point(4, 44)
        Me.expression.Size = New System.Drawing.Size(232, 20)
        Me.expression.Text = ""
        Me.expression.WordWrap = False
        '
        'navigate
        '
        Me.navigate.Location = New System.Drawing.Point(0, 80)
        Me.navigate.Size = New System.Drawing.Size(240, 20)
        '
        'keyPadChooser
        '
        Me.keyPadChooser.Location = New System.Drawing.Point(0, 161)
        Me.keyPadChooser.Size = New System.Drawing.Size(32, 108)
        '
        'MainMenu
        '
        Me.MainMenu.MenuItems.Add(Me.mnuCopy)
        Me.MainMenu.MenuItems.Add(Me.mnuAbout)
        '
        'mnuAbout
        '
        Me.mnuAbout.Text = "About"
        '
        'mnuCopy
        '
        Me.mnuCopy.Text = "Copy"
        '
        'mathPanel
        '
        Me.mathPanel.Location = New System.Drawing.Point(32, 100)
        Me.mathPanel.Size = New System.Drawing.Size(208, 61)
        '
        'statusPanel
        '
        Me.statusPanel.BackColor = System.Drawing.Color.DimGray
        Me.statusPanel.Controls.Add(Me.lblBase)
        Me.statusPanel.Controls.Add(Me.lblAngle)
        Me.statusPanel.Location = New System.Drawing.Point(0, 66)
        Me.statusPanel.Size = New System.Drawing.Size(240, 14)
        '
        'lblBase
        '
        Me.lblBase.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular)
        Me.lblBase.ForeColor = System.Drawing.Color.Lime
        Me.lblBase.Location = New System.Drawing.Point(48, 1)
        Me.lblBase.Size = New System.Drawing.Size(32, 14)
        Me.lblBase.Text = "Base"
        '
        'lblAngle
        '
        Me.lblAngle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular)
        Me.lblAngle.ForeColor = System.Drawing.Color.Lime
        Me.lblAngle.Location = New System.Drawing.Point(8, 1)
        Me.lblAngle.Size = New System.Drawing.Size(32, 14)
        Me.lblAngle.Text = "Angle"
        '
        'funCatChooser
        '
        Me.funCatChooser.Location = New System.Drawing.Point(0, 100)
        Me.funCatChooser.Size = New System.Drawing.Size(32, 61)
        '
        'KCalc
        '
        Me.Controls.Add(Me.funCatChooser)
        Me.Controls.Add(Me.statusPanel)
        Me.Controls.Add(Me.mathPanel)
        Me.Controls.Add(Me.keyPadChooser)
        Me.Controls.Add(Me.navigate)
        Me.Controls.Add(Me.expression)
        Me.Controls.Add(Me.numeric)
        Me.Controls.Add(Me.result)
        Me.ClientSize = New System.Drawing.Size(240, 269)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMenu
        Me.Text = "PlusCalc"

    End Sub

End Class
