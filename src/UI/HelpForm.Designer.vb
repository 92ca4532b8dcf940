Namespace UI
Partial Friend NotInheritable Class HelpForm
    Private wbHelp As New WebBrowser
End Class
End Namespace
