' Shows the help text, Help.md embedded in the program, as rendered by MDParser.
Imports System.IO

Public Class HelpWindow

    Public Sub New()
        InitializeComponent()
        Using reader As New StreamReader(GetType(HelpWindow).Assembly.GetManifestResourceStream(GetType(HelpWindow), "Help.md"))
            viewer.Document = MDParser.ParseMarkdown(reader.ReadToEnd())
        End Using
    End Sub

End Class
