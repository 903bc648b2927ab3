Option Strict Off
Option Explicit On
Public Class ShapeFields
    Private mCol As New List(Of ShapeField)

    Public Property isDeleted As Boolean

    Public Function Add(ByVal FieldName As String, ByVal FieldType As ShapeFiles.eFieldType, ByVal FieldSize As Integer, Optional ByVal FieldDecimal As Integer = 0) As ShapeField
        Dim NewField As New ShapeField
        NewField.FieldName = FieldName
        NewField.FieldType = FieldType
        NewField.FieldSize = FieldSize
        NewField.FieldDecimal = FieldDecimal
        mCol.Add(NewField)
        Add = NewField
    End Function

    ''' <summary>
    ''' A field by its number, from 1, or by its name in any case; Nothing for a name the table
    ''' lacks.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal Index As Object) As ShapeField
        Get
            If TypeOf Index Is String Then
                Item = mCol.Find(Function(aField) String.Compare(aField.FieldName, Index, True) = 0)
            Else
                Item = mCol(Index - 1)
            End If
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Count = mCol.Count
        End Get
    End Property

    ''' <summary>Empties the values; the field definitions stay.</summary>
    Public Sub Clear()
        For Each aField As ShapeField In mCol
            aField.Clear()
        Next
        isDeleted = False
    End Sub
End Class
