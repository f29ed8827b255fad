''' <summary>
''' Checks the main window's starting state and the images it draws, reading the bitmaps pixel by
''' pixel rather than through control state. Rows returns the indices of image rows that hold at
''' least one pixel passing a colour test. Drawn uses it, together with a matching column scan, to
''' get the bounding box of everything that differs from the background. Mouse input reaches the 3D
''' view by reflection on the protected Control event methods, and the box is measured before and
''' after each step.
''' </summary>
Public Class WindowTests
    <Fact>
    Public Sub MainWindowOpensWithBothSkinsChecked()
        Using ui As New Driver()
            Dim skins = ui.Find(Of CheckedListBox)("clistGcode")
            Assert.True(ui.Window.Visible)
            ' Order matters here: top skin must come before bottom skin in CheckedItems.
            Assert.Equal({"top skin", "bottom skin"}, skins.CheckedItems.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub BothProfilesAreDrawnInsideTheStockRectangle()
        Using ui = Driver.Loaded(0)
            Dim image = CType(ui.Find(Of PictureBox)("picProfiles").Image, Bitmap)
            ' The stock box is a faint grey fill on black; the root is red and the tip cyan.
            Dim stock = Rows(image, Function(c) c.R = c.G AndAlso c.G = c.B AndAlso c.R > 10 AndAlso c.R < 40)
            Dim profiles = Rows(image, Function(c) (c.R > 150 AndAlso c.G < 80) OrElse (c.R < 80 AndAlso c.G > 150 AndAlso c.B > 150))
            ' Profiles must start and end more than 10 rows inside the stock fill; Min and Max
            ' throw if no pixel matched.
            Assert.True(profiles.Min() > stock.Min() + 10, $"profiles start at row {profiles.Min()}, stock at {stock.Min()}")
            Assert.True(profiles.Max() < stock.Max() - 10, $"profiles end at row {profiles.Max()}, stock at {stock.Max()}")
        End Using
    End Sub

    <Fact>
    Public Sub WheelShrinksThe3dViewAndDragMovesIt()
        Using ui = Driver.Loaded(0)
            Dim view = ui.Find(Of PictureBox)("picVisu3d")
            ' The On* mouse methods are protected on Control, so they are reached through
            ' reflection with NonPublic and Instance flags.
            Dim send = Sub(name As String, button As MouseButtons, x As Integer, y As Integer, delta As Integer) _
                GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(view, {New MouseEventArgs(button, 0, x, y, delta)})
            Dim start = Drawn(view)
            ' A delta of -120 is one wheel notch toward the user, which must make the drawing
            ' narrower.
            send("OnMouseWheel", MouseButtons.None, 0, 0, -120)
            Dim zoomed = Drawn(view)
            Assert.True(zoomed.Width < start.Width, $"{zoomed.Width} columns drawn after the wheel, {start.Width} before")
            send("OnMouseDown", MouseButtons.Left, 100, 100, 0)
            send("OnMouseMove", MouseButtons.Left, 130, 120, 0)
            send("OnMouseUp", MouseButtons.Left, 130, 120, 0)
            Dim dragged = Drawn(view)
            ' A drag of 30 px right and 20 px down must shift the drawing by exactly those pixels.
            Assert.Equal(zoomed.Left + 30, dragged.Left)
            Assert.Equal(zoomed.Bottom + 20, dragged.Bottom)
        End Using
    End Sub

    ''' <summary>The bounds of what the 3D view drew on its dark background.</summary>
    Private Shared Function Drawn(view As PictureBox) As Rectangle
        Dim image = CType(view.Image, Bitmap)
        ' The bottom-left pixel is taken as the background colour, so that corner must stay
        ' undrawn.
        Dim background = image.GetPixel(0, image.Height - 1)
        Dim columns = Enumerable.Range(0, image.Width).Where(Function(x) Enumerable.Range(0, image.Height).Any(Function(y) image.GetPixel(x, y) <> background)).ToList()
        Dim drawnRows = Rows(image, Function(c) c <> background)
        ' The right and bottom values take Max + 1 because FromLTRB treats them as exclusive; Min
        ' throws if nothing was drawn.
        Return Rectangle.FromLTRB(columns.Min(), drawnRows.Min(), columns.Max() + 1, drawnRows.Max() + 1)
    End Function

    Private Shared Function Rows(image As Bitmap, match As Func(Of Color, Boolean)) As List(Of Integer)
        ' Calls GetPixel for every pixel until a row matches, so the cost grows with width times
        ' height.
        Return Enumerable.Range(0, image.Height).Where(Function(y) Enumerable.Range(0, image.Width).Any(Function(x) match(image.GetPixel(x, y)))).ToList()
    End Function
End Class
