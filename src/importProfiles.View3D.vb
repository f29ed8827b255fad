' Draws an oblique pseudo-3D preview of root and tip profiles, cutting paths and G-code wire
' positions into a bitmap shown in picVisu3d. The mouse handlers change the shared pan (offset3D,
' lastMousePos, isDragging) and zoom (zoom3D) state that Draw3DView reads on each redraw.
' Parameter text boxes call ComputeGeometry once original points exist, and UpdateStockSizeDisplay
' derives the stock block size from root points and offset tip points. Helpers shift a profile so
' the far-left end of its longest span is at the origin, and resample a polyline into evenly
' spaced points.
Imports System.Drawing.Drawing2D

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Compares every pair of points (O(n²)) to find the widest XY span, takes its smaller-X end as
    ''' the origin, returns that origin through baX/baY, shifts the list in place and returns the
    ''' span length. Example: (0,0),(10,1),(5,3) gives squared distances 101, 34 and 29, so the
    ''' origin is (0,0) and the result is √101 ≈ 10.05. With fewer than two points it returns 0 and
    ''' leaves baX/baY unchanged.
    ''' </summary>
    Private Function NormalizeToBA(ByRef pts As List(Of Point3D), ByRef baX As Double, ByRef baY As Double) As Double
        If pts Is Nothing OrElse pts.Count < 2 Then Return 0
        ' 1. Déterminer le bord d'attaque
        ' Note : On cherche l'extrême gauche (Min X)
        ' 2. Décaler tous les points pour que le BA soit en 0,0
        Dim maxDist As Double = 0
        Dim p1 As Point3D = pts(0)
        Dim p2 As Point3D = pts(0)
        For i As Integer = 0 To pts.Count - 1
            For j As Integer = i + 1 To pts.Count - 1
                Dim d = (pts(i).X - pts(j).X) ^ 2 + (pts(i).Y - pts(j).Y) ^ 2
                If d > maxDist Then
                    maxDist = d
                    p1 = pts(i)
                    p2 = pts(j)
                End If
            Next
        Next
        ' When both ends have the same X, p2 is chosen.
        Dim ba As Point3D = If(p1.X < p2.X, p1, p2)
        baX = ba.X
        baY = ba.Y
        For i As Integer = 0 To pts.Count - 1
            ' Z is reset to 0 here, so any Z the points carried is dropped.
            pts(i) = New Point3D(pts(i).X - baX, pts(i).Y - baY, 0)
        Next
        Return Math.Sqrt(maxDist)
    End Function

    ''' <summary>
    ''' Commas become dots so "12,5" reads as 12.5; any text that fails to parse yields 0. For
    ''' example, "1,234.5" becomes "1.234.5", which fails and gives 0.
    ''' </summary>
    Private Function GetSafeDouble(txt As String) As Double
        Dim s = txt.Replace(",", ".")
        Dim v As Double = 0
        Double.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, v)
        Return v
    End Function

    ''' <summary>
    ''' Width is the X span of root points together with tip points shifted by sweep and dihedral,
    ''' plus one side margin on each side. Example: root X 0..100, tip X 0..60 with sweep 20 gives
    ''' tip 20..80, a span of 100, and with margin 5 the width is 110.00.
    ''' </summary>
    Private Sub UpdateStockSizeDisplay()
        Dim offsetX = GetSafeDouble(txtBackSweep.Text)
        Dim offsetY = GetSafeDouble(txtDihedral.Text)
        Dim marginSides = GetSafeDouble(txtStockRLMargin.Text)
        Dim marginBottom = GetSafeDouble(txtBottomMargin.Text)
        Dim minX As Double = 0
        Dim maxX As Double = 0
        Dim minY As Double = 0
        Dim allPoints As New List(Of Point3D)
        If rootPoints IsNot Nothing AndAlso rootPoints.Count > 0 Then allPoints.AddRange(rootPoints)
        If tipPoints IsNot Nothing AndAlso tipPoints.Count > 0 Then
            For Each p In tipPoints
                ' Tip points are moved into the root's frame: sweep shifts X, dihedral shifts Y,
                ' and Z is dropped.
                allPoints.Add(New Point3D(p.X + offsetX, p.Y + offsetY, 0))
            Next
        End If
        If allPoints.Count > 0 Then
            minX = allPoints.Min(Function(p) p.X)
            maxX = allPoints.Max(Function(p) p.X)
            minY = allPoints.Min(Function(p) p.Y)
            Dim maxY As Double = allPoints.Max(Function(p) p.Y)
            Dim w = (maxX - minX) + (2 * marginSides)
            txtStockWidth.Text = w.ToString("F2", Globalization.CultureInfo.InvariantCulture)
            ' The bottom margin is added twice, the same way the side margin is.
            Dim hauteurBrute = (maxY - minY) + (2 * marginBottom)
            txtStockHeight.Text = hauteurBrute.ToString("F2", Globalization.CultureInfo.InvariantCulture)
        Else
            txtStockWidth.Text = "0.00"
            txtStockHeight.Text = "0.00"
        End If
    End Sub

    ''' <summary>
    ''' Where this runs, a change to these boxes reaches both OnParameterChanged and OnParamChanged.
    ''' </summary>
    Private Sub InitInteractivity()
        For Each ctrl In {txtBackSweep, txtDihedral, txtStockRLMargin, txtBottomMargin, txtLeftkerf, txtRightkerf}
            AddHandler ctrl.TextChanged, AddressOf OnParameterChanged
        Next
    End Sub
    Private Sub OnParameterChanged(sender As Object, e As EventArgs)
        ' Recomputes when either original list has points, so a tip loaded alone still triggers
        ' ComputeGeometry.
        If rootPointsOriginal.Count > 0 OrElse tipPointsOriginal.Count > 0 Then
            ComputeGeometry()
        End If
    End Sub

    Private Sub OnParamChanged(sender As Object, e As EventArgs) Handles txtBackSweep.TextChanged, txtDihedral.TextChanged, txtStockRLMargin.TextChanged, txtBottomMargin.TextChanged, txtLeftkerf.TextChanged, txtRightkerf.TextChanged
        ' Unlike OnParameterChanged, this handler only reacts once root points are loaded.
        If rootPointsOriginal IsNot Nothing AndAlso rootPointsOriginal.Count > 0 Then ComputeGeometry()
    End Sub
    Private Sub picVisu3d_MouseDown(sender As Object, e As MouseEventArgs) Handles picVisu3d.MouseDown
        ' The right button does not start a pan.
        If e.Button = MouseButtons.Left Or e.Button = MouseButtons.Middle Then
            isDragging = True
            lastMousePos = e.Location
        End If
    End Sub

    Private Sub picVisu3d_MouseUp(sender As Object, e As MouseEventArgs) Handles picVisu3d.MouseUp
        ' Releasing any button ends the pan.
        isDragging = False
    End Sub

    ''' <summary>
    ''' Wire length defaults to wing length when its box is empty. The extra wire is split equally
    ''' on both sides, so the G-code paths are drawn beyond the profiles. Example: wing 600 and wire
    ''' 800 give halfOffset 100, zG −100 and zD 700.
    ''' </summary>
    Private Sub Draw3DView()
        Dim wingLength As Double = 0
        Dim wireLength As Double = 0
        ' --- 2) Wire ---
        If Me.txtWingLength IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Me.txtWingLength.Text) Then
            Double.TryParse(Me.txtWingLength.Text.Replace(",", "."),
                        Globalization.NumberStyles.Any,
                        Globalization.CultureInfo.InvariantCulture,
                        wingLength)
        End If
        If Me.txtWireLength IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Me.txtWireLength.Text) Then
            Double.TryParse(Me.txtWireLength.Text.Replace(",", "."),
                        Globalization.NumberStyles.Any,
                        Globalization.CultureInfo.InvariantCulture,
                        wireLength)
        Else
            wireLength = wingLength
        End If
        Dim halfOffset = (wireLength - wingLength) / 2
        Dim zG = -halfOffset
        Dim zD = wingLength + halfOffset

        ' G-code presence is judged from the G path alone; at least two points are needed to draw
        ' a line.
        Dim gcodeLen = If(Me.gcodePathG IsNot Nothing, Me.gcodePathG.Count, 0)
        ' --- GARDE DE TEST ---
        ' On vérifie que l'on a bien tous les objets nécessaires
        ' et qu'ils contiennent bien des points avant de lancer Graphics.FromImage
        Dim hasProfiles As Boolean = (rootExtrados IsNot Nothing AndAlso rootExtrados.Count > 0)
        Dim hasPaths As Boolean = (Me.pathRoot IsNot Nothing AndAlso Me.pathRoot.Count > 0 AndAlso Me.pathTip IsNot Nothing AndAlso Me.pathTip.Count > 0)
        Dim hasGcode As Boolean = (gcodeLen > 1)

        ' With nothing to draw, the method returns before building a bitmap, so the previous image
        ' stays on screen.
        If Not (hasProfiles OrElse hasPaths OrElse hasGcode) Then Exit Sub

        ' Vérification de sécurité pour éviter l'erreur "bounds 0 0"
        If picVisu3d.Width <= 0 Or picVisu3d.Height <= 0 Then Exit Sub

        ' Si on arrive ici, on est sûr de pouvoir créer la Bitmap
        Dim bmp As New Bitmap(picVisu3d.Width, picVisu3d.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(20, 20, 20))
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' CENTRE DES ORDONNÉES À zéro
            Dim originX As Double = (picVisu3d.Width / 2) + offset3D.X
            ' The origin is the picture's centre moved by the pan offset, and 0.8 of the zoom
            ' factor is applied as pixels per unit.
            Dim originY As Double = (picVisu3d.Height / 2) + offset3D.Y
            Dim scale As Double = zoom3D * 0.8
            ' Screen Y grows downward, so Y is negated. zOffset lifts a section upward on screen,
            ' which gives an oblique view where the tip is drawn wingLength units above the root.
            Dim projectedPoint As Func(Of Point3D, Double, PointF) =
            Function(point3D As Point3D, zOffset As Double) As PointF
                ' Application de la projection
                Return New PointF(CSng(originX + (point3D.X * scale)),
              CSng(originY + ((-point3D.Y - zOffset) * scale)))
            End Function

            Using penR As New Pen(Color.Red, 1), penD As New Pen(Color.DeepSkyBlue, 1)
                Using penStockPreview As New Pen(Color.FromArgb(80, Color.Gray), 1), penGcodeG As New Pen(Color.White, 1)
                    Using penGcodeD As New Pen(Color.Lime, 1)
                        ' 1. DESSIN DES COQUES (ROOT & TIP)
                        If hasProfiles Then
                            Dim nroot = rootExtrados.Count
                            Dim ntip = tipExtrados.Count

                            ' Stepping by 5 draws a sparse set of root-to-tip connecting lines,
                            ' limited to the shorter of the two lists.
                            For i As Integer = 0 To Math.Min(nroot, ntip) - 1 Step 5
                                g.DrawLine(penStockPreview, projectedPoint(rootExtrados(i), 0), projectedPoint(tipExtrados(i), wingLength))
                                If i < rootIntrados.Count AndAlso i < tipIntrados.Count Then
                                    g.DrawLine(penStockPreview, projectedPoint(rootIntrados(i), 0), projectedPoint(tipIntrados(i), wingLength))
                                End If
                            Next

                            ' DrawLines needs at least two points, so shorter lists are skipped.
                            If rootExtrados.Count > 1 Then g.DrawLines(penR, rootExtrados.Select(Function(p) projectedPoint(p, 0)).ToArray())
                            If rootIntrados.Count > 1 Then g.DrawLines(penR, rootIntrados.Select(Function(p) projectedPoint(p, 0)).ToArray())
                            If tipExtrados.Count > 1 Then g.DrawLines(penD, tipExtrados.Select(Function(p) projectedPoint(p, wingLength)).ToArray())
                            If tipIntrados.Count > 1 Then g.DrawLines(penD, tipIntrados.Select(Function(p) projectedPoint(p, wingLength)).ToArray())
                        End If

                        ' 3. DESSIN DES TRAJECTOIRES G-CODE
                        If hasGcode Then
                            ' The G path is drawn at the left wire end (zG) and the D path at the
                            ' right end (zD).
                            Dim pG = gcodePathG.Select(Function(p) projectedPoint(p, zG)).ToArray()
                            Dim pD = gcodePathD.Select(Function(p) projectedPoint(p, zD)).ToArray()
                            If pG.Length > 1 Then g.DrawLines(penGcodeG, pG)
                            If pD.Length > 1 Then g.DrawLines(penGcodeD, pD)
                        End If

                        ' 4. DESSIN DE L'OUTIL DE SIMULATION (Curseur)
                        Dim simIdx As Integer = TrackBar1.Value
                        Dim hasWire As Boolean = False
                        Dim ptG As PointF
                        Dim ptD As PointF
                        ' The TrackBar value indexes both lists. G-code points are used first,
                        ' then the cutting paths; if the index is out of range for both, no wire
                        ' is drawn.
                        If hasGcode AndAlso simIdx >= 0 AndAlso simIdx < gcodePathG.Count AndAlso simIdx < gcodePathD.Count Then
                            ptG = projectedPoint(gcodePathG(simIdx), zG)
                            ptD = projectedPoint(gcodePathD(simIdx), zD)
                            hasWire = True
                        ElseIf hasPaths AndAlso simIdx >= 0 AndAlso simIdx < pathRoot.Count AndAlso simIdx < pathTip.Count Then
                            ptG = projectedPoint(pathRoot(simIdx), 0)
                            ptD = projectedPoint(pathTip(simIdx), wingLength)
                            hasWire = True
                        End If

                        If hasWire Then
                            ' Dessin du fil de coupe
                            g.DrawLine(penGcodeG, ptG, ptD)
                            ' Points de contact
                            g.FillEllipse(Brushes.Yellow, ptG.X - 2, ptG.Y - 2, 4, 4)
                            g.FillEllipse(Brushes.Yellow, ptD.X - 2, ptD.Y - 2, 4, 4)
                        End If

                    End Using
                End Using
            End Using
        End Using

        ' The old bitmap is disposed before it is replaced, to free its GDI resources; the new one
        ' stays alive as the picture's image.
        If picVisu3d.Image IsNot Nothing Then picVisu3d.Image.Dispose()
        picVisu3d.Image = bmp
        picVisu3d.Refresh()
    End Sub
    Private Sub picVisu3d_Paint(sender As Object, e As PaintEventArgs) Handles picVisu3d.Paint
        ' Draws only when no image exists yet. Draw3DView itself calls Refresh, which raises Paint
        ' again, but by then Image is set, so there is no loop.
        If picVisu3d.Image Is Nothing AndAlso rootPoints.Count > 0 Then Draw3DView()
    End Sub
    Private Sub importProfiles_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        AddHandler picVisu3d.MouseEnter, AddressOf FocusVisu3dPicture
        ' Pre-checks the first two G-code list entries; the list must hold at least two items.
        clistGcode.SetItemChecked(0, True)
        clistGcode.SetItemChecked(1, True)
        AddHandler Open.Click, AddressOf OpenProject
        AddHandler SAVE.Click, AddressOf SaveProject
    End Sub
    Private Sub FocusVisu3dPicture(sender As Object, e As EventArgs)
        ' The wheel zoom only reaches the control that has the focus.
        picVisu3d.Focus()
    End Sub
    Private Sub picVisu3d_MouseWheel(sender As Object, e As MouseEventArgs) Handles picVisu3d.MouseWheel
        ' Zoom is multiplicative, so one notch in and one notch out return to the same scale; a
        ' zero delta counts as zooming out.
        If e.Delta > 0 Then zoom3D *= 1.1 Else zoom3D /= 1.1
        Draw3DView()
    End Sub

    Private Sub picVisu3d_MouseMove(sender As Object, e As MouseEventArgs) Handles picVisu3d.MouseMove
        If isDragging Then
            ' The pan moves by the distance since the last move event. Updating lastMousePos keeps
            ' the next delta relative, so the image follows the cursor exactly.
            offset3D.X += e.X - lastMousePos.X
            offset3D.Y += e.Y - lastMousePos.Y
            lastMousePos = e.Location
            Draw3DView()
        End If
    End Sub
    ''' <summary>
    ''' Builds cumulative arc lengths, then places targetCount points at equal distances along the
    ''' path, always with Z = 0. Example: (0,0),(10,0),(10,10) with 5 targets gives a total of 20,
    ''' targets 0,5,10,15,20, and points (0,0),(5,0),(10,0),(10,5),(10,10). A source with fewer than
    ''' two points is returned as the same list.
    ''' </summary>
    Private Function ResamplePath(source As List(Of Point3D), targetCount As Integer) As List(Of Point3D)
        If source Is Nothing OrElse source.Count < 2 Then Return source
        Dim result As New List(Of Point3D)
        ' 1. Calculer la longueur totale du chemin
        Dim distances As New List(Of Double)
        distances.Add(0)
        Dim totalDist As Double = 0
        For i As Integer = 0 To source.Count - 2
            Dim d = Math.Sqrt((source(i + 1).X - source(i).X) ^ 2 + (source(i + 1).Y - source(i).Y) ^ 2)
            totalDist += d
            distances.Add(totalDist)
        Next
        ' 2. Répartir les points d'arrivée régulièrement
        For i As Integer = 0 To targetCount - 1
            Dim targetDist As Double = (i * totalDist) / (targetCount - 1)
            ' Trouver dans quel segment se situe ce point
            Dim idx As Integer = 0
            ' The search stops at the last segment, so the final target lands on the last point
            ' with ratio 1.
            While idx < distances.Count - 2 AndAlso distances(idx + 1) < targetDist
                idx += 1
            End While
            ' Calcul linéaire entre les deux points du segment
            Dim segLen = distances(idx + 1) - distances(idx)
            Dim ratio As Double = 0
            ' A zero-length segment from duplicate points keeps ratio 0, which avoids dividing by
            ' zero.
            If segLen > 0 Then ratio = (targetDist - distances(idx)) / segLen
            Dim p1 = source(idx)
            Dim p2 = source(idx + 1)
            Dim pointInterp As New Point3D(
            p1.X + ratio * (p2.X - p1.X),
            p1.Y + ratio * (p2.Y - p1.Y),
            0)
            result.Add(pointInterp)
        Next
        Return result
    End Function

End Class
