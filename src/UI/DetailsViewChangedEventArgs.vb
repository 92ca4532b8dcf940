#Region "Using directives"
Imports System.Runtime.InteropServices
#End Region

Namespace UI
    ''' <summary>
    ''' A class used for infos about changes in a <see cref="DetailsView"/>.
    ''' </summary>
    <ComVisible(False)> _
    Friend NotInheritable Class DetailsViewChangedEventArgs : Inherits EventArgs

        ''' <summary>
        ''' The index of the first changed item.
        ''' </summary>
        Friend ReadOnly StartIndex As Integer

        ''' <summary>
        ''' The index of the last changed item.
        ''' </summary>
        Friend ReadOnly EndIndex As Integer

        ''' <summary>
        ''' Initializes a new instance of the <see cref="DetailsViewChangedEventArgs"/> class.
        ''' </summary>
        ''' <param name="StartIndex">The index of the first changed item.</param>
        ''' <param name="EndIndex">The index of the last changed item.</param>
        Friend Sub New(ByVal StartIndex As Integer, ByVal EndIndex As Integer)
            ' Both indices are stored exactly as passed. No range or ordering check is made, so
            ' nothing here guarantees that EndIndex is not below StartIndex.
            MyBase.New()
            Me.StartIndex = StartIndex
            Me.EndIndex = EndIndex
        End Sub
    End Class
End Namespace
