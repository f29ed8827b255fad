' Stand-in for the netDxf library, which no registry here serves: the entities that
' DxfDocument saves and loads.
Namespace netDxf.Entities

    Public MustInherit Class DxfEntity
        Public Property Layer As New Tables.Layer("0")

        ''' <summary>Takes one group code of this entity, its value read as a number.</summary>
        Friend MustOverride Sub Read(code As Integer, value As Double)
    End Class

    Public Class Polyline2DVertex
        Public Property Position As Vector2
        Public Sub New(x As Double, y As Double)
            Position = New Vector2(x, y)
        End Sub
    End Class

    Public Class Polyline2D
        Inherits DxfEntity
        Public ReadOnly Property Vertexes As List(Of Polyline2DVertex)
        Public Property IsClosed As Boolean

        Public Sub New(vertexes As List(Of Polyline2DVertex))
            Me.Vertexes = vertexes
        End Sub

        Friend Overrides Sub Read(code As Integer, value As Double)
            Select Case code
                Case 70 : IsClosed = (CInt(value) And 1) = 1
                Case 10 : Vertexes.Add(New Polyline2DVertex(value, 0))
                Case 20 : Vertexes.Last().Position = New Vector2(Vertexes.Last().Position.X, value)
            End Select
        End Sub
    End Class

    Public Class Point
        Inherits DxfEntity
        Public Property Position As Vector3

        Friend Overrides Sub Read(code As Integer, value As Double)
            Select Case code
                Case 10 : Position = New Vector3(value, Position.Y, Position.Z)
                Case 20 : Position = New Vector3(Position.X, value, Position.Z)
                Case 30 : Position = New Vector3(Position.X, Position.Y, value)
            End Select
        End Sub
    End Class

    ''' <summary>A B-spline given by its degree, knot vector and control points.</summary>
    Public Class Spline
        Inherits DxfEntity
        Friend Property Degree As Integer
        Friend ReadOnly Property Knots As New List(Of Double)
        Friend ReadOnly Property ControlPoints As New List(Of Vector3)

        Friend Sub New()
        End Sub

        ''' <summary>A cubic spline (lower when there are fewer than four points) on a clamped knot vector.</summary>
        Public Sub New(controlPoints As List(Of Vector3))
            Me.ControlPoints.AddRange(controlPoints)
            Degree = Math.Min(3, controlPoints.Count - 1)
            Knots.AddRange(ClampedKnots(controlPoints.Count, Degree))
        End Sub

        Private Shared Function ClampedKnots(count As Integer, degree As Integer) As IEnumerable(Of Double)
            ' Example: 5 points of degree 3 give 0 0 0 0 1 2 2 2 2.
            Return Enumerable.Range(0, count + degree + 1).Select(Function(i) CDbl(Math.Min(Math.Max(i - degree, 0), count - degree)))
        End Function

        Friend Overrides Sub Read(code As Integer, value As Double)
            Select Case code
                Case 71 : Degree = CInt(value)
                Case 40 : Knots.Add(value)
                Case 10 : ControlPoints.Add(New Vector3(value, 0, 0))
                Case 20 : ControlPoints(ControlPoints.Count - 1) = New Vector3(ControlPoints.Last().X, value, 0)
                Case 30 : ControlPoints(ControlPoints.Count - 1) = New Vector3(ControlPoints.Last().X, ControlPoints.Last().Y, value)
            End Select
        End Sub

        ''' <summary>
        ''' Returns count points evenly spread in the parameter from the first to the last point
        ''' of the curve, each found with de Boor's algorithm.
        ''' </summary>
        Public Function PolygonalVertexes(count As Integer) As List(Of Vector3)
            Dim result As New List(Of Vector3)
            Dim n = ControlPoints.Count
            If n = 0 Then Return result
            Dim p = Math.Max(0, Math.Min(Degree, n - 1))
            Dim k = If(Knots.Count = n + p + 1, Knots.ToList(), ClampedKnots(n, p).ToList())
            For i As Integer = 0 To count - 1
                Dim t = k(p) + (k(n) - k(p)) * i / Math.Max(1, count - 1)
                ' The knot span holding t; the last span also takes t = end.
                Dim s = p
                While s < n - 1 AndAlso t >= k(s + 1)
                    s += 1
                End While
                Dim d = Enumerable.Range(0, p + 1).Select(Function(j) ControlPoints(j + s - p)).ToArray()
                For r As Integer = 1 To p
                    For j As Integer = p To r Step -1
                        Dim span = k(j + 1 + s - r) - k(j + s - p)
                        Dim a = If(span = 0, 0, (t - k(j + s - p)) / span)
                        d(j) = New Vector3((1 - a) * d(j - 1).X + a * d(j).X, (1 - a) * d(j - 1).Y + a * d(j).Y, (1 - a) * d(j - 1).Z + a * d(j).Z)
                    Next
                Next
                result.Add(d(p))
            Next
            Return result
        End Function
    End Class

End Namespace
