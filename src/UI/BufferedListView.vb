' A ListView whose only change is turning on optimized double buffering at construction.
Namespace UI
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class BufferedListView : Inherits System.Windows.Forms.ListView

    Friend Sub New()
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

End Class
End Namespace
