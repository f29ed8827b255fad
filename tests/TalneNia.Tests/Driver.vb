<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the main window and works it as a user does: a click on a button or a menu item runs
''' its handler, and each modal window that opens meanwhile is answered by a timer. A file
''' dialog gets the next file name; a message box is closed and its caption kept.
''' </summary>
Friend NotInheritable Class Driver
    Implements IDisposable

    Public ReadOnly Window As New importProfiles()
    Public ReadOnly Captions As New List(Of String)
    Public Shared ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "talnenia-" & Guid.NewGuid().ToString("N"))).FullName
    Private files As New Queue(Of String)

    Public Sub New()
        Window.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>A window with a 200 mm root and a 150 mm tip imported, each with that many markers.</summary>
    Public Shared Function Loaded(markers As Integer) As Driver
        Dim ui As New Driver()
        ui.Click("btnImportRoot", ui.WriteSection(200, markers))
        ui.Click("btnImportTip", ui.WriteSection(150, markers))
        Return ui
    End Function

    Public Function Find(Of T As Control)(name As String) As T
        Return CType(Window.Controls.Find(name, True).Single(), T)
    End Function

    Public Function Text(name As String) As String
        Return Find(Of Control)(name).Text
    End Function

    Public Sub Click(name As String, ParamArray answers() As String)
        files = New Queue(Of String)(answers)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, AddressOf Answer
            timer.Start()
            Dim item = Window.MainMenuStrip.Items.OfType(Of ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.Cast(Of ToolStripItem)()).FirstOrDefault(Function(m) m.Name = name)
            If item IsNot Nothing Then item.PerformClick() Else Find(Of Button)(name).PerformClick()
        End Using
        Application.DoEvents()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
            Dim fileName = dialog.Controls.OfType(Of ComboBox)().FirstOrDefault(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
            If fileName IsNot Nothing Then
                fileName.Text = files.Dequeue()
                dialog.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open" OrElse b.Text = "Save").PerformClick()
            Else
                Captions.Add(dialog.Text)
                dialog.Close()
            End If
        Next
    End Sub

    Public Sub Check(item As String, value As Boolean)
        Dim list = Find(Of CheckedListBox)(If(item = "Left", "clFlip", "clistGcode"))
        list.SetItemChecked(list.Items.IndexOf(item), value)
    End Sub

    Public Function NewFile(extension As String) As String
        Return Path.Combine(Folder, Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>
    ''' Writes a wing section DXF: a closed lens-shaped profile of the given chord, its leading
    ''' edge at the origin, a cutout through the top skin with that many corners (three of a
    ''' rectangle's, all four, or five with the last the highest), a rectangle through the bottom
    ''' skin and, when asked, that many POINTs on layer "3" (the first above the chord, the others
    ''' below).
    ''' </summary>
    Public Function WriteSection(chord As Double, markers As Integer, Optional topCorners As Integer = 4) As String
        Dim c = chord
        Dim sb As New System.Text.StringBuilder("0" & vbLf & "SECTION" & vbLf & "2" & vbLf & "ENTITIES" & vbLf)
        Dim pair = Sub(code As Integer, value As Double) sb.Append(code).Append(vbLf).Append(value.ToString(Globalization.CultureInfo.InvariantCulture)).Append(vbLf)
        Dim poly = Sub(pts As List(Of PointF))
                       sb.Append("0" & vbLf & "LWPOLYLINE" & vbLf & "8" & vbLf & "0" & vbLf)
                       pair(90, pts.Count) : pair(70, 1)
                       For Each p In pts
                           pair(10, p.X) : pair(20, p.Y)
                       Next
                   End Sub
        Dim profile As New List(Of PointF)
        For i = 0 To 39
            Dim x = c * (1 - Math.Cos(Math.PI * (i Mod 20) / 20)) / 2
            profile.Add(New PointF(CSng(If(i < 20, x, c - x)), CSng(If(i < 20, -1, 1) * 0.06 * c * Math.Sin(Math.PI * x / c))))
        Next
        poly(profile)
        Dim top = Rectangle(0.3 * c, 0.03 * c, 0.34 * c, 0.1 * c)
        If topCorners = 5 Then top(3) = New PointF(CSng(0.32 * c), CSng(0.1 * c)) : top.Add(New PointF(CSng(0.3 * c), CSng(0.12 * c)))
        If topCorners > 0 Then poly(top.Take(topCorners).ToList())
        poly(Rectangle(0.6 * c, -0.1 * c, 0.64 * c, -0.02 * c))
        For m = 1 To markers
            sb.Append("0" & vbLf & "POINT" & vbLf & "8" & vbLf & "3" & vbLf)
            pair(10, c * m / (markers + 1)) : pair(20, If(m = 1, 0.03, -0.03) * c) : pair(30, 0)
        Next
        sb.Append("0" & vbLf & "ENDSEC" & vbLf & "0" & vbLf & "EOF" & vbLf)
        Dim file = NewFile(".dxf")
        IO.File.WriteAllText(file, sb.ToString())
        Return file
    End Function

    Private Shared Function Rectangle(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As List(Of PointF)
        Return New List(Of PointF) From {New PointF(CSng(x0), CSng(y0)), New PointF(CSng(x1), CSng(y0)), New PointF(CSng(x1), CSng(y1)), New PointF(CSng(x0), CSng(y1))}
    End Function

    ''' <summary>The numbers that follow the given axis letter on the cutting moves of a G-code file.</summary>
    Public Shared Function Axis(file As String, letter As String) As List(Of Double)
        Return IO.File.ReadAllLines(file).Where(Function(l) l.StartsWith("X")).
            Select(Function(l) System.Text.RegularExpressions.Regex.Match(l, letter & "(-?[0-9.]+)")).Where(Function(m) m.Success).
            Select(Function(m) Double.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)).ToList()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Close()
        Window.Dispose()
    End Sub
End Class
