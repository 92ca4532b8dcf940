Namespace Core
  ''' <summary>
  ''' Collects the bytes of a download from a meter's memory. The connection threads call Fill; the
  ''' first Fill raises FillingStarted, every Fill raises Filling with its chunk, and when a handler
  ''' closes the buffer (IsOpen = False) Filled follows once on the same thread. Later Fills are
  ''' ignored. Appends are locked on the buffer itself, so readers can SyncLock it too.
  ''' </summary>
  Friend Class DataDownloadBuffer
    Inherits List(Of Byte)

    Friend Event FillingStarted(ByVal sender As Object, ByVal e As BufferEventArgs)
    Friend Event Filling(ByVal sender As Object, ByVal e As BufferEventArgs)
    Friend Event Filled(ByVal sender As Object, ByVal e As BufferEventArgs)

    Friend Property IsOpen As Boolean = True

    Private Started, Closed As Boolean

    Friend Sub Fill(ByVal Data As Byte())
      Dim First As Boolean
      SyncLock Me
        If Not IsOpen Then Exit Sub
        AddRange(Data)
        First = Not Started
        Started = True
      End SyncLock
      Dim Args As New BufferEventArgs(Data)
      If First Then RaiseEvent FillingStarted(Me, Args)
      RaiseEvent Filling(Me, Args)
      Dim Last As Boolean
      SyncLock Me
        Last = Not IsOpen AndAlso Not Closed
        If Last Then Closed = True
      End SyncLock
      If Last Then RaiseEvent Filled(Me, Args)
    End Sub

  End Class

  Friend Class BufferEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' The chunk that the raising Fill appended (Fill cannot take Nothing: AddRange refuses it).
    ''' </summary>
    Friend ReadOnly RecentlyAddedData As Byte()

    Friend Sub New(ByVal Data As Byte())
      RecentlyAddedData = Data
    End Sub
  End Class
End Namespace
