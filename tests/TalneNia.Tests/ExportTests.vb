''' <summary>
''' Exports G-code from sections loaded through the Driver and checks the files that are written or
''' refused. Check toggles paths in clistGcode, btnExportGcode gets the target name through its save
''' dialog, and Driver.Axis reads back the coordinates of lines starting with X. A refusal leaves no
''' file, and any message box leaves its caption.
''' </summary>
Public Class ExportTests
    <Fact>
    Public Sub ExportWritesGcodeForBothSkins()
        Using ui = Driver.Loaded(2)
            Dim nc = ui.NewFile(".nc")
            ui.Click("btnExportGcode", nc)
            Dim lines = File.ReadAllLines(nc)
            Assert.Contains("M3 S370", lines)
            ' M30 must be the line before the last one.
            Assert.Equal("M30", lines(lines.Length - 2))
            Assert.True(Driver.Axis(nc, "X").Count > 100)
            ' With no wing length the wire cannot be carried out to the motors.
            ui.Find(Of TextBox)("txtWingLength").Text = ""
            Dim none = ui.NewFile(".nc")
            ui.Click("btnExportGcode", none)
            Assert.False(File.Exists(none))
        End Using
    End Sub

    <Fact>
    Public Sub ExportWithCutoutsEntersBothCutouts()
        ' No markers here, since markers with all three paths checked are refused, as
        ' AllThreePathsWithMarkersAreRefused shows.
        Using ui = Driver.Loaded(0)
            Dim skins = ui.NewFile(".nc")
            ui.Click("btnExportGcode", skins)
            ui.Check("cutout", True)
            Dim withCutouts = ui.NewFile(".nc")
            ui.Click("btnExportGcode", withCutouts)
            ' The cutouts reach past both skins, so the wire goes higher and lower.
            Assert.True(Driver.Axis(withCutouts, "Y").Max() > Driver.Axis(skins, "Y").Max() + 3)
            Assert.True(Driver.Axis(withCutouts, "Y").Min() < Driver.Axis(skins, "Y").Min() - 3)
        End Using
    End Sub

    <Fact>
    Public Sub CutoutsThatDifferBetweenRootAndTipStillExport()
        ' The root's top cutout has five corners, its highest last; the tip's has three, then none.
        For Each tipCorners In {3, 0}
            Using ui As New Driver()
                ' The fifth corner, (0.3c, 0.12c), is 24 mm up on this root.
                ui.Click("btnImportRoot", ui.WriteSection(200, 0, 5))
                ui.Click("btnImportTip", ui.WriteSection(150, 0, tipCorners))
                ui.Check("cutout", True)
                Dim full = ui.NewFile(".nc")
                ui.Click("btnExportGcode", full)
                ui.Check("top skin", False) : ui.Check("bottom skin", False)
                Dim cutoutsOnly = ui.NewFile(".nc")
                ui.Click("btnExportGcode", cutoutsOnly)
                Assert.True(File.Exists(full) AndAlso File.Exists(cutoutsOnly))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub AllThreePathsWithMarkersAreRefused()
        Using ui = Driver.Loaded(2)
            ui.Check("cutout", True)
            Dim nc = ui.NewFile(".nc")
            ui.Click("btnExportGcode", nc)
            Assert.Equal({"Conflit de Synchronisation"}, ui.Captions)
            Assert.False(File.Exists(nc))
        End Using
    End Sub

    <Fact>
    Public Sub PlayReplaysTheExportedPath()
        Using ui = Driver.Loaded(0)
            ui.Click("btnExportGcode", ui.NewFile(".nc"))
            ui.Click("btnPlay")
            ' Click pumps messages only once, so this loop keeps them flowing for a second so that
            ' playback can move the track bar.
            Dim until = DateTime.Now.AddSeconds(1)
            While DateTime.Now < until
                Application.DoEvents()
            End While
            Assert.True(ui.Find(Of TrackBar)("TrackBar1").Value > 5)
        End Using
    End Sub
End Class
