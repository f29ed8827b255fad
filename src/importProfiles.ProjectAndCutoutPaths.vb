Imports System.IO
Imports netDxf
Imports System.Globalization
Imports netDxf.Entities
Imports System.Linq

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    Private Sub SaveProject()
        Using sfd As New SaveFileDialog()
            sfd.Filter = "Project WihoWi|*.whw"
            sfd.Title = "Sauvegarder le projet"
            If sfd.ShowDialog() = DialogResult.OK Then
                Dim sb As New System.Text.StringBuilder()

                ' 1. SECTION PARAMÈTRES
                sb.AppendLine("[SETTINGS]")
                sb.AppendLine($"BackSweep={txtBackSweep.Text}")
                sb.AppendLine($"Dihedral={txtDihedral.Text}")
                sb.AppendLine($"LeftKerf={txtLeftkerf.Text}")
                sb.AppendLine($"RightKerf={txtRightkerf.Text}")
                sb.AppendLine($"StockMarginLR={txtStockRLMargin.Text}")
                sb.AppendLine($"StockMarginBottom={txtBottomMargin.Text}")
                sb.AppendLine($"WireLength={txtWireLength.Text}")
                sb.AppendLine($"Feedrate={txtFeedRate.Text}")
                sb.AppendLine($"Temperature={txtTemperature.Text}")
                sb.AppendLine($"WingLength={txtWingLength.Text}")
                ' Booleans are written as True or False, which Boolean.TryParse reads back.
                sb.AppendLine($"IsFlippedX={isFlippedX}") ' Sauvegarde de l'inversion X
                sb.AppendLine($"IsFlippedY={isFlippedY}")

                ' 2. SECTION GÉOMÉTRIE (ORIGINALE - Injection DXF brute)
                sb.AppendLine("[DATA_ROOT_ORIG]")
                sb.AppendLine(SerializePoints(rootPointsOriginal))

                sb.AppendLine("[DATA_TIP_ORIG]")
                sb.AppendLine(SerializePoints(tipPointsOriginal))

                ' 3. SECTION GÉOMÉTRIE (POINTS DE SYNCHRONISATION)
                sb.AppendLine("[DATA_ROOT_SYNC]")
                sb.AppendLine(SerializePoints(rootPoints))

                sb.AppendLine("[DATA_TIP_SYNC]")
                sb.AppendLine(SerializePoints(tipPoints))

                ' 4. SECTION DÉCOUPES (CUTOUTS)
                sb.AppendLine("[CUTOUTS_ROOT_INT]")
                ' Only the original cutout lists are written; rootCutouts and the other working
                ' lists are not saved in the file.
                sb.AppendLine(SerializeCutouts(rootCutoutsOriginal))

                sb.AppendLine("[CUTOUTS_ROOT_EXT]")
                sb.AppendLine(SerializeCutouts(rootCutoutsExtradosOriginal))

                sb.AppendLine("[CUTOUTS_TIP_INT]")
                sb.AppendLine(SerializeCutouts(tipCutoutsOriginal))

                sb.AppendLine("[CUTOUTS_TIP_EXT]")
                sb.AppendLine(SerializeCutouts(tipCutoutsExtradosOriginal))

                ' Écriture du fichier
                File.WriteAllText(sfd.FileName, sb.ToString())
                txtStats.AppendText("✓ Projet et points de synchronisation sauvegardés." & vbCrLf)
            End If
        End Using
    End Sub

    Private Sub OpenProject()


        Using ofd As New OpenFileDialog()

            ofd.Filter = "Projet WihoWi|*.whw"
            ofd.Title = "Ouvrir un projet"

            If ofd.ShowDialog() = DialogResult.OK Then
                Dim lines As String() = File.ReadAllLines(ofd.FileName)
                Dim currentSection As String = ""

                ' Every list is cleared here, with the markers of the sections imported before:
                ' a section missing from the file leaves its list empty.
                ClearCurrentData()

                For Each line In lines
                    Dim dataLine = line.Trim()
                    If String.IsNullOrWhiteSpace(dataLine) Then Continue For

                    ' Détection des sections
                    If dataLine.StartsWith("[") Then
                        currentSection = dataLine
                        Continue For
                    End If

                    ' Traitement selon la section
                    Select Case currentSection
                        Case "[SETTINGS]"
                            Dim parts As String() = dataLine.Split("="c)
                            ' Lines without "=" are ignored.
                            If parts.Length < 2 Then Continue For

                            Select Case parts(0)
                                Case "BackSweep" : txtBackSweep.Text = parts(1)
                                Case "Dihedral" : txtDihedral.Text = parts(1)
                                Case "LeftKerf" : txtLeftkerf.Text = parts(1)
                                Case "RightKerf" : txtRightkerf.Text = parts(1)
                                Case "StockMarginLR" : txtStockRLMargin.Text = parts(1)
                                Case "StockMarginBottom" : txtBottomMargin.Text = parts(1)
                                Case "WireLength" : txtWireLength.Text = parts(1)
                                Case "Feedrate" : txtFeedRate.Text = parts(1)
                                Case "Temperature" : txtTemperature.Text = parts(1)
                                Case "WingLength" : txtWingLength.Text = parts(1)
                                ' A value that does not parse sets the flag to False.
                                Case "IsFlippedX" : Boolean.TryParse(parts(1), isFlippedX)
                                Case "IsFlippedY" : Boolean.TryParse(parts(1), isFlippedY)
                            End Select

                        Case "[DATA_ROOT_ORIG]" : DeserializePoints(dataLine, rootPointsOriginal)
                        Case "[DATA_TIP_ORIG]" : DeserializePoints(dataLine, tipPointsOriginal)
                        Case "[DATA_ROOT_SYNC]" : DeserializePoints(dataLine, rootPoints)
                        Case "[DATA_TIP_SYNC]" : DeserializePoints(dataLine, tipPoints)

                        Case "[CUTOUTS_ROOT_INT]" : DeserializeCutouts(dataLine, rootCutoutsOriginal)
                        Case "[CUTOUTS_ROOT_EXT]" : DeserializeCutouts(dataLine, rootCutoutsExtradosOriginal)
                        Case "[CUTOUTS_TIP_INT]" : DeserializeCutouts(dataLine, tipCutoutsOriginal)
                        Case "[CUTOUTS_TIP_EXT]" : DeserializeCutouts(dataLine, tipCutoutsExtradosOriginal)

                    End Select
                Next

                ' --- RECONSTRUCTION ---
                ' On restaure rootPoints et tipPoints UNIQUEMENT s'ils sont vides 
                ' (cas où l'utilisateur a supprimé ses points manuellement)
                If rootPoints.Count = 0 AndAlso rootPointsOriginal.Count > 0 Then
                    ' A new list is made so that later edits to rootPoints leave the originals
                    ' unchanged.
                    rootPoints = New List(Of Point3D)(rootPointsOriginal)
                End If
                If tipPoints.Count = 0 AndAlso tipPointsOriginal.Count > 0 Then
                    tipPoints = New List(Of Point3D)(tipPointsOriginal)
                End If

                ComputeGeometry() ' Recalcule rootExtrados, rootIntrados, etc.

                txtStats.AppendText("✓ Projet restauré. Synchronisation DXF conservée." & vbCrLf)
            End If

        End Using
    End Sub

    'Fonction utilitaire pour sérialiser
    Private Function SerializePoints(pts As List(Of Point3D)) As String
        If pts Is Nothing OrElse pts.Count = 0 Then Return ""
        ' Invariant culture keeps the decimal separator a dot, so it cannot clash with the ","
        ' between coordinates. Only X and Y are stored; Z is read back as 0.
        Return String.Join(";", pts.Select(Function(p) $"{p.X.ToString(CultureInfo.InvariantCulture)},{p.Y.ToString(CultureInfo.InvariantCulture)}"))
    End Function

    Private Function SerializeCutouts(list As List(Of List(Of Point3D))) As String
        If list Is Nothing OrElse list.Count = 0 Then Return ""
        Dim cutoutStrings As New List(Of String)

        For Each c In list
            cutoutStrings.Add(SerializePoints(c))
        Next

        ' In the file format, "|" separates cutouts, ";" separates points and "," separates
        ' coordinates. An empty cutout writes an empty string, which is dropped on load.
        Return String.Join("|", cutoutStrings)
    End Function

    Private Sub DeserializePoints(data As String, ByRef target As List(Of Point3D))
        ' Each section holds its data on one line. Because the target is cleared first, a second
        ' non-blank line in the same section replaces the first.
        target.Clear()

        If String.IsNullOrWhiteSpace(data) Then Exit Sub

        Dim pts = data.Split(";"c)

        For Each pStr In pts
            Dim coords = pStr.Split(","c)

            ' Entries that do not have exactly two fields are skipped without notice.
            If coords.Length = 2 Then

                target.Add(New Point3D(GetSafeDouble(coords(0)), GetSafeDouble(coords(1)), 0))

            End If

        Next

    End Sub

    Private Sub DeserializeCutouts(data As String, ByRef target As List(Of List(Of Point3D)))
        target.Clear()

        If String.IsNullOrWhiteSpace(data) Then Exit Sub

        Dim cutouts = data.Split("|"c)

        For Each cutoutStr In cutouts

            Dim cList As New List(Of Point3D)

            DeserializePoints(cutoutStr, cList)

            ' Cutouts that produce no points are not added, so reloading can shorten the list.
            If cList.Count > 0 Then target.Add(cList)

        Next

    End Sub

    Private Sub ClearCurrentData()

        ' A project holds no DXF markers, so those of the sections imported before are dropped.
        rootDxfData = New WingDxfData()
        tipDxfData = New WingDxfData()
        rootPoints.Clear()
        tipPoints.Clear()
        rootPointsOriginal.Clear()
        tipPointsOriginal.Clear()

        rootCutoutsOriginal.Clear()
        rootCutoutsExtradosOriginal.Clear()
        tipCutoutsOriginal.Clear()
        tipCutoutsExtradosOriginal.Clear()

    End Sub

    Private Function GetInsertionIndices(skinPoints As List(Of Point3D), cutouts As List(Of List(Of Point3D))) As List(Of Integer)

        ' Retourne simplement les index d'insertion sans modifier les listes

        Dim indices As New List(Of Integer)()

        ' With no cutouts, GenerateSegmentedPath only produces the final skin stretch.
        If cutouts Is Nothing OrElse cutouts.Count = 0 Then Return indices

        For Each cutout In cutouts

            ' An empty cutout gets no index, so the index list can be shorter than the cutout
            ' list.
            If cutout.Count = 0 Then Continue For

            ' After ReorderCutoutForVerticalEntry, the first point is the cutout's extreme-Y entry
            ' point.
            Dim firstPoint = cutout(0)

            Dim closestIdx As Integer = 0

            Dim minDist As Double = Double.MaxValue

            ' Trouver le point de la peau le plus proche du premier point de la découpe
            For i As Integer = 0 To skinPoints.Count - 1

                Dim dist = Math.Sqrt(Math.Pow(skinPoints(i).X - firstPoint.X, 2) + Math.Pow(skinPoints(i).Y - firstPoint.Y, 2))

                If dist < minDist Then
                    minDist = dist
                    closestIdx = i
                End If

            Next

            indices.Add(closestIdx)

        Next

        ' Sorting separates each index from the cutout it came from. GenerateSegmentedPath pairs
        ' the k-th index with the k-th cutout, so the cutout lists passed in must already be in
        ' skin order.
        Return indices.OrderBy(Function(x) x).ToList()

    End Function


    Private Sub GenerateSegmentedPath(skinR As List(Of Point3D), skinT As List(Of Point3D),
                                     cutsR As List(Of List(Of Point3D)), cutsT As List(Of List(Of Point3D)),
                                     ByRef outR As List(Of Point3D), ByRef outT As List(Of Point3D))

        outR = New List(Of Point3D)
        outT = New List(Of Point3D)

        Dim currIdxRoot As Integer = 0
        Dim currIdxTip As Integer = 0
        ' This length is in the same units as the profile coordinates.
        Dim segmentResolution As Double = 0.15 ' Résolution des segments de peau

        ' Récupère les indices d'insertion pour les deux profils
        Dim insertIdxList_Root As List(Of Integer) = GetInsertionIndices(skinR, cutsR)
        Dim insertIdxList_Tip As List(Of Integer) = GetInsertionIndices(skinT, cutsT)

        For k As Integer = 0 To Math.Min(insertIdxList_Root.Count, insertIdxList_Tip.Count) - 1

            Dim targetIndexRoot As Integer = insertIdxList_Root(k)
            ' Root and tip entries are paired by position; a root cutout with no partner on the
            ' tip is left out.
            Dim targetIndexTip As Integer = insertIdxList_Tip(k)

            ' --- 1. Départ vers la découpe (Peau) ---
            Dim lenR = GetPathLength(skinR, currIdxRoot, targetIndexRoot)
            Dim lenT = GetPathLength(skinT, currIdxTip, targetIndexTip)

            ' Subdivision de la peau avec interpolation proportionnelle
            Dim steps = CInt(Math.Max(1, Math.Ceiling(Math.Max(lenR, lenT) / segmentResolution)))
            For s As Integer = 0 To steps - 1
                Dim t = s / steps
                ' Interpole la position sur chaque profil proportionnellement à la longueur
                outR.Add(GetPointOnPathAt(skinR, currIdxRoot, targetIndexRoot, t, lenR))
                outT.Add(GetPointOnPathAt(skinT, currIdxTip, targetIndexTip, t, lenT))
            Next
            ' The loop never reaches t = 1, so the insertion point is added here explicitly.
            outR.Add(skinR(targetIndexRoot))
            outT.Add(skinT(targetIndexTip))

            ' --- 2. Passage DANS la découpe ---
            ' Trouver quel point de la découpe est le plus proche de la position actuelle
            Dim entryPointIdxInCut = FindBestStartIndex(cutsR(k), outR.Last())

            Dim rpath = ReorderListFromIndex(cutsR(k), entryPointIdxInCut)
            Dim tpath = ReorderListFromIndex(cutsT(k), entryPointIdxInCut)

            ' Subdivision de la découpe avec interpolation proportionnelle
            ' Only the points that both cutouts hold are paired.
            Dim pairCount As Integer = Math.Min(rpath.Count, tpath.Count)
            For i As Integer = 0 To pairCount - 1
                ' Mod wraps the last point back to the first so the loop closes. If the cutout
                ' already ends on its first point, this last segment has zero length and adds one
                ' point.
                Dim nextI = (i + 1) Mod pairCount
                Dim segLenR = GetDist(rpath(i), rpath(nextI))
                Dim segLenT = GetDist(tpath(i), tpath(nextI))
                Dim segSteps = CInt(Math.Max(1, Math.Ceiling(Math.Max(segLenR, segLenT) / segmentResolution)))
                For s As Integer = 0 To segSteps - 1
                    Dim t = s / segSteps
                    outR.Add(Lerp(rpath(i), rpath(nextI), t))
                    outT.Add(Lerp(tpath(i), tpath(nextI), t))
                Next
            Next

            ' Revenir au point d'insertion sur la peau
            outR.Add(skinR(targetIndexRoot))
            outT.Add(skinT(targetIndexTip))
            ' The next stretch starts here. With the indices in ascending order the start is never
            ' past the end; equal indices give a length of 0 and a single point.
            currIdxRoot = targetIndexRoot
            currIdxTip = targetIndexTip
        Next

        ' --- 3. Fin du Profil RESTANT ---
        Dim remRoot = skinR.Count - 1
        Dim remTip = skinT.Count - 1
        Dim lenRemR = GetPathLength(skinR, currIdxRoot, remRoot)
        Dim lenRemT = GetPathLength(skinT, currIdxTip, remTip)
        Dim stepsRem = CInt(Math.Max(1, Math.Ceiling(Math.Max(lenRemR, lenRemT) / segmentResolution)))
        For s As Integer = 0 To stepsRem - 1
            Dim t = s / stepsRem
            ' Interpole proportionnellement sur chaque profil
            outR.Add(GetPointOnPathAt(skinR, currIdxRoot, remRoot, t, lenRemR))
            outT.Add(GetPointOnPathAt(skinT, currIdxTip, remTip, t, lenRemT))
        Next
        outR.Add(skinR(remRoot))
        outT.Add(skinT(remTip))
    End Sub


    ''' <summary>
    ''' Calcule la position interpolée sur un path segment (segment fini temporaire).
    ''' Utilisé pour subdiviser un segment DXF Root/Tip de façon proportionnelle.
    ''' </summary>
    Private Function GetPointOnPathAt(path As List(Of Point3D), startIdx As Integer, endIdx As Integer, t As Double, totalDist As Double) As Point3D

        ' t is clamped so that the ends return the exact path points rather than interpolated
        ' ones.
        If t <= 0 Then Return path(startIdx)
        If t >= 1 Then Return path(endIdx)

        ' totalDist fourni en argument - calculé une seule fois dans l'appelant
        Dim targetDist = t * totalDist
        Dim traveled As Double = 0

        For k As Integer = startIdx To endIdx - 1

            Dim stepDist = GetDist(path(k), path(k + 1))

            ' The point is found on the first segment whose running length reaches targetDist, and
            ' placed by the fraction of that segment still needed.
            If traveled + stepDist >= targetDist Then
                Dim localT = (targetDist - traveled) / stepDist
                Return Lerp(path(k), path(k + 1), localT)
            End If

            traveled += stepDist

        Next

        ' This is reached only when rounding leaves targetDist just beyond the summed length.
        Return path(endIdx)

    End Function


    Private Function GetPathLength(path As List(Of Point3D), startIdx As Integer, endIdx As Integer) As Double

        Dim dist As Double = 0

        ' When startIdx is not below endIdx, the loop does not run and the length is 0.
        For k As Integer = startIdx To endIdx - 1

            dist += GetDist(path(k), path(k + 1))

        Next

        Return dist

    End Function

    Private Function GetDist(p1 As Point3D, p2 As Point3D) As Double

        ' Distance 2D (X, Y) pour la longueur de l'envergure
        Return Math.Sqrt(Math.Pow(p2.X - p1.X, 2) + Math.Pow(p2.Y - p1.Y, 2))

    End Function

    Private Function Lerp(p1 As Point3D, p2 As Point3D, t As Double) As Point3D

        ' Z is always set to 0; only X and Y are interpolated.
        Return New Point3D(p1.X + (p2.X - p1.X) * t, p1.Y + (p2.Y - p1.Y) * t, 0)
    End Function

    Private Function FindBestStartIndex(cutout As List(Of Point3D), entryTarget As Point3D) As Integer
        Dim bestIdx As Integer = 0
        Dim minDist As Double = Double.MaxValue
        For i As Integer = 0 To cutout.Count - 1
            Dim d = GetDist(cutout(i), entryTarget)
            If d < minDist Then
                minDist = d : bestIdx = i
            End If
        Next
        Return bestIdx
    End Function


    Private Function ReorderListFromIndex(list As List(Of Point3D), startIndex As Integer) As List(Of Point3D)

        ' Réordonne la liste du startIndex jusqu'à la fin, puis du début jusqu'à startIndex

        Dim res As New List(Of Point3D)
        For i As Integer = 0 To list.Count - 1
            ' This rotates the list. For example, with 5 points and startIndex 3 the order is 3,
            ' 4, 0, 1, 2.
            res.Add(list((startIndex + i) Mod list.Count))
        Next
        Return res

    End Function

    ''' <summary>
    ''' Construit le chemin COMPLET : extrados + découpes, puis intrados inversé + découpes.
    ''' Parcourt : Extrados (racine → saumon) avec ses découpes → Intrados (saumon → racine) avec ses découpes
    ''' </summary>
    Private Sub BuildFullCyclePathWithCutouts(ByRef fullRoot As List(Of Point3D), ByRef fullTip As List(Of Point3D))

        ' Sauvegarder les profils COPIES (pas les références)
        Dim rootExtradosCopy As New List(Of Point3D)(rootExtrados)
        Dim tipExtradosCopy As New List(Of Point3D)(tipExtrados)
        Dim rootIntradosCopy As New List(Of Point3D)(rootIntrados)
        Dim tipIntradosCopy As New List(Of Point3D)(tipIntrados)

        ' On déclare d'abord les variables avec Dim, puis on les affecte dans le If
        
        Dim rootCutoutsFirstPass As List(Of List(Of Point3D))
        Dim tipCutoutsFirstPass As List(Of List(Of Point3D))
        Dim rootCutoutsReturn As List(Of List(Of Point3D))
        Dim tipCutoutsReturn As List(Of List(Of Point3D))
        
        ' The flip swaps which cutout sets go with the first pass and which go with the return
        ' pass.
        If isFlippedY Then
            ' Flip Y : découpes intrados au premier passage, découpes extrados au retour
            rootCutoutsFirstPass = rootCutouts
            tipCutoutsFirstPass = tipCutouts
            rootCutoutsReturn = rootCutoutsExtrados
            tipCutoutsReturn = tipCutoutsExtrados
        Else
            ' Sans flip Y : découpes extrados au premier passage, découpes intrados au retour
            rootCutoutsFirstPass = rootCutoutsExtrados
            tipCutoutsFirstPass = tipCutoutsExtrados
            rootCutoutsReturn = rootCutouts
            tipCutoutsReturn = tipCutouts
        End If
        
        ' On each pass, every cutout is entered from one Y extreme: Y max when the flag is True, Y
        ' min otherwise.
        Dim firstPassEntryAtMaxY As Boolean = Not isFlippedY
        Dim returnEntryAtMaxY As Boolean = isFlippedY
        
        ' Trier les cutouts du premier passage (sans déplacer de cutout vers l'autre face!)
        Dim sortedRootCutouts = SortCutoutsForPath(rootCutoutsFirstPass, True)
        Dim sortedTipCutouts = SortCutoutsForPath(tipCutoutsFirstPass, True)
        
        Dim reorderedRootCutouts As New List(Of List(Of Point3D))
        Dim reorderedTipCutouts As New List(Of List(Of Point3D))
        
        For i As Integer = 0 To Math.Min(sortedRootCutouts.Count, sortedTipCutouts.Count) - 1
            reorderedRootCutouts.Add(ReorderCutoutForVerticalEntry(sortedRootCutouts(i), firstPassEntryAtMaxY))
            reorderedTipCutouts.Add(ReorderCutoutForVerticalEntry(sortedTipCutouts(i), firstPassEntryAtMaxY))
        Next
        
        ' ==== GÉNÉRER LE CHEMIN DE LA PREMIÈRE PARTIE ====
        Dim firstPassRoot As New List(Of Point3D)
        Dim firstPassTip As New List(Of Point3D)

        ' The first pass walks the upper (extrados) copies of both profiles.
        GenerateSegmentedPath(rootExtradosCopy, tipExtradosCopy, reorderedRootCutouts, reorderedTipCutouts, firstPassRoot, firstPassTip)

        fullRoot.AddRange(firstPassRoot)
        fullTip.AddRange(firstPassTip)

        ' ========== CHANGER DE SENS ==========
        ' Inverser l'intrados pour revenir vers la racine
        rootIntradosCopy.Reverse()
        tipIntradosCopy.Reverse()

        ' ==== GÉNÉRER LES CUTOUTS DU RETOUR ====
        Dim sortedRootCutoutsBack = SortCutoutsForPath(rootCutoutsReturn, False)
        Dim sortedTipCutoutsBack = SortCutoutsForPath(tipCutoutsReturn, False)

        Dim reorderedRootCutoutsBack As New List(Of List(Of Point3D))
        Dim reorderedTipCutoutsBack As New List(Of List(Of Point3D))

        For i As Integer = 0 To Math.Min(sortedRootCutoutsBack.Count, sortedTipCutoutsBack.Count) - 1
            reorderedRootCutoutsBack.Add(ReorderCutoutForVerticalEntry(sortedRootCutoutsBack(i), returnEntryAtMaxY))
            reorderedTipCutoutsBack.Add(ReorderCutoutForVerticalEntry(sortedTipCutoutsBack(i), returnEntryAtMaxY))
        Next

        Dim returnPassRoot As New List(Of Point3D)
        Dim returnPassTip As New List(Of Point3D)

        GenerateSegmentedPath(rootIntradosCopy, tipIntradosCopy, reorderedRootCutoutsBack, reorderedTipCutoutsBack, returnPassRoot, returnPassTip)

        ' Ajouter ces segments inversés (en sautant le premier point qui a déjà été ajouté)
        If returnPassRoot.Count > 0 Then
            ' This assumes the reversed lower profile starts on the same point where the upper
            ' profile ended.
            fullRoot.AddRange(returnPassRoot.Skip(1))  ' Skip(1) pour éviter la répétition du point d'entrée
            fullTip.AddRange(returnPassTip.Skip(1))
        End If

    End Sub


    ''' <summary>
    ''' Trie les cutouts par leur position le long du profil (coordonnée X du premier point).
    ''' Pour le trip aller : X croissant
    ''' Pour le trip retour : X décroissant
    ''' </summary>
    Private Function SortCutoutsForPath(cutouts As List(Of List(Of Point3D)), ascending As Boolean) As List(Of List(Of Point3D))
        If cutouts Is Nothing OrElse cutouts.Count = 0 Then Return New List(Of List(Of Point3D))

        Dim sorted As List(Of List(Of Point3D))
        
        If ascending Then
            ' Aller: tri par X croissant
            sorted = cutouts.OrderBy(Function(c) c(0).X).ToList()
        Else
            ' Retour: tri par X décroissant
            sorted = cutouts.OrderByDescending(Function(c) c(0).X).ToList()
        End If
        
        Return sorted
    End Function

    ''' <summary>
    ''' Réorganise un cutout pour préparer l'entrée verticale.
    ''' Le nouveau point de départ du cutout est déterminé par : lookForMaxY = True → Y max, sinon Y min
    ''' Et le chemin interne du cutout est maintenu dans le sens original (ne pas reverser)
    ''' </summary>
    Private Function ReorderCutoutForVerticalEntry(cutout As List(Of Point3D), lookForMaxY As Boolean) As List(Of Point3D)
        ' Cutouts with fewer than 3 points are returned as they are, without rotation or closing.
        If cutout Is Nothing OrElse cutout.Count < 3 Then Return cutout

        ' Trouver le point extrême (Y max pour attacher a l'extrados ou  Y min intrados)
        Dim entryIdx As Integer = 0
        Dim extremeY As Double = If(lookForMaxY, Double.MinValue, Double.MaxValue)

        For i As Integer = 0 To cutout.Count - 1
            ' Comparisons are strict, so when several points share the extreme Y, the first one
            ' wins.
            If (lookForMaxY AndAlso cutout(i).Y > extremeY) OrElse (Not lookForMaxY AndAlso cutout(i).Y < extremeY) Then
                extremeY = cutout(i).Y
                entryIdx = i
            End If
        Next

        ' Reordonner SANS inversion : from entryIdx, go around the loop in FORWARD direction
        ' This maintains the original internal path without reversing
        Dim reordered As New List(Of Point3D)
        For i As Integer = 0 To cutout.Count - 1
            Dim idx = (entryIdx + i) Mod cutout.Count
            reordered.Add(cutout(idx))
        Next

        ' Fermer le cutout (assurer que le dernier point = le premier)
        If Math.Abs(reordered.Last().X - reordered.First().X) > 0.001 OrElse Math.Abs(reordered.Last().Y - reordered.First().Y) > 0.001 Then
            reordered.Add(New Point3D(reordered.First().X, reordered.First().Y, reordered.First().Z))
        End If

        Return reordered
    End Function

End Class
