''' <summary>
''' Converts a generated airfoil .dat through either conversion menu item, imports the result as the
''' root, and checks that a one-point file is refused. The Driver types the .dat path into the file
''' dialog, and the DXF is expected beside it under the same name.
''' </summary>
Public Class ConvertTests
    ' A symmetric section of unit chord, trailing edge first, as airfoil .dat files are written.
    Private Shared Function WriteDat(ui As Driver, count As Integer) As String
        Dim lines As New List(Of String) From {"TEST 0010"}
        For i = 0 To count - 1
            ' With 40 points, i = 0 gives x = 1, the trailing edge, i = 20 gives x = 0, the
            ' leading edge, and i = 10 gives the top at (0.5, 0.05).
            Dim x = (1 + Math.Cos(2 * Math.PI * i / count)) / 2
            lines.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "{0:F5} {1:F5}", x, 0.05 * Math.Sin(2 * Math.PI * i / count)))
        Next
        Dim file = ui.NewFile(".dat")
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    <Theory>
    <InlineData("DatToDxfSpline")>
    <InlineData("DatToDxfPoly")>
    Public Sub ConvertedDatImportsAtHundredTimesItsSize(menuItem As String)
        Using ui As New Driver()
            Dim dat = WriteDat(ui, 40)
            ui.Click(menuItem, dat)
            Dim dxf = Path.ChangeExtension(dat, ".dxf")
            Assert.Empty(ui.Captions)
            ui.Click("btnImportRoot", dxf)
            Assert.Equal(100, Double.Parse(ui.Text("txtRootChord")), 0)
            ' The left kerf moves the trailing edge, where the contour starts, out as it does every corner.
            Dim project = ui.NewFile(".whw")
            ui.Click("SAVE", project)
            Dim lines = File.ReadAllLines(project)
            Dim start = lines(Array.IndexOf(lines, "[DATA_ROOT_SYNC]") + 1).Split(","c)(0)
            Assert.True(Double.Parse(start, Globalization.CultureInfo.InvariantCulture) > Double.Parse(ui.Text("txtRootChord")) + 0.2, start)
        End Using
    End Sub

    <Theory>
    <InlineData("DatToDxfSpline")>
    <InlineData("DatToDxfPoly")>
    Public Sub DatWithTooFewPointsWarnsAndWritesNothing(menuItem As String)
        Using ui As New Driver()
            Dim dat = WriteDat(ui, 1)
            ui.Click(menuItem, dat)
            ' WriteDat(ui, 1) yields the header and the single point (1, 0), and exactly one
            ' message box, captioned Erreur, must open.
            Assert.Equal({"Erreur"}, ui.Captions)
            Assert.False(File.Exists(Path.ChangeExtension(dat, ".dxf")))
        End Using
    End Sub
End Class
