' Part of the import form that prepares the root and tip profiles read from DXF data: it clears
' imported data, checks that both profiles carry the same number of sync markers, draws a fitted
' preview, mirrors, translates and offsets point lists. The form's fields hold the shared state:
' the *Original point and cutout lists are what the flip buttons mirror in place before
' ComputeGeometry runs, while rootExtrados, rootIntrados, tipExtrados, tipIntrados and the cutout
' lists are what DrawProfiles renders into picProfiles. ValidateSyncPoints empties every list
' through ClearAllData when the marker counts differ, so callers should stop importing when it
' returns False.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Drawing
Imports netDxf
Imports netDxf.Entities
Imports System.Drawing.Drawing2D

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Empties every root and tip list, both the working and the *Original copies, so no part of an
    ''' earlier import survives into the next preview or geometry pass.
    ''' </summary>
    Private Sub ClearAllData()
        rootPoints.Clear()
        tipPoints.Clear()
        rootPointsOriginal.Clear()
        tipPointsOriginal.Clear()

        ' The DXF containers may not exist yet; only the ones present are emptied, while the
        ' form-level lists above and below are always cleared.
        If rootDxfData IsNot Nothing Then
            rootDxfData.MainProfile.Clear()
            rootDxfData.SyncPointsExtrados.Clear() ' CLEAR
            rootDxfData.SyncPointsIntrados.Clear() ' CLEAR
            rootDxfData.Cutouts.Clear()
            rootDxfData.CutoutsExtrados.Clear()
        End If

        If tipDxfData IsNot Nothing Then
            tipDxfData.MainProfile.Clear()
            tipDxfData.SyncPointsExtrados.Clear() ' CLEAR
            tipDxfData.SyncPointsIntrados.Clear() ' CLEAR
            tipDxfData.Cutouts.Clear()
            tipDxfData.CutoutsExtrados.Clear()
        End If

        rootCutouts.Clear()
        tipCutouts.Clear()
        rootCutoutsOriginal.Clear()
        tipCutoutsOriginal.Clear()

        rootCutoutsExtrados.Clear()
        tipCutoutsExtrados.Clear()
        rootCutoutsExtradosOriginal.Clear()
        tipCutoutsExtradosOriginal.Clear()
    End Sub


    ''' <summary>
    ''' Returns True whenever synchronized cutting is not in play or the counts agree; False only
    ''' after the user has been warned and all imported data has been wiped.
    ''' </summary>
    Private Function ValidateSyncPoints() As Boolean
        ' Si l'un des deux est manquant (pas un loft ou pas de point de synchro), on laisse passer
        If rootDxfData Is Nothing OrElse tipDxfData Is Nothing Then Return True

        ' Extrados and intrados markers are counted together, so a root with 2+1 and a tip with
        ' 1+2 pass, because only the totals are compared.
        Dim rootMarkers = rootDxfData.SyncPointsExtrados.Count + rootDxfData.SyncPointsIntrados.Count
        Dim tipMarkers = tipDxfData.SyncPointsExtrados.Count + tipDxfData.SyncPointsIntrados.Count

        ' Si pas de soudure définie, c'est ok, ça fonctionnera à la longueur
        If rootMarkers = 0 OrElse tipMarkers = 0 Then Return True

        ' Example: root 4 markers and tip 3 markers gives the error box, then ClearAllData, then
        ' False.
        If rootMarkers <> tipMarkers Then
            Dim msg As String = "ERREUR DE STRUCTURE DXF" & vbCrLf & vbCrLf &
                                String.Format("Le profil ROOT possède {0} points de synchronisation (Calque 3).", rootMarkers) & vbCrLf &
                                String.Format("Le profil TIP possède {0} points de synchronisation (Calque 3).", tipMarkers) & vbCrLf & vbCrLf &
                                "Pour une découpe 4 axes synchronisée, ces nombres doivent être identiques." & vbCrLf &
                                "L'importation est annulée et les données ont été effacées."

            MessageBox.Show(msg, "Incohérence de synchronisation", MessageBoxButtons.OK, MessageBoxIcon.Error)

            ClearAllData()

            Return False
        End If
        Return True
    End Function


    ''' <summary>
    ''' Translates the list so its bounding-box lower-left corner lands on (mX, mY) and flattens Z
    ''' to 0. Example: (5,3) and (10,8) with mX 2, mY 1 become (2,1) and (7,6). The list is changed
    ''' in place and the reference is never replaced.
    ''' </summary>
    Private Sub AlignProfile(ByRef pts As List(Of Point3D), mX As Double, mY As Double)
        If pts.Count = 0 Then Return
        Dim minX = pts.Min(Function(p) p.X)
        Dim minY = pts.Min(Function(p) p.Y)
        For i = 0 To pts.Count - 1
            Dim p = pts(i)
            pts(i) = New Point3D(p.X - minX + mX, p.Y - minY + mY, 0)
        Next
    End Sub


    ' ========================================================================
    ' MOTEUR DE DESSIN (WYSIWYG)
    ' ========================================================================
    Private Sub DrawProfiles()
        ' A zero-width control cannot back a Bitmap, and with nothing to draw the current image is
        ' left as it is.
        If picProfiles.Width <= 0 Then Return
        Dim hasProfiles = (rootExtrados.Count > 0 OrElse tipExtrados.Count > 0)
        Dim hasPath = (pathRoot IsNot Nothing AndAlso pathRoot.Count > 0)
        If Not hasProfiles And Not hasPath Then Return

        ' A new bitmap is drawn off screen and only then swapped into the PictureBox, and the old
        ' image is disposed so repeated redraws do not keep GDI bitmaps alive.
        Dim bmp As New Bitmap(picProfiles.Width, picProfiles.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.Black)
            g.SmoothingMode = SmoothingMode.AntiAlias

            ' --- CALCUL DES ÉCHELLES ET LIMITES (AUTO-FIT) ---
            Dim allPts As New List(Of Point3D)
            ' The fit covers both profiles and all their cutouts, so root and tip share one scale
            ' and one origin and can be compared directly.
            allPts.AddRange(rootExtrados) : allPts.AddRange(rootIntrados)
            allPts.AddRange(tipExtrados) : allPts.AddRange(tipIntrados)
            rootCutouts.ForEach(Sub(list) allPts.AddRange(list))
            tipCutouts.ForEach(Sub(list) allPts.AddRange(list))
            rootCutoutsExtrados.ForEach(Sub(list) allPts.AddRange(list))
            tipCutoutsExtrados.ForEach(Sub(list) allPts.AddRange(list))

            ' Path points are used for the fit only when no profile or cutout point exists.
            If allPts.Count = 0 Then
                If hasPath Then allPts.AddRange(pathRoot) : allPts.AddRange(pathTip)
            End If
            If allPts.Count > 0 Then

                Dim minX As Double = allPts.Min(Function(p) p.X)
                Dim maxX As Double = allPts.Max(Function(p) p.X)
                Dim minY As Double = allPts.Min(Function(p) p.Y)
                Dim maxY As Double = allPts.Max(Function(p) p.Y)
                ' Width and height are clamped to at least 1 so a flat or single-point set cannot
                ' divide by zero.
                Dim totalW As Double = Math.Max(1.0, maxX - minX)
                Dim totalH As Double = Math.Max(1.0, maxY - minY)
                ' Fits the extent into 85% of the control on the tighter axis and centres it.
                ' Example: a 400x300 box and a 200x50 extent give sc = min(340/200, 255/50) = 1.7,
                ' offX = (400-340)/2 = 30 and offY = (300-85)/2 = 107.5.
                Dim sc As Double = Math.Min((picProfiles.Width * 0.85) / totalW, (picProfiles.Height * 0.85) / totalH)
                Dim offX As Double = (picProfiles.Width - (totalW * sc)) / 2
                Dim offY As Double = (picProfiles.Height - (totalH * sc)) / 2

                ' Margins come from the text boxes as model units, so the stock rectangle grows
                ' with the drawing scale; GetSafeDouble turns them into numbers.
                Dim rlMargin As Double = GetSafeDouble(txtStockRLMargin.Text)
                Dim topBottomMargin As Double = GetSafeDouble(txtBottomMargin.Text)

                ' The stock rectangle extends rlMargin beyond the extent on the left and right and
                ' topBottomMargin above and below; rectY is the screen Y of its top edge under the
                ' same flipped-Y mapping as ToScreen.
                Dim rectX As Single = CSng(offX + (-rlMargin * sc))
                Dim rectY As Single = CSng(picProfiles.Height - (offY + ((totalH + topBottomMargin) * sc)))
                Dim rectW As Single = CSng(((totalW) + 2 * rlMargin) * sc)
                Dim rectH As Single = CSng(((totalH) + 2 * topBottomMargin) * sc)

                Using sp As New Pen(Color.FromArgb(150, Color.DimGray), 1.0F) With {.DashStyle = DashStyle.Dash}
                    g.DrawRectangle(sp, rectX, rectY, rectW, rectH)

                    Using szone As New SolidBrush(Color.FromArgb(20, Color.White))
                        g.FillRectangle(szone, rectX, rectY, rectW, rectH)

                    End Using
                End Using

                ' --- DESSIN ---
                DrawOneList(g, rootExtrados, Color.Red, sc, minX, minY, offX, offY)
                ' Root outlines are drawn in red and tip outlines in cyan, all through the shared
                ' sc, minX, minY, offX and offY, so they overlay in true relative position.
                DrawOneList(g, rootIntrados, Color.Red, sc, minX, minY, offX, offY)
                DrawOneList(g, tipExtrados, Color.Cyan, sc, minX, minY, offX, offY)
                DrawOneList(g, tipIntrados, Color.Cyan, sc, minX, minY, offX, offY)

                ' Intrados cutouts are drawn in green and extrados cutouts in pink, each contour
                ' closed as a polygon.
                DrawCutouts(g, rootCutouts, Color.SpringGreen, sc, minX, minY, offX, offY)
                DrawCutouts(g, tipCutouts, Color.SpringGreen, sc, minX, minY, offX, offY)

                DrawCutouts(g, rootCutoutsExtrados, Color.Pink, sc, minX, minY, offX, offY)
                DrawCutouts(g, tipCutoutsExtrados, Color.Pink, sc, minX, minY, offX, offY)
            End If

        End Using
        ' The null-conditional call covers the first draw, when the control has no image yet.
        picProfiles.Image?.Dispose()
        picProfiles.Image = bmp
    End Sub


    ''' <summary>
    ''' Draws each contour as a closed polygon with one shared pen; contours with fewer than 2
    ''' points are skipped, and a Nothing or empty outer list draws nothing.
    ''' </summary>
    Private Sub DrawCutouts(g As Graphics, cutouts As List(Of List(Of Point3D)), c As Color, sc As Double, minX As Double, minY As Double, offX As Double, offY As Double)
        If cutouts Is Nothing OrElse cutouts.Count = 0 Then Return
        Using gPen As New Pen(c, 1.2F)
            For Each p As List(Of Point3D) In cutouts
                If p.Count < 2 Then Continue For

                ' On utilise une expression lambda pour transformer chaque point avant de faire le tableau
                Dim screenPoints() As PointF = p.Select(Function(pt) ToScreen(pt, sc, minX, minY, offX, offY)).ToArray()

                g.DrawPolygon(gPen, screenPoints)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Example with sc 1.7, minX and minY 0, offX 30, offY 107.5 and a height of 300: the point
    ''' (100,50) maps to (200, 300-(107.5+85)) = (200, 107.5).
    ''' </summary>
    Private Function ToScreen(pt As Point3D, sc As Double, minX As Double, minY As Double, offX As Double, offY As Double) As PointF
        ' Same mapping as the stock rectangle in DrawProfiles: Y is measured up from the bottom.
        Return New PointF(CSng(offX + (pt.X - minX) * sc), CSng(picProfiles.Height - (offY + (pt.Y - minY) * sc)))
    End Function

    ''' <summary>
    ''' Uses its own fixed mapping rather than the auto-fit one: X is scaled and shifted by a
    ''' quarter of the control width (integer division), Y is scaled, flipped and lifted 20 pixels
    ''' off the bottom, with no minimum subtracted. The points are drawn as an open polyline.
    ''' </summary>
    Private Sub DrawOneProfile(g As Graphics, pts As List(Of Point3D), c As Color, sc As Double)
        If pts.Count < 2 Then Return
        Dim sp As PointF() = pts.Select(Function(pt) New PointF(CSng(pt.X * sc) + picProfiles.Width \ 4, picProfiles.Height - CSng(pt.Y * sc) - 20)).ToArray()
        Using p As New Pen(c, 1.5F) : g.DrawLines(p, sp) : End Using
    End Sub

    Private Sub SplitProfileByChord(allPts As List(Of Point3D), ByRef extrados As List(Of Point3D), ByRef intrados As List(Of Point3D))
        ' Both outputs are replaced by fresh empty lists before any check, so the caller's
        ' references always change, even on the early return.
        extrados = New List(Of Point3D)() : intrados = New List(Of Point3D)()

        ' Profiles with fewer than 10 points leave both outputs empty.
        If allPts.Count < 10 Then Return

        ' Brute-force search of every pair for the longest chord, O(n²) in the point count; the
        ' strict comparison keeps the first pair found when several are equally long.
        Dim maxSq As Double = 0 : Dim p1Idx As Integer = 0 : Dim p2Idx As Integer = 0
        Dim dist2 As Double
        For i = 0 To allPts.Count - 1
            For j = i + 1 To allPts.Count - 1
                Dim d = (allPts(i).X - allPts(j).X) ^ 2 + (allPts(i).Y - allPts(j).Y) ^ 2
                If d > maxSq Then maxSq = d : p1Idx = i : p2Idx = j
            Next
        Next

        Dim dist1 As Double = Math.Sqrt(allPts(p1Idx).X ^ 2 + allPts(p1Idx).Y ^ 2)
        dist2 = Math.Sqrt(allPts(p2Idx).X ^ 2 + allPts(p2Idx).Y ^ 2)
        Dim newExtrados As New List(Of Point3D)()
        Dim newIntrados As New List(Of Point3D)()
    End Sub

    ''' <summary>
    ''' Returns the left end of the profile's longest chord. Example: (0,0), (100,5) and (50,10)
    ''' have their longest chord between (0,0) and (100,5), so (0,0) is returned. Nothing or fewer
    ''' than 2 points yields the origin.
    ''' </summary>
    Private Function GetBAPoint(pts As List(Of Point3D)) As Point3D
        If pts Is Nothing OrElse pts.Count < 2 Then Return New Point3D(0, 0, 0)
        Dim maxSq As Double = 0 : Dim p1 As Point3D = pts(0) : Dim p2 As Point3D = pts(0)
        For i = 0 To pts.Count - 1
            For j = i + 1 To pts.Count - 1
                Dim d = (pts(i).X - pts(j).X) ^ 2 + (pts(i).Y - pts(j).Y) ^ 2
                If d > maxSq Then maxSq = d : p1 = pts(i) : p2 = pts(j)
            Next
        Next
        ' When both ends have the same X, the second point of the pair is returned; if all points
        ' coincide, p1 and p2 both remain pts(0).
        Return If(p1.X < p2.X, p1, p2)
    End Function

#Region "Flips and offsets"

    ''' <summary>
    ''' Shifts every point of every contour in place by (dx, dy) and sets Z to 0; a Nothing list is
    ''' ignored.
    ''' </summary>
    Private Sub OffsetCutoutsList(ByVal list As List(Of List(Of Point3D)), ByVal dx As Double, ByVal dy As Double)
        If list IsNot Nothing Then
            For Each contour In list
                For i As Integer = 0 To contour.Count - 1
                    contour(i) = New Point3D(contour(i).X + dx, contour(i).Y + dy, 0)
                Next
            Next
        End If
    End Sub

    Private Sub btnFlipX_Click(sender As Object, e As EventArgs) Handles btnFlipX.Click
        ' The flip state and back sweep are toggled only when at least one checked profile
        ' actually holds points, so clicking with nothing loaded changes nothing.
        If (clFlip.GetItemChecked(0) AndAlso rootPointsOriginal.Count > 0) Or
           (clFlip.GetItemChecked(1) AndAlso tipPointsOriginal.Count > 0) Then
            isFlippedX = Not isFlippedX

            ' Mirroring in X swaps the leading and trailing edges, so the sweep is measured from
            ' the other edge. For example, root 300, tip 200 and back sweep 40 give 60. A box
            ' that is empty or not numeric counts as 0, as in ComputeGeometry.
            Dim newBsw = GetSafeDouble(txtRootChord.Text) - GetSafeDouble(txtTipChord.Text) - GetSafeDouble(txtBackSweep.Text)
            txtBackSweep.Text = CStr(newBsw)
        End If

        ' The mirror is applied to the *Original lists, and ComputeGeometry runs afterwards, so
        ' the flip persists across later recomputations and repeated clicks undo each other.
        If clFlip.GetItemChecked(0) AndAlso rootPointsOriginal.Count > 0 Then
            ApplySimpleFlips(rootPointsOriginal, rootCutoutsOriginal, rootCutoutsExtradosOriginal, True, False)
        End If
        If clFlip.GetItemChecked(1) AndAlso tipPointsOriginal.Count > 0 Then
            ApplySimpleFlips(tipPointsOriginal, tipCutoutsOriginal, tipCutoutsExtradosOriginal, True, False)

        End If

        ComputeGeometry()
    End Sub


    ''' <summary>
    ''' Unlike the X flip, isFlippedY toggles whenever either item is checked, even if that profile
    ''' has no points.
    ''' </summary>
    Private Sub btnFlipY_Click(sender As Object, e As EventArgs) Handles btnFlipY.Click
        If clFlip.GetItemChecked(0) OrElse clFlip.GetItemChecked(1) Then
            isFlippedY = Not isFlippedY
        End If

        ' Appliquer le flip Y si le profil est en mode FLIP
        If clFlip.GetItemChecked(0) AndAlso rootPointsOriginal.Count > 0 Then
            ApplySimpleFlips(rootPointsOriginal, rootCutoutsOriginal, rootCutoutsExtradosOriginal, False, True)
        End If
        If clFlip.GetItemChecked(1) AndAlso tipPointsOriginal.Count > 0 Then
            ApplySimpleFlips(tipPointsOriginal, tipCutoutsOriginal, tipCutoutsExtradosOriginal, False, True)
        End If

        ' Recalculate geometry (with Y mirror already applied to PointsOriginal)
        ComputeGeometry()

    End Sub


    ''' <summary>
    ''' Mirrors the envelope and its cutouts in place about the centre of the envelope's bounding
    ''' box. The cutouts use the envelope's box rather than their own, so they keep their position
    ''' inside the profile. An empty envelope leaves everything untouched, cutouts included.
    ''' </summary>
    Private Sub ApplySimpleFlips(ByVal pts As List(Of Point3D), ByVal cutoutsIntrados As List(Of List(Of Point3D)),
                                 ByVal cutoutsExtrados As List(Of List(Of Point3D)), ByVal flipX As Boolean, ByVal flipY As Boolean)

        If pts.Count = 0 Then Return

        Dim minX As Double = pts.Min(Function(p) p.X)
        Dim maxX As Double = pts.Max(Function(p) p.X)
        Dim minY As Double = pts.Min(Function(p) p.Y)
        Dim maxY As Double = pts.Max(Function(p) p.Y)

        ' 1. Transformer l'enveloppe principale
        For i As Integer = 0 To pts.Count - 1
            Dim p = pts(i)
            ' Reflecting about the box centre keeps the box where it was. Example: with minX 0 and
            ' maxX 200, x = 30 becomes 170.
            If flipX Then p.X = minX + maxX - p.X
            If flipY Then p.Y = minY + maxY - p.Y
            pts(i) = p
        Next
        ' Seulement si on a inversé dans une direction (pas en continu)
        If flipX Xor flipY Then pts.Reverse()

        ' 2. Transformer les Cutouts (Intrados)
        If cutoutsIntrados IsNot Nothing Then
            For Each list In cutoutsIntrados
                For i As Integer = 0 To list.Count - 1
                    Dim p = list(i)
                    If flipX Then p.X = minX + maxX - p.X
                    If flipY Then p.Y = minY + maxY - p.Y
                    list(i) = p
                Next
                ' Each cutout is reversed for the same winding reason as the envelope.
                If flipX Xor flipY Then list.Reverse()
            Next
        End If

        ' 3. Transformer les Cutouts (Extrados)
        If cutoutsExtrados IsNot Nothing Then
            For Each list In cutoutsExtrados
                For i As Integer = 0 To list.Count - 1
                    Dim p = list(i)
                    If flipX Then p.X = minX + maxX - p.X
                    If flipY Then p.Y = minY + maxY - p.Y
                    list(i) = p
                Next
                If flipX Xor flipY Then list.Reverse()
            Next
        End If
    End Sub


    ''' <summary>
    ''' Moves a closed contour toward its inside by the full kerf using miter joins, and returns a
    ''' new list with the closing point repeated at the end. Kerf ≤ 0 or fewer than 3 points returns
    ''' a plain copy.
    ''' </summary>
    Private Function ApplyKerfToCutout(ByVal originalPath As List(Of Point3D), ByVal kerf As Double) As List(Of Point3D)

        If kerf <= 0 OrElse originalPath.Count < 3 Then Return New List(Of Point3D)(originalPath)

        ' Le Kerf (largeur de coupe) décale toutes les parois.
        ' Algorithme Miter (Onglet Pointu) avec vecteurs normaux moyens.

        Dim p As New List(Of Point3D)(originalPath)
        ' Retire le point de fermeture s'il est redondant
        If Math.Sqrt((p.First().X - p.Last().X) ^ 2 + (p.First().Y - p.Last().Y) ^ 2) < 0.001 Then p.RemoveAt(p.Count - 1)
        ' A duplicate closing point is dropped so it does not produce a zero-length edge; if fewer
        ' than 3 distinct points remain, the input is returned as a copy.
        Dim count = p.Count
        If count < 3 Then Return New List(Of Point3D)(originalPath)

        ' Calcul de l'orientation (Horaire ou Anti-Horaire)
        Dim area As Double = 0
        ' The shoelace sum gives twice the signed area: positive means counter-clockwise with Y
        ' up.
        For i As Integer = 0 To count - 1
            Dim j As Integer = (i + 1) Mod count
            area += (p(i).X * p(j).Y)
            area -= (p(j).X * p(i).Y)
        Next

        ' The left-hand normal (-dy, dx) points inside a counter-clockwise contour and outside a
        ' clockwise one, so flipping the sign makes the shift inward for either winding.
        Dim offsetDist As Double = If(area > 0, kerf, -kerf) ' Si CCW, offset en positif
        Dim out As New List(Of Point3D)

        For i As Integer = 0 To count - 1

            Dim prev As Point3D = p((i + count - 1) Mod count)
            Dim curr As Point3D = p(i)
            Dim [next] As Point3D = p((i + 1) Mod count)

            Dim dx1 = curr.X - prev.X
            Dim dy1 = curr.Y - prev.Y
            Dim v1 As New PointF(CSng(dx1), CSng(dy1))

            Dim dx2 = [next].X - curr.X
            Dim dy2 = [next].Y - curr.Y
            Dim v2 As New PointF(CSng(dx2), CSng(dy2))

            Dim l1 As Single = CSng(Math.Sqrt(v1.X * v1.X + v1.Y * v1.Y))
            Dim l2 As Single = CSng(Math.Sqrt(v2.X * v2.X + v2.Y * v2.Y))

            ' A zero-length neighbouring edge has no direction, so that vertex is kept unshifted.
            If l1 < 0.00001F OrElse l2 < 0.00001F Then
                out.Add(curr)
                Continue For
            End If

            ' Normales unitaires
            Dim n1 As PointF = New PointF(-v1.Y / l1, v1.X / l1)
            Dim n2 As PointF = New PointF(-v2.Y / l2, v2.X / l2)

            Dim mx As Single = n1.X + n2.X
            Dim my As Single = n1.Y + n2.Y
            Dim lm As Single = CSng(Math.Sqrt(mx * mx + my * my))

            ' Nearly opposite normals (sum shorter than 0.1) mean the path doubles back; the miter
            ' would blow up, so the point is pushed along the incoming edge's normal only.
            If lm < 0.1F Then
                ' Les normales forment un demi-tour (épingle à cheveux)
                out.Add(New Point3D(curr.X + n1.X * offsetDist, curr.Y + n1.Y * offsetDist, 0))
            Else
                Dim unitX As Single = mx / lm
                Dim unitY As Single = my / lm

                ' Calcul de la projection pour forcer la distance constante même dans les angles aigus
                Dim dot As Single = n1.X * unitX + n1.Y * unitY
                ' Dividing by the cosine between the edge normal and the bisector keeps both edges
                ' exactly kerf away. Example: at corner (10,0) of a CCW 10x10 square, dot ≈ 0.707
                ' and kerf 0.2 gives (9.8, 0.2). Clamping dot to 0.1 caps the miter length at 10
                ' times the kerf for very sharp corners.
                Dim dist As Double = offsetDist / Math.Max(0.1, dot)

                out.Add(New Point3D(curr.X + unitX * dist, curr.Y + unitY * dist, 0))
            End If
        Next

        ' On re-ferme le profil
        out.Add(out.First())
        ' The output always has one more point than the de-duplicated contour because the first
        ' point is appended again.
        Return out

    End Function

    ''' <summary>
    ''' Shifts the list in place by (dx, dy) and sets Z to 0.
    ''' </summary>
    Private Sub OffsetPoints(ByVal pts As List(Of Point3D), ByVal dx As Double, ByVal dy As Double)
        For i As Integer = 0 To pts.Count - 1
            pts(i) = New Point3D(pts(i).X + dx, pts(i).Y + dy, 0)
        Next
    End Sub

    ''' <summary>
    ''' Shifts every vertex by half the kerf along its normal bisector, toward the outside for
    ''' either winding, and returns a new list with the same number of points. The shift is not
    ''' miter-corrected, so at corners the edges end up closer than half a kerf. Fewer than 3 points
    ''' or kerf ≤ 0 returns a copy.
    ''' </summary>
    Private Function ApplyMinkowskiOffset(ByVal pts As List(Of Point3D), ByVal kerfValue As Double) As List(Of Point3D)

        If pts.Count < 3 OrElse kerfValue <= 0 Then Return New List(Of Point3D)(pts)

        Dim newPts As New List(Of Point3D)
        Dim offset As Double = kerfValue / 2.0
        Dim totalArea As Double = 0

        ' D'abord calculer la surface totale orientée pour l'extrados vs l'intrados
        For i As Integer = 0 To pts.Count - 1
            Dim j As Integer = (i + 1) Mod pts.Count
            totalArea += pts(i).X * pts(j).Y - pts(j).X * pts(i).Y
        Next
        ' A negative sum is named isCCW here, and outsideSign follows it: a positive-area contour
        ' gets -1, which turns its inward left normal outward. Example: corner (10,0) of the CCW
        ' 10x10 square with kerf 0.2 moves to about (10.07, -0.07).
        Dim isCCW As Boolean = (totalArea < 0)

        ' Unlike ApplyKerfToCutout, a repeated closing point is not removed here; it is stepped
        ' over when the neighbours are taken, so the first point and its repeat get the same shift.
        Dim last As Integer = pts.Count - 1
        If GetDist(pts(0), pts(last)) < 0.001 Then last -= 1
        For i As Integer = 0 To pts.Count - 1
            Dim pPrev = pts(If(i = 0, last, i - 1))
            Dim p = pts(i)
            Dim pNext = pts(If(i >= last, i - last, i + 1))

            ' Vecteurs
            Dim d1X = p.X - pPrev.X, d1Y = p.Y - pPrev.Y
            Dim d2X = pNext.X - p.X, d2Y = pNext.Y - p.Y

            ' Normals
            Dim len1 = Math.Sqrt(d1X * d1X + d1Y * d1Y)
            Dim len2 = Math.Sqrt(d2X * d2X + d2Y * d2Y)

            ' A zero-length edge, or normals that cancel exactly in a hairpin, leave the point
            ' where it is.
            If len1 > 0 AndAlso len2 > 0 Then
                ' Normales : nx = -dy, ny = dx
                Dim n1X = -d1Y / len1, n1Y = d1X / len1
                Dim n2X = -d2Y / len2, n2Y = d2X / len2

                ' Bisector is average of normals
                Dim bx = (n1X + n2X) / 2.0
                Dim by = (n1Y + n2Y) / 2.0
                Dim blen = Math.Sqrt(bx * bx + by * by)

                If blen > 0 Then
                    Dim outsideSign As Double = If(isCCW, 1.0, -1.0)
                    newPts.Add(New Point3D(p.X + (bx / blen * offset * outsideSign), p.Y + (by / blen * offset * outsideSign), 0))
                Else
                    newPts.Add(p)
                End If
            Else
                newPts.Add(p)
            End If
        Next

        Return newPts
    End Function

    ''' <summary>
    ''' Translates in place by (offX, offY) and flattens Z; Nothing or an empty list is ignored.
    ''' </summary>
    Private Sub OffsetProfile(ByRef pts As List(Of Point3D), offX As Double, offY As Double)
        If pts Is Nothing OrElse pts.Count = 0 Then Return
        For i = 0 To pts.Count - 1
            Dim p As Point3D = pts(i)
            pts(i) = New Point3D(p.X + offX, p.Y + offY, 0)
        Next

    End Sub

    ''' <summary>
    ''' X is measured from the minimum X, but Y is measured from the leftmost point's Y, so points
    ''' below that point end up below offY. Example: (5,2), (15,7) and (5,9) with offsets (10,20)
    ''' become (10,20), (20,25) and (10,27); on a tie in X the stable OrderBy keeps the earlier
    ''' point.
    ''' </summary>
    Private Sub ApplyTransform(pts As List(Of Point3D), offX As Double, offY As Double)
        If pts.Count = 0 Then Return
        Dim mX As Double = pts.Min(Function(p) p.X)
        ' Pour Y, on normalise par rapport au point le plus à gauche
        Dim mY As Double = pts.OrderBy(Function(p) p.X).First().Y
        For i = 0 To pts.Count - 1
            Dim p As Point3D = pts(i)
            pts(i) = New Point3D(p.X - mX + offX, p.Y - mY + offY, 0)
        Next
    End Sub


    ''' <summary>
    ''' Puts the left end of the longest chord, found with the same pair search and tie rule as
    ''' GetBAPoint, at (offX, offY). Nothing or fewer than 2 points is left unchanged. The search is
    ''' O(n²).
    ''' </summary>
    Private Sub NormalizeAndTransform(ByRef pts As List(Of Point3D), offX As Double, offY As Double)
        If pts Is Nothing OrElse pts.Count < 2 Then Return
        ' Recherche des deux points extrêmes
        Dim maxSq As Double = 0
        Dim p1 As Point3D = pts(0), p2 As Point3D = pts(0)
        For i = 0 To pts.Count - 1
            For j = i + 1 To pts.Count - 1
                Dim distSq = (pts(i).X - pts(j).X) ^ 2 + (pts(i).Y - pts(j).Y) ^ 2
                If distSq > maxSq Then maxSq = distSq : p1 = pts(i) : p2 = pts(j)
            Next
        Next
        Dim anchor As Point3D = If(p1.X < p2.X, p1, p2)
        Dim mX = anchor.X
        Dim mY = anchor.Y
        ' Every point moves by the same amount, so the shape is unchanged and only the anchor
        ' lands on the offsets; Z is reset to 0.
        For i = 0 To pts.Count - 1
            Dim p As Point3D = pts(i)
            pts(i) = New Point3D(p.X - mX + offX, p.Y - mY + offY, 0)
        Next
    End Sub

#End Region
End Class
