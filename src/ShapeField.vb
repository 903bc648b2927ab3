Option Strict Off
Option Explicit On
''' <summary>
''' Holds one field's definition and the current record's value, which starts as DBNull. Setting a
''' value that differs by Object.Equals raises the shared mdlShapeFiles.mvarFieldChange flag, while
''' Clear resets the value to DBNull without raising it.
''' </summary>
Public Class ShapeField
    Private mvarValue As Object = System.DBNull.Value

    Public Property FieldName As String
    Public Property FieldType As ShapeFiles.eFieldType
    Public Property FieldSize As Integer
    Public Property FieldDecimal As Integer
    Public Property Status As eEditNone

    ''' <summary>DBNull where the record leaves the field blank.</summary>
    Public Property Value() As Object
        Get
            Value = mvarValue
        End Get
        Set(ByVal Value As Object)
            If Not Object.Equals(mvarValue, Value) Then mdlShapeFiles.mvarFieldChange = True
            mvarValue = Value
        End Set
    End Property

    Friend Sub Clear()
        mvarValue = System.DBNull.Value
    End Sub
End Class
