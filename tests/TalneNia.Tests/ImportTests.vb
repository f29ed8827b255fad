''' <summary>
''' Drives the main window through a Driver to import root and tip section files, then checks the
''' status log, the root chord box and, in one case, the saved project. Each test opens its own
''' Driver in a Using block and imports sections made by WriteSection. Judging by the assertions,
''' WriteSection takes a chord and a marker count. LastLine reads the latest status message from
''' txtStats.
''' </summary>
Public Class ImportTests
    Private Shared Function LastLine(ui As Driver) As String
        ' Splitting on CRLF with RemoveEmptyEntries keeps a trailing newline from making the last
        ' entry empty; Last throws if the box holds no text at all.
        Return ui.Text("txtStats").Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).Last()
    End Function

    <Fact>
    Public Sub ImportRootSortsMarkersAndCutoutsBySkin()
        Using ui As New Driver()
            ui.Click("btnImportRoot", ui.WriteSection(200, 2))
            Assert.Equal("Succès : Root chargé avec 2 points de synchro (1 Ext / 1 Int) et 1 cutouts.", LastLine(ui))
            Assert.Equal(200, Double.Parse(ui.Text("txtRootChord")), 2)
        End Using
    End Sub

    <Fact>
    Public Sub TipWithAnotherMarkerCountIsRefusedAndBothAreEmptied()
        Using ui As New Driver()
            ui.Click("btnImportRoot", ui.WriteSection(200, 2))
            ui.Click("btnImportTip", ui.WriteSection(150, 3))
            ' Importing a tip with 3 markers after a root with 2 must raise exactly one caption,
            ' the synchronisation mismatch.
            Assert.Equal({"Incohérence de synchronisation"}, ui.Captions)
            Dim project = ui.NewFile(".whw")
            ui.Click("SAVE", project)
            Dim lines = File.ReadAllLines(project)
            ' The line after each data header must be blank, which shows that both root and tip
            ' were emptied after the refusal.
            Assert.Equal("", lines(Array.IndexOf(lines, "[DATA_ROOT_ORIG]") + 1))
            Assert.Equal("", lines(Array.IndexOf(lines, "[DATA_TIP_ORIG]") + 1))
        End Using
    End Sub

    <Fact>
    Public Sub FileWithoutContourKeepsTheLoadedProfile()
        Using ui As New Driver()
            ui.Click("btnImportRoot", ui.WriteSection(200, 0))
            Dim markersOnly = ui.NewFile(".dxf")
            File.WriteAllText(markersOnly, "0" & vbLf & "SECTION" & vbLf & "2" & vbLf & "ENTITIES" & vbLf & "0" & vbLf & "POINT" & vbLf & "8" & vbLf & "3" & vbLf & "10" & vbLf & "1" & vbLf & "20" & vbLf & "1" & vbLf & "0" & vbLf & "ENDSEC" & vbLf & "0" & vbLf & "EOF" & vbLf)
            ui.Click("btnImportRoot", markersOnly)
            ' The analysis header stays the last log line, so a file with only a POINT entity and
            ' no contour adds no success message.
            Assert.Equal("--- Analyse du fichier Root ---", LastLine(ui))
            ui.Click("btnImportTip", ui.WriteSection(150, 0))
            ' The tip import still leaves the chord at 200, so the earlier profile was kept.
            Assert.Equal(200, Double.Parse(ui.Text("txtRootChord")), 2)
        End Using
    End Sub
End Class
