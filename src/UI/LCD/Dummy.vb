#Region "Using Directives"
Imports System.Runtime.InteropServices
#End Region

Namespace UI.LCD
    ''' <summary>
    ''' A dummy class to mark a reference for the developer.
    ''' </summary>
    ''' <remarks>Used to mark references to classes/methods etc. which are documented in the help file.</remarks>
    <ComVisible(False)> _
    Friend NotInheritable Class Dummy
        Inherits TelviZa_2025

    End Class
End Namespace
