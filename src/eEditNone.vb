Option Strict Off
Option Explicit On
''' <summary>
''' Backed by Short, so a value fits any Short field or parameter.
''' </summary>
Public Enum eEditNone As Short
    enNone = 0
    enNew = 1
End Enum
