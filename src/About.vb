Public Class About
    Inherits System.Windows.Forms.Form


#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' The notice is set after InitializeComponent, which would otherwise leave its placeholder
    ''' text.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        license.Text = "PlusCalc is a freeware application, but if you find the program useful and wish to support development, donations are welcome!" & vbCrLf & vbCrLf & _
                       "Please see http://www.calcdonate.example for details on how to donate." & vbCrLf & vbCrLf & "v. 1.01"

    End Sub

#End Region

    ''' <summary>
    ''' Closing is the dialog's only action.
    ''' </summary>
    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        Close()
    End Sub
End Class
