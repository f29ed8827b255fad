Imports netDxf
Imports System.IO

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

#Region "Functions"

    ' --- ACTION : LOAD & INITIALIZE ---
    Private Sub ComputeGeometry()
        Dim backSweep, dihedral, sideMargin, bottomMargin, leftKerf, rightKerf As Double
        Dim RootOffsetX, RootOffsetY, TipOffsetX, TipOffsetY, res As Double
        Dim tempRootE, tempRootI, tempTipE, tempTipI As New List(Of Point3D) ' Points synchrones
        ' Check if data is available to process
        Dim hasData As Boolean = (rootPointsOriginal.Count > 0 OrElse tipPointsOriginal.Count > 0)
        ' With neither outline loaded, the preview is cleared and nothing else changes.
        If Not hasData Then
            picProfiles.Image = Nothing
            Return
        End If

        ' All the work below runs only when ValidateSyncPoints returns True.
        If ValidateSyncPoints() Then
            ' Helper to get safe double values
            backSweep = GetSafeDouble(txtBackSweep.Text)
            dihedral = GetSafeDouble(txtDihedral.Text)
            sideMargin = GetSafeDouble(txtStockRLMargin.Text)
            bottomMargin = GetSafeDouble(txtBottomMargin.Text)
            leftKerf = GetSafeDouble(txtLeftkerf.Text)
            rightKerf = GetSafeDouble(txtRightkerf.Text)
            ' This is the resampling step length. Example: a 30-unit segment gives max(5, 30 /
            ' 0.15) = 200 steps.
            res = 0.15
            ' 0. Initialisation du stock
            rootPoints = rootPointsOriginal.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()
            tipPoints = tipPointsOriginal.Select(Function(p) New Point3D(p.X, p.Y, p.Z)).ToList()
            rootExtrados.Clear() : rootIntrados.Clear()
            tipExtrados.Clear() : tipIntrados.Clear()
            pathRoot.Clear() : pathTip.Clear()

            RootOffsetX = 0.0 : RootOffsetY = 0.0 : TipOffsetX = 0.0 : TipOffsetY = 0.0
            ' 1. Normalisation temporaire pour calcul des intersections, kerf, découpe profils
            If rootPoints.Count > 0 Then txtRootChord.Text = NormalizeToBA(rootPoints, RootOffsetX, RootOffsetY).ToString("F2")
            If tipPoints.Count > 0 Then txtTipChord.Text = NormalizeToBA(tipPoints, TipOffsetX, TipOffsetY).ToString("F2")

            ' 2. BLOCK KERF & DECOUPE PROFILS : On élargit l'aile circulairement
            If leftKerf > 0 AndAlso rootPoints.Count > 0 Then rootPoints = ApplyMinkowskiOffset(rootPoints, leftKerf)
            If rightKerf > 0 AndAlso tipPoints.Count > 0 Then tipPoints = ApplyMinkowskiOffset(tipPoints, rightKerf)
            ' 3. DECOUPE GLOBAL : On découpe l'aile sur Z pour éviter les retours
            If rootPoints.Count > 0 Then ProcessAndSplit(rootPoints, rootExtrados, rootIntrados)
            If tipPoints.Count > 0 Then ProcessAndSplit(tipPoints, tipExtrados, tipIntrados)

            ' 4. Synchronisation des pts.
            If rootPoints.Count > 0 AndAlso tipPoints.Count > 0 AndAlso rootDxfData IsNot Nothing AndAlso tipDxfData IsNot Nothing Then
                ' --- RE-GENERATION DES SEGMENTS SYNCHRONISES ---
                ' Important : on appelle cela ici car rootPoints est maintenant le stock défini
                ' Generer les paires synchrones sur l'extrado
                tempRootE = rootDxfData.SyncPointsExtrados.Select(Function(p) New Point3D(p.X - RootOffsetX, p.Y - RootOffsetY, p.Z)).ToList()
                tempRootI = rootDxfData.SyncPointsIntrados.Select(Function(p) New Point3D(p.X - RootOffsetX, p.Y - RootOffsetY, p.Z)).ToList()
                tempTipE = tipDxfData.SyncPointsExtrados.Select(Function(p) New Point3D(p.X - TipOffsetX, p.Y - TipOffsetY, p.Z)).ToList()
                tempTipI = tipDxfData.SyncPointsIntrados.Select(Function(p) New Point3D(p.X - TipOffsetX, p.Y - TipOffsetY, p.Z)).ToList()
                ' On force la vérification de tempRootI et tempTipI sur ces chemins
                tempRootI = tempRootI.OrderByDescending(Function(p) p.X).ToList() ' Ordre de balayage LE -> TE
                tempTipI = tempTipI.OrderByDescending(Function(p) p.X).ToList()   ' Ordre de balayage LE -> TE
                ' Resampling points sync entre racine et extremité
                ResampleSynchronized(rootExtrados, tipExtrados, tempRootE, tempTipE, res)
                ResampleSynchronized(rootIntrados, tipIntrados, tempRootI, tempTipI, res)
            End If

            ' 5. Offset cutouts, MARGES ET POSITION FINALE SUR STOCK
            rootCutouts.Clear
            rootCutoutsExtrados.Clear
            tipCutouts.Clear
            tipCutoutsExtrados.Clear

            ' Cutouts are rebuilt from the originals each time for the same reason.
            For Each c In rootCutoutsOriginal
                rootCutouts.Add(c.Select(Function(p) New Point3D(p.X - RootOffsetX, p.Y - RootOffsetY, p.Z)).ToList)
            Next
            For Each c In rootCutoutsExtradosOriginal
                rootCutoutsExtrados.Add(c.Select(Function(p) New Point3D(p.X - RootOffsetX, p.Y - RootOffsetY, p.Z)).ToList)
            Next
            For Each c In tipCutoutsOriginal
                tipCutouts.Add(c.Select(Function(p) New Point3D(p.X - TipOffsetX, p.Y - TipOffsetY, p.Z)).ToList)
            Next
            For Each c In tipCutoutsExtradosOriginal
                tipCutoutsExtrados.Add(c.Select(Function(p) New Point3D(p.X - TipOffsetX, p.Y - TipOffsetY, p.Z)).ToList)
            Next
            ' PART 1: CALCUL DU DECALAGE VERTICAL (LIFT)
            Dim yRootMin As Double = Double.MaxValue, yTipMin As Double = Double.MaxValue
            If rootExtrados.Count > 0 Then yRootMin = Math.Min(yRootMin, rootExtrados.Min(Function(p) p.Y))
            If rootIntrados.Count > 0 Then yRootMin = Math.Min(yRootMin, rootIntrados.Min(Function(p) p.Y))
            If tipExtrados.Count > 0 Then yTipMin = Math.Min(yTipMin, tipExtrados.Min(Function(p) p.Y))
            If tipIntrados.Count > 0 Then yTipMin = Math.Min(yTipMin, tipIntrados.Min(Function(p) p.Y))
            ' Calcul du déplacement vers le stock
            Dim liftMove As Double = bottomMargin - Math.Min(If(yRootMin = Double.MaxValue, 0, yRootMin), If(yTipMin = Double.MaxValue, 0, yTipMin))
            ' PART 2: DEPLACEMENT DES GEOMETRIES, PROFILS ET TRAVERSES VERS LE STOCK
            OffsetPoints(rootExtrados, sideMargin, liftMove) : OffsetPoints(rootIntrados, sideMargin, liftMove)
            OffsetCutoutsList(rootCutouts, sideMargin, liftMove)
            OffsetCutoutsList(rootCutoutsExtrados, sideMargin, liftMove)
            ' Le bout d'aile subit le sweep sur le X ET le dihedral sur le Y
            OffsetPoints(tipExtrados, sideMargin + backSweep, liftMove + dihedral)
            OffsetPoints(tipIntrados, sideMargin + backSweep, liftMove + dihedral)
            OffsetCutoutsList(tipCutouts, sideMargin + backSweep, liftMove + dihedral)
            OffsetCutoutsList(tipCutoutsExtrados, sideMargin + backSweep, liftMove + dihedral)
            ' --- BLOCK KERF ON CUTOUTS : On réduit l'ouverture des traverses de la moitié du kerf ---
            Dim kerfHalf As Double = Math.Min(leftKerf, rightKerf) / 2.0
            If kerfHalf > 0 Then
                For i As Integer = 0 To rootCutouts.Count - 1
                    rootCutouts(i) = ApplyKerfToCutout(rootCutouts(i), kerfHalf)
                Next
                For i As Integer = 0 To rootCutoutsExtrados.Count - 1
                    rootCutoutsExtrados(i) = ApplyKerfToCutout(rootCutoutsExtrados(i), kerfHalf)
                Next
                For i As Integer = 0 To tipCutouts.Count - 1
                    tipCutouts(i) = ApplyKerfToCutout(tipCutouts(i), kerfHalf)
                Next
                For i As Integer = 0 To tipCutoutsExtrados.Count - 1
                    tipCutoutsExtrados(i) = ApplyKerfToCutout(tipCutoutsExtrados(i), kerfHalf)
                Next
            End If
            ' 6. GENERATION TRAJECTOIRES GCODE
            pathRoot.Clear()
            pathTip.Clear()
            ' Scenario 1 : Extradod (Bord de fuite Root -> Bord de fuite Tip)
            If clistGcode.CheckedIndices.Count = 0 OrElse clistGcode.GetItemChecked(0) Then
                If rootExtrados.Count > 0 AndAlso tipExtrados.Count > 0 Then
                    ' Cutouts are ordered by their first point, so every cutout must have at least
                    ' one point. The order is ascending X here and descending X for the intrados.
                    GenerateSegmentedPath(rootExtrados, tipExtrados,
                        rootCutoutsExtrados.OrderBy(Function(c) c(0).X).ToList(),
                        tipCutoutsExtrados.OrderBy(Function(c) c(0).X).ToList(),
                        pathRoot, pathTip)
                End If
            End If
            ' Scenario 2 : Intradod (Bord d'attaque Root -> Bord d'attaque Tip)
            If clistGcode.CheckedIndices.Count = 0 OrElse clistGcode.GetItemChecked(1) Then
                If rootIntrados.Count > 0 AndAlso tipIntrados.Count > 0 Then
                    GenerateSegmentedPath(rootIntrados, tipIntrados,
                        rootCutouts.OrderByDescending(Function(c) c(0).X).ToList(),
                        tipCutouts.OrderByDescending(Function(c) c(0).X).ToList(),
                        pathRoot, pathTip)
                End If
            End If
            ' Both statements run only when a path exists, and the slider maximum is the last
            ' index.
            If pathRoot.Count > 0 Then TrackBar1.Maximum = pathRoot.Count - 1 : TrackBar1.Enabled = True
            ' UPDATE UI (Dimensions du stock et Longueur d'aile)
            UpdateStockSizeDisplay()
            ' The span never drops below 500.
            wingSpan = Math.Max(500, GetSafeDouble(txtWingLength.Text))
            RefreshPaths()
        End If

    End Sub
    Private Sub SynchronizeAllSegments(ByRef rootPath As List(Of Point3D), ByRef tipPath As List(Of Point3D),
                                   syncRoot As List(Of Point3D), syncTip As List(Of Point3D), res As Double)
        Dim finalRoot As New List(Of Point3D)
        Dim finalTip As New List(Of Point3D)
        ' 1. On construit les marqueurs de synchro dans l'ordre physique
        Dim rM As New List(Of Point3D) From {rootPath.First()}
        rM.AddRange(syncRoot) : rM.Add(rootPath.Last())
        Dim tM As New List(Of Point3D) From {tipPath.First()}
        tM.AddRange(syncTip) : tM.Add(tipPath.Last())
        ' Extra markers on the longer side are ignored. Only as many segments as the shorter
        ' marker list allows are built.
        Dim segCount As Integer = Math.Min(rM.Count, tM.Count) - 1
        Dim lastRIdx As Integer = 0
        Dim lastTIdx As Integer = 0
        For j As Integer = 0 To segCount - 1
            ' Searching from the previous index keeps every marker at or after the last one. This
            ' keeps GetRange counts at one or more.
            Dim rIdx As Integer = FindClosestIndex(rootPath, rM(j + 1), lastRIdx)
            Dim tIdx As Integer = FindClosestIndex(tipPath, tM(j + 1), lastTIdx)
            Dim rSub As List(Of Point3D) = rootPath.GetRange(lastRIdx, rIdx - lastRIdx + 1)
            Dim tSub As List(Of Point3D) = tipPath.GetRange(lastTIdx, tIdx - lastTIdx + 1)
            ' Métrique de résolution commune
            Dim rLen As Double = GetPathLength(rSub)
            Dim tLen As Double = GetPathLength(tSub)
            Dim numSteps As Integer = CInt(Math.Max(5, Math.Max(rLen, tLen) / res))
            ' Resampling synchrone
            Dim rRes As List(Of Point3D) = ResamplePath(rSub, numSteps)
            Dim tRes As List(Of Point3D) = ResamplePath(tSub, numSteps)
            If finalRoot.Count > 0 Then
                ' The first point of each later segment duplicates the previous end and is removed
                ' on both sides.
                rRes.RemoveAt(0) : tRes.RemoveAt(0)
            End If
            finalRoot.AddRange(rRes) : finalTip.AddRange(tRes)
            lastRIdx = rIdx : lastTIdx = tIdx
        Next
        ' Mise à jour stricte des listes originales passées par référence
        rootPath = finalRoot
        tipPath = finalTip
    End Sub
    Private Sub ResampleSynchronized(ByRef source As List(Of Point3D), ByRef partner As List(Of Point3D),
                                     sourceSync As List(Of Point3D), partnerSync As List(Of Point3D), res As Double)
        Dim src = source, partnerPath = partner
        ' With fewer than two points on either side, both lists are left as they are.
        If src.Count < 2 OrElse partnerPath.Count < 2 Then Exit Sub
        Dim finalSrc = New List(Of Point3D)
        Dim finalPartner = New List(Of Point3D)
        Dim lastSrcIdx = 0, lastPartnerIdx = 0

        ' On trie d'abord les points de synchro par ordre d'apparition dans le path
        ' pour éviter qu'un point synchro tardif allonge artificiellement un segment amont
        Dim sourceMarkers = sourceSync.OrderBy(Function(p) FindClosestIndex(src, p, 0)).ToList
        ' The path end is always the last marker, so the final round covers the whole path.
        If sourceMarkers.Count = 0 OrElse Not sourceMarkers.Last().Equals(src.Last()) Then sourceMarkers.Add(src.Last())

        Dim partnerMarkers = partnerSync.OrderBy(Function(p) FindClosestIndex(partnerPath, p, 0)).ToList
        If partnerMarkers.Count = 0 OrElse Not partnerMarkers.Last().Equals(partnerPath.Last()) Then partnerMarkers.Add(partnerPath.Last())
        ' When one side has fewer markers, its remaining rounds stay on its end point while the
        ' other side advances.
        Dim loopCount As Integer = Math.Max(sourceMarkers.Count, partnerMarkers.Count)
        For i As Integer = 0 To loopCount - 1
            ' 1. On récupère le marqueur sync (sauf pour le dernier tour où on force le point d'arrivée)
            ' 2. Si on est au dernier tour OU si le marqueur est le point d'arrivée réel
            Dim targetSrcPt = If(i < sourceMarkers.Count, sourceMarkers(i), src.Last())
            Dim targetPartnerPt = If(i < partnerMarkers.Count, partnerMarkers(i), partnerPath.Last())
            Dim sIdx = FindClosestIndex(src, targetSrcPt, lastSrcIdx)
            Dim pIdx = FindClosestIndex(partnerPath, targetPartnerPt, lastPartnerIdx)
            ' CORRECTION DU VERROUILLAGE : 
            ' Si on n'est pas au dernier tour, on s'assure que le marqueur ne s'est pas collé 
            ' à la toute fin de notre segment en cours par erreur de tri
            If i < loopCount - 1 Then
                ' A marker that is not the last one must not take the final point, so the closing
                ' segment still has at least one step; the clamp only applies while the previous
                ' segment ended before the second-to-last point.
                If sIdx >= src.Count - 1 And lastSrcIdx < src.Count - 2 Then sIdx = src.Count - 2
                If pIdx >= partnerPath.Count - 1 And lastPartnerIdx < partnerPath.Count - 2 Then pIdx = partnerPath.Count - 2
            End If
            ' The last round is forced to the true end of both paths.
            If i = loopCount - 1 Then
                sIdx = src.Count - 1 : pIdx = partnerPath.Count - 1
            End If
            Dim sSub = src.GetRange(lastSrcIdx, sIdx - lastSrcIdx + 1)
            Dim pSub = partnerPath.GetRange(lastPartnerIdx, pIdx - lastPartnerIdx + 1)
            ' Métrique commune pour le resampling synchrone
            Dim len1 As Double = GetPathLength(sSub)
            Dim len2 As Double = GetPathLength(pSub)
            Dim numSteps As Integer = CInt(Math.Max(5, Math.Max(len1, len2) / res))
            Dim rRes, pRes As List(Of Point3D)
            ' Gestion robuste du Resampling
            ' On évite les boucles inutiles ou les listes vides après ResamplePath
            If len1 < 0.001 Then
                ' Cas d'un segment nul : on remplit avec le point unique répété
                rRes = New List(Of Point3D)
                For k As Integer = 0 To numSteps - 1 : rRes.Add(src(sIdx)) : Next
            Else
                rRes = ResamplePath(sSub, numSteps)
            End If
            If len2 < 0.001 Then
                pRes = New List(Of Point3D)
                For k As Integer = 0 To numSteps - 1 : pRes.Add(partnerPath(pIdx)) : Next
            Else
                pRes = ResamplePath(pSub, numSteps)
            End If
            ' From the second segment on, the first resampled point equals the previous segment's
            ' end, so it is dropped on both sides to keep them paired.
            If finalSrc.Count > 0 Then rRes.RemoveAt(0) : pRes.RemoveAt(0)
            finalSrc.AddRange(rRes) : finalPartner.AddRange(pRes)
            lastSrcIdx = sIdx : lastPartnerIdx = pIdx
        Next
        ' On affecte les listes synchronisées aux listes EXTERNES via le mot clé ByRef
        source = finalSrc : partner = finalPartner
    End Sub
    Private Function SortSyncPointsByPath(profile As List(Of Point3D), syncPts As List(Of Point3D)) As List(Of Point3D)
        ' This uses the same path-index ordering as ResampleSynchronized.
        Return syncPts.OrderBy(Function(p) FindClosestIndex(profile, p, 0)).ToList()
    End Function
    Private Function GetPathLength(pts As List(Of Point3D)) As Double
        Dim d As Double = 0
        For i As Integer = 0 To pts.Count - 2
            ' Only X and Y count, and Z is ignored. A list with fewer than two points has length
            ' 0.
            d += Math.Sqrt(Math.Pow(pts(i + 1).X - pts(i).X, 2) + Math.Pow(pts(i + 1).Y - pts(i).Y, 2))
        Next
        Return d
    End Function
    Private Function FindClosestIndex(points As List(Of Point3D), target As Point3D, start As Integer) As Integer
        Dim idx As Integer = start : Dim minDist As Double = Double.MaxValue
        For i As Integer = start To points.Count - 1
            Dim d = Math.Sqrt(Math.Pow(points(i).X - target.X, 2) + Math.Pow(points(i).Y - target.Y, 2))
            ' A strict less-than keeps the earliest index on ties. If start is past the end, start
            ' is returned.
            If d < minDist Then minDist = d : idx = i
        Next
        Return idx
    End Function
#End Region
#Region "Drawing"
    Private Sub DrawOneList(g As Graphics, pts As List(Of Point3D), c As Color, sc As Double, minX As Double, minY As Double, offX As Double, offY As Double)
        ' DrawLines needs at least two points.
        If pts.Count < 2 Then Return
        ' Mapped like the stock rectangle and the cutouts, Y measured up from the bottom.
        Dim arr = pts.Select(Function(p) ToScreen(p, sc, minX, minY, offX, offY)).ToArray()
        Using pen As New Pen(c, 1.5)
            g.DrawLines(pen, arr)
        End Using
    End Sub


#End Region

End Class
