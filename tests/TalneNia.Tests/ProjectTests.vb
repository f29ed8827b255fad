''' <summary>
''' Round-trips projects through .whw files and checks what other controls show afterwards: the
''' sweep, the chords, the G-code, Flip X and the stock size. Driver.Loaded(0) gives a window whose
''' saved project reopens with a root chord of 200 and a tip chord of 150. The marker test saves a
''' project, opens it in a fresh window and in a Driver.Loaded(2) window, and compares the X axis of
''' both G-code exports. The last two tests edit text boxes and read derived values back without any
''' save.
''' </summary>
Public Class ProjectTests
    <Fact>
    Public Sub SavedProjectOpensWithItsSettingsAndProfiles()
        Dim project As String
        Using ui = Driver.Loaded(0)
            ui.Find(Of TextBox)("txtBackSweep").Text = "35"
            project = ui.NewFile(".whw")
            ui.Click("SAVE", project)
        End Using
        ' A fresh Driver means every value checked below can only come from the saved file.
        Using ui As New Driver()
            ui.Click("Open", project)
            Assert.Equal("35", ui.Text("txtBackSweep"))
            Assert.Equal(200, Double.Parse(ui.Text("txtRootChord")), 2)
            Assert.Equal(150, Double.Parse(ui.Text("txtTipChord")), 2)
        End Using
    End Sub

    <Fact>
    Public Sub OpeningAProjectForgetsTheMarkersImportedBefore()
        Dim project As String
        ' Collects the X axis values of each export so the two windows can be compared after the
        ' loop.
        Dim cuts As New List(Of List(Of Double))
        Using ui As New Driver()
            ui.Click("btnImportRoot", ui.WriteSection(300, 0))
            ui.Click("btnImportTip", ui.WriteSection(100, 0))
            project = ui.NewFile(".whw")
            ui.Click("SAVE", project)
        End Using
        ' Opened in a new window, then in one that holds other sections with markers.
        For Each ui In {New Driver(), Driver.Loaded(2)}
            Using ui
                ui.Click("Open", project)
                Dim nc = ui.NewFile(".nc")
                ui.Click("btnExportGcode", nc)
                cuts.Add(Driver.Axis(nc, "X"))
            End Using
        Next
        ' Identical X values show that markers already held by the Loaded(2) window have no effect
        ' once the project is opened.
        Assert.Equal(cuts(0), cuts(1))
    End Sub

    <Fact>
    Public Sub FlipXMeasuresTheSweepFromTheOtherEdge()
        Using ui = Driver.Loaded(0)
            ui.Check("Left", True)
            ui.Click("btnFlipX")
            ' With Left checked, the first flip shows 30 in the back sweep box.
            Assert.Equal("30", ui.Text("txtBackSweep"))
            ui.Find(Of TextBox)("txtBackSweep").Text = ""
            ui.Click("btnFlipX")
            ' The box was cleared before this flip, yet it still shows 50, so the value is not
            ' just the typed text sent back.
            Assert.Equal("50", ui.Text("txtBackSweep"))
        End Using
    End Sub

    <Fact>
    Public Sub MarginsWidenTheStock()
        Using ui As New Driver()
            ui.Click("btnImportRoot", ui.WriteSection(200, 0))
            ' Both boxes are parsed with the invariant culture, so the comparison does not depend
            ' on the machine's decimal separator.
            Dim height = Double.Parse(ui.Text("txtStockHeight"), Globalization.CultureInfo.InvariantCulture)
            Dim width = Double.Parse(ui.Text("txtStockWidth"), Globalization.CultureInfo.InvariantCulture)
            ui.Find(Of TextBox)("txtBottomMargin").Text = "15"
            ui.Find(Of TextBox)("txtStockRLMargin").Text = "25"
            ' Editing the two margin boxes must grow height and width by 10 each with no new
            ' import.
            Assert.Equal(height + 10, Double.Parse(ui.Text("txtStockHeight"), Globalization.CultureInfo.InvariantCulture), 2)
            Assert.Equal(width + 10, Double.Parse(ui.Text("txtStockWidth"), Globalization.CultureInfo.InvariantCulture), 2)
        End Using
    End Sub
End Class
