Option Strict Off
Option Explicit On
''' <summary>
''' Holds one shape point: X, Y and Z coordinates, an optional measure, and a part number and part
''' type. Each setter compares the new value with the stored one and sets the shared flag
''' mdlShapeFiles.mvarVerticeChange only when they differ. The class never clears that flag, so code
''' that reads it must reset it.
''' </summary>
<System.Runtime.InteropServices.ProgId("Vertice_NET.Vertice")> Public Class Vertice
    Private mvarX_Cord As Double 'local copy
    Private mvarY_Cord As Double 'local copy
    Private mvarZ_Cord As Double 'local copy
    Private mvarMeasure As Object
    Private mvarPartNo As Short
    Private mvarPartType As Short

    Public Property PartNo() As Short
        Get
            PartNo = mvarPartNo
        End Get
        Set(ByVal Value As Short)
            ' Assigning the same value leaves the flag as it was; a change sets it to True and
            ' never back.
            If Not mvarPartNo = Value Then mdlShapeFiles.mvarVerticeChange = True
            mvarPartNo = Value
        End Set
    End Property

    Friend Property PartType() As Short
        Get
            PartType = mvarPartType
        End Get
        Set(ByVal Value As Short)
            If Not mvarPartType = Value Then mdlShapeFiles.mvarVerticeChange = True
            mvarPartType = Value
        End Set
    End Property

    Public Property X_Cord() As Double
        Get
            X_Cord = mvarX_Cord
        End Get
        Set(ByVal Value As Double)
            ' Double equality means NaN never equals itself, so assigning NaN always raises the
            ' flag.
            If Not mvarX_Cord = Value Then mdlShapeFiles.mvarVerticeChange = True
            mvarX_Cord = Value
        End Set
    End Property

    Public Property Y_Cord() As Double
        Get
            Y_Cord = mvarY_Cord
        End Get
        Set(ByVal Value As Double)
            If Not mvarY_Cord = Value Then mdlShapeFiles.mvarVerticeChange = True
            mvarY_Cord = Value
        End Set
    End Property

    Public Property Z_Cord() As Double
        Get
            Z_Cord = mvarZ_Cord
        End Get
        Set(ByVal Value As Double)
            If Not mvarZ_Cord = Value Then mdlShapeFiles.mvarVerticeChange = True
            mvarZ_Cord = Value
        End Set
    End Property

    Public Property Measure() As Object
        Get
            Measure = mvarMeasure
        End Get
        Set(ByVal Value As Object)

            ' Object.Equals compares boxed values, so a boxed Integer 5 differs from a stored
            ' Double 5.0 and raises the flag.
            If Not Object.Equals(mvarMeasure, Value) Then mdlShapeFiles.mvarVerticeChange = True

            mvarMeasure = Value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        mvarX_Cord = 0
        mvarY_Cord = 0
        mvarZ_Cord = 0
        ' DBNull.Value marks "no measure", so assigning Nothing later counts as a change.
        mvarMeasure = System.DBNull.Value
        mvarPartNo = 0
        mvarPartType = 0
    End Sub
End Class
