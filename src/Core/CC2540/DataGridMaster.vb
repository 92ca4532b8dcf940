' Stores a grid that grows on demand: rows hold cells, and each cell holds one untyped value.
' Reading a row or cell index pads the list with empty slots and puts a new object in the
' requested slot. Setters pad in the same way but store the given value as is.
#Region "imports"

Imports System.Math
Imports System.Windows.Forms

#End Region


Namespace Core.CC2540
Class DataGridMaster
    ''' <summary>
    ''' Slots can hold Nothing until the indexer reads them.
    ''' </summary>
    Dim _rows As New List(Of Row)

    Default Friend Property Rows(i As Integer) As Row
        Get
            If (i >= _rows.Count) Then
                ' Pads with empty slots so index i exists: with 3 rows and i = 5, Missing is 3 and
                ' Count becomes 6.
                Dim Missing As Integer = i - _rows.Count + 1
                Dim Padding(Missing - 1) As Row
                _rows.AddRange(Padding)
            End If
            ' Creating the row on first read lets callers write grid(r)(c).value = x without
            ' setting up rows first.
            If (_rows(i) Is Nothing) Then
                _rows(i) = New Row
            End If
            Return _rows(i)
        End Get
        Set(value As Row)
            If (i >= _rows.Count) Then
                Dim Missing As Integer = i - _rows.Count + 1
                Dim Padding(Missing - 1) As Row
                _rows.AddRange(Padding)
            End If
            ' Storing Nothing leaves an empty slot, and the next read fills it with a new Row.
            _rows(i) = value

        End Set
    End Property


End Class

Class Row
    Dim _cells As New List(Of Cell)

    Default Friend Property Cells(i As Integer) As Cell
        Get
            ' Reading index 2 on an empty list adds three empty slots and then fills the last one.
            If (i >= _cells.Count) Then
                Dim Missing As Integer = i - _cells.Count + 1
                Dim Padding(Missing - 1) As Cell
                _cells.AddRange(Padding)
            End If
            If (_cells(i) Is Nothing) Then
                _cells(i) = New Cell
            End If
            Return _cells(i)
        End Get
        Set(value As Cell)
            If (i >= _cells.Count) Then
                Dim Missing As Integer = i - _cells.Count + 1
                Dim Padding(Missing - 1) As Cell
                _cells.AddRange(Padding)
            End If
            _cells(i) = value

        End Set
    End Property

End Class

Class Cell
    Private _val As Object

    Friend Property value() As Object
        Get
            Return _val
        End Get
        Set(v As Object)
            _val = v
        End Set
    End Property

End Class
End Namespace
