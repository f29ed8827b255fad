Imports netDxf

''' <summary>Sorts the contours and the synchronisation markers of a wing-section DXF.</summary>
Public Class DxfReader
    ' Points taken along each spline.
    Private Const SplineVertexCount As Integer = 400

    ''' <summary>
    ''' Every polyline or spline off layer "3" is a contour: the widest is the main profile and
    ''' the others are cutouts. POINTs on layer "3" are the synchronisation markers. Cutouts and
    ''' markers go to the extrados side when above the chord line, which runs from the leading
    ''' edge (the smaller X of the two profile points farthest apart) to the trailing edge. A file
    ''' that is no DXF, or holds no contour, gives an empty WingDxfData.
    ''' </summary>
    Public Shared Function ExtractProfiles(fileName As String) As WingDxfData
        Dim data As New WingDxfData()
        Dim doc = DxfDocument.Load(fileName)
        If doc Is Nothing Then Return data

        Dim contours As New List(Of List(Of Point3D))
        For Each poly In doc.Entities.Polylines2D.Where(Function(e) e.Layer.Name <> "3")
            contours.Add(poly.Vertexes.Select(Function(v) New Point3D(v.Position.X, v.Position.Y, 0)).ToList())
        Next
        For Each spl In doc.Entities.Splines.Where(Function(e) e.Layer.Name <> "3")
            contours.Add(spl.PolygonalVertexes(SplineVertexCount).Select(Function(v) New Point3D(v.X, v.Y, 0)).ToList())
        Next
        contours.RemoveAll(Function(c) c.Count < 2)
        If contours.Count = 0 Then Return data

        Dim main = contours.OrderByDescending(Function(c) c.Max(Function(p) p.X) - c.Min(Function(p) p.X)).First()
        data.MainProfile.AddRange(main)

        Dim maxSq As Double = -1
        Dim p1, p2 As Point3D
        For i = 0 To main.Count - 1
            For j = i + 1 To main.Count - 1
                Dim d = (main(i).X - main(j).X) ^ 2 + (main(i).Y - main(j).Y) ^ 2
                If d > maxSq Then maxSq = d : p1 = main(i) : p2 = main(j)
            Next
        Next
        Dim le = If(p1.X < p2.X, p1, p2)
        Dim te = If(p1.X < p2.X, p2, p1)
        Dim isAbove = Function(x As Double, y As Double) (te.X - le.X) * (y - le.Y) - (te.Y - le.Y) * (x - le.X) > 0

        For Each c In contours.Where(Function(contour) contour IsNot main)
            Dim centreX = (c.Min(Function(p) p.X) + c.Max(Function(p) p.X)) / 2
            Dim centreY = (c.Min(Function(p) p.Y) + c.Max(Function(p) p.Y)) / 2
            If isAbove(centreX, centreY) Then data.CutoutsExtrados.Add(c) Else data.Cutouts.Add(c)
        Next
        For Each marker In doc.Entities.Points.Where(Function(e) e.Layer.Name = "3")
            Dim pt As New Point3D(marker.Position.X, marker.Position.Y, 0)
            If isAbove(pt.X, pt.Y) Then data.SyncPointsExtrados.Add(pt) Else data.SyncPointsIntrados.Add(pt)
        Next
        Return data
    End Function
End Class
