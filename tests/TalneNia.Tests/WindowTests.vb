Public Class WindowTests
    <Fact>
    Public Sub MainWindowOpensWithBothSkinsChecked()
        Using ui As New Driver()
            Dim skins = ui.Find(Of CheckedListBox)("clistGcode")
            Assert.True(ui.Window.Visible)
            Assert.Equal({"top skin", "bottom skin"}, skins.CheckedItems.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub BothProfilesAreDrawnInsideTheStockRectangle()
        Using ui As New Driver()
            ui.Click("btnImportRoot", ui.WriteSection(200, 0))
            ui.Click("btnImportTip", ui.WriteSection(150, 0))
            Dim image = CType(ui.Find(Of PictureBox)("picProfiles").Image, Bitmap)
            ' The stock box is a faint grey fill on black; the root is red and the tip cyan.
            Dim stock = Rows(image, Function(c) c.R = c.G AndAlso c.G = c.B AndAlso c.R > 10 AndAlso c.R < 40)
            Dim profiles = Rows(image, Function(c) (c.R > 150 AndAlso c.G < 80) OrElse (c.R < 80 AndAlso c.G > 150 AndAlso c.B > 150))
            Assert.True(profiles.Min() > stock.Min() + 10, $"profiles start at row {profiles.Min()}, stock at {stock.Min()}")
            Assert.True(profiles.Max() < stock.Max() - 10, $"profiles end at row {profiles.Max()}, stock at {stock.Max()}")
        End Using
    End Sub

    Private Shared Function Rows(image As Bitmap, match As Func(Of Color, Boolean)) As List(Of Integer)
        Return Enumerable.Range(0, image.Height).Where(Function(y) Enumerable.Range(0, image.Width).Any(Function(x) match(image.GetPixel(x, y)))).ToList()
    End Function
End Class
