' Stand-in for the netDxf library, which no registry here serves: an ASCII DXF document that
' saves and loads the LWPOLYLINE, SPLINE and POINT entities of its ENTITIES section.
Imports System.Globalization
Imports netDxf.Entities

Namespace netDxf

    Public Structure Vector2
        Public X, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    ''' <summary>The entities of a document, sorted by kind as they are added.</summary>
    Public Class DrawingEntities
        Public ReadOnly Property Polylines2D As New List(Of Polyline2D)
        Public ReadOnly Property Splines As New List(Of Spline)
        Public ReadOnly Property Points As New List(Of Point)

        Public Sub Add(entity As DxfEntity)
            If TypeOf entity Is Polyline2D Then Polylines2D.Add(entity)
            If TypeOf entity Is Spline Then Splines.Add(entity)
            If TypeOf entity Is Point Then Points.Add(entity)
        End Sub
    End Class

    Public Class DxfDocument
        Public ReadOnly Property Entities As New DrawingEntities

        ''' <summary>AutoCad2013, the only version asked for, is written as AC1027.</summary>
        Public Sub New(version As Header.DxfVersion)
        End Sub

        ''' <summary>Writes the document as group-code/value pairs, numbers in the invariant culture.</summary>
        Public Sub Save(file As String)
            Dim sb As New Text.StringBuilder()
            Dim pair = Sub(code As Integer, value As Object) sb.Append(code).Append(vbCrLf).Append(Convert.ToString(value, CultureInfo.InvariantCulture)).Append(vbCrLf)
            pair(0, "SECTION") : pair(2, "HEADER")
            pair(9, "$ACADVER") : pair(1, "AC1027")
            pair(0, "ENDSEC")
            pair(0, "SECTION") : pair(2, "ENTITIES")
            For Each poly In Entities.Polylines2D
                pair(0, "LWPOLYLINE") : pair(100, "AcDbEntity") : pair(8, poly.Layer.Name) : pair(100, "AcDbPolyline")
                pair(90, poly.Vertexes.Count) : pair(70, If(poly.IsClosed, 1, 0))
                For Each v In poly.Vertexes
                    pair(10, v.Position.X) : pair(20, v.Position.Y)
                Next
            Next
            For Each spl In Entities.Splines
                pair(0, "SPLINE") : pair(100, "AcDbEntity") : pair(8, spl.Layer.Name) : pair(100, "AcDbSpline")
                pair(70, 8) : pair(71, spl.Degree)
                pair(72, spl.Knots.Count) : pair(73, spl.ControlPoints.Count)
                For Each k In spl.Knots
                    pair(40, k)
                Next
                For Each p In spl.ControlPoints
                    pair(10, p.X) : pair(20, p.Y) : pair(30, p.Z)
                Next
            Next
            pair(0, "ENDSEC")
            pair(0, "EOF")
            IO.File.WriteAllText(file, sb.ToString())
        End Sub

        ''' <summary>
        ''' Reads the LWPOLYLINE, SPLINE and POINT entities of the ENTITIES section, with their
        ''' layer, and skips everything else. A file whose group codes are not numbers is no DXF
        ''' and gives Nothing.
        ''' </summary>
        Public Shared Function Load(file As String) As DxfDocument
            Dim lines = IO.File.ReadAllLines(file)
            Dim doc As New DxfDocument(Header.DxfVersion.AutoCad2013)
            Dim section As String = ""
            Dim entity As DxfEntity = Nothing
            Dim previous As String = ""
            For i As Integer = 0 To lines.Length - 2 Step 2
                Dim code As Integer
                If Not Integer.TryParse(lines(i).Trim(), code) Then Return Nothing
                Dim value = lines(i + 1).Trim()
                Dim number As Double
                Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, number)
                If code = 2 AndAlso previous = "SECTION" Then section = value
                previous = value
                If code = 0 Then
                    If entity IsNot Nothing Then doc.Entities.Add(entity)
                    entity = Nothing
                    If section = "ENTITIES" Then
                        Select Case value
                            Case "LWPOLYLINE" : entity = New Polyline2D(New List(Of Polyline2DVertex))
                            Case "SPLINE" : entity = New Spline()
                            Case "POINT" : entity = New Point()
                        End Select
                    End If
                ElseIf entity IsNot Nothing Then
                    If code = 8 Then entity.Layer = New Tables.Layer(value) Else entity.Read(code, number)
                End If
            Next
            Return doc
        End Function
    End Class

End Namespace

Namespace netDxf.Header
    Public Enum DxfVersion
        AutoCad2013 = 13
    End Enum
End Namespace

Namespace netDxf.Tables
    Public Class Layer
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class
End Namespace
