''' <summary>A point of a profile or a path. A value type: a copy can be changed and written back.</summary>
Public Structure Point3D
    Public X, Y, Z As Double

    Public Sub New(x As Double, y As Double, z As Double)
        Me.X = x : Me.Y = y : Me.Z = z
    End Sub
End Structure
