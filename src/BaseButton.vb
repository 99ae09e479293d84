''' <summary>
''' Paints a coloured button with a bevelled edge and a centred bold caption. Mouse down and up set
''' a shared pressed flag and repaint at once, and painting reads that flag to swap the edge pens
''' and shift the caption.
''' </summary>
Public Class BaseButton
    Inherits Control

    Dim upState As Boolean = True
    Dim fontSize = 12
    Dim bkgrBr As New SolidBrush(Color.SlateGray)
    Dim penLight As New Pen(Color.LightGray)
    Dim penDark As New Pen(Color.Black)
    Dim tFont As New Font("Tahoma", fontSize, FontStyle.Bold)
    Dim tBrush As New SolidBrush(Color.White)

    ''' <summary>
    ''' Field initialisers run first, so these lines replace the default brush, pens and font.
    ''' </summary>
    Public Sub New(ByVal color As System.Drawing.Color, ByVal fontSize As Integer)
        Dim cLight = RGBHSL.ModifyBrightness(color, 1.5)
        Dim cDark = RGBHSL.ModifyBrightness(color, 0.7)
        bkgrBr = New SolidBrush(color)
        penLight = New Pen(cLight)
        penDark = New Pen(cDark)
        Me.fontSize = fontSize
        tFont = New Font("Tahoma", fontSize, FontStyle.Bold)
    End Sub


    Public Sub New()

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

        'Draw the background
        e.Graphics.FillRectangle(bkgrBr, e.ClipRectangle)
        Dim pen1, pen2 As Pen
        Dim shift As Integer = 0

        ' The pressed state swaps the pens, giving the top-left edge the dark pen, and shifts the
        ' caption by one pixel.
        If upState Then
            pen1 = penLight
            pen2 = penDark
        Else
            pen1 = penDark
            pen2 = penLight
            shift = 1
        End If
        e.Graphics.DrawLine(pen1, 0, 0, Me.Width - 2, 0)
        e.Graphics.DrawLine(pen1, 0, 0, 0, Me.Height - 2)
        e.Graphics.DrawLine(pen2, Me.Width - 1, 1, Me.Width - 1, Me.Height)
        e.Graphics.DrawLine(pen2, Me.Width - 1, Me.Height - 1, 0, Me.Height - 1)

        Dim textSize = e.Graphics.MeasureString(Me.Text, tFont)
        ' On an 80 by 30 button with a 20 by 10 caption, the text starts at (30, 10), or at (31,
        ' 11) when pressed.
        e.Graphics.DrawString(Me.Text, tFont, tBrush, (Me.Width - textSize.Width) / 2 + shift, (Me.Height - textSize.Height) / 2 + shift)

    End Sub

    Private Sub BaseButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' Refresh repaints at once, so the pressed look shows while the mouse is held.
        upState = False
        Refresh()
    End Sub

    Private Sub BaseButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        upState = True
        Refresh()
    End Sub


    Private Sub BaseButton_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

    End Sub

End Class
