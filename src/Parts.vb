Option Strict Off
Option Explicit On
''' <summary>
''' Keeps a shape's parts in the order they are added, and Add sets only Begins. Item maps 1-based
''' part numbers onto the 0-based list, so Item(1) is the first part and Item(0) throws.
''' </summary>
Public Class Parts
    Private mCol As New List(Of Part)

    Public Function Add(ByVal Begins As Integer) As Part
        Dim NewPart As New Part
        NewPart.Begins = Begins
        mCol.Add(NewPart)
        Add = NewPart
    End Function

    ''' <summary>Parts are numbered from 1.</summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Part
        Get
            Item = mCol(Index - 1)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property
End Class
