Namespace UI
Partial Friend NotInheritable Class DebugConsoleForm
    Private debugTextBox As New RichTextBox
End Class
End Namespace
