' Shows the program's name, version, copyright and description, read from the assembly through
' Application.Info; the values are set in Dravonix.vbproj.
Public Class AboutWindow

    Public Sub New()
        InitializeComponent()
        DataContext = DirectCast(Application.Current, Application).Info
    End Sub

End Class
