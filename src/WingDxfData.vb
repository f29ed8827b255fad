''' <summary>What DxfReader found in one wing-section DXF, each list empty until filled.</summary>
Public Class WingDxfData
    Public Property MainProfile As New List(Of Point3D)
    Public Property SyncPointsExtrados As New List(Of Point3D)
    Public Property SyncPointsIntrados As New List(Of Point3D)
    ''' <summary>Closed contours below the chord line (intrados side).</summary>
    Public Property Cutouts As New List(Of List(Of Point3D))
    ''' <summary>Closed contours above the chord line (extrados side).</summary>
    Public Property CutoutsExtrados As New List(Of List(Of Point3D))
End Class
