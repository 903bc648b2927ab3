Option Strict Off
Option Explicit On
Module mdlShapeFiles
    Public mvarVerticeChange As Boolean
    Public mvarFieldChange As Boolean

    ''' <summary>
    ''' Returns a setting of the current locale. 14 is the locale's decimal separator.
    ''' </summary>
    Public Function LocaleInfo(ByVal LCType As Integer) As String
        Select Case LCType
            Case 14
                LocaleInfo = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Case Else
                LocaleInfo = vbNullString
        End Select
    End Function
End Module
