' Splits a closed airfoil contour into upper and lower surfaces, turns matched root and tip point
' lists into four-axis hot-wire G-code, and replays the written file as an animated wire in a
' picture box. ProcessAndSplit produces the extrados and intrados lists that the export reads from
' form fields such as rootExtrados and tipIntrados. The export extrapolates each root/tip pair out
' to the motor planes, writes the file, then calls ParseGCodeFile, which loads gcodePathG,
' gcodePathD and gcodeFeedrates for the timer-driven simulation. The simulation shares
' currentStepIndex, the segment endpoints and TrackBar1, so PrepareNextSegment must run before the
' timer ticks.
Imports System.IO
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Drawing.Drawing2D
Imports netDxf

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

#Region "dxf process profiles"

    ''' <summary>
    ''' Finds the chord as the farthest pair of points, then walks the contour both ways from the
    ''' leading-edge end to the trailing-edge end. Both output lists start at the leading edge and
    ''' end at the trailing edge, so the two ends appear in both lists. Every output point has Z
    ''' forced to 0.
    ''' </summary>
    Private Sub ProcessAndSplit(allPts As List(Of Point3D), ByRef extrados As List(Of Point3D), ByRef intrados As List(Of Point3D))
        extrados = New List(Of Point3D)()
        intrados = New List(Of Point3D)()

        ' With fewer than 10 points (or Nothing), both ByRef lists come back as new empty lists
        ' rather than the caller's previous lists.
        If allPts Is Nothing OrElse allPts.Count < 10 Then Exit Sub

        ' Détermination de la corde
        Dim maxDistanceSq As Double = 0
        ' Brute-force search over every pair, so the cost grows with the square of the count: 200
        ' points means 19,900 distance checks. Only X and Y count. Squared distances are compared,
        ' so no square root is needed.
        Dim idx1, idx2 As Integer
        For i As Integer = 0 To allPts.Count - 1
            For j As Integer = i + 1 To allPts.Count - 1
                Dim distSq = Math.Pow(allPts(i).X - allPts(j).X, 2) + Math.Pow(allPts(i).Y - allPts(j).Y, 2)
                If distSq > maxDistanceSq Then
                    maxDistanceSq = distSq
                    idx1 = i
                    idx2 = j
                End If
            Next
        Next

        ' The chord end with the smaller X is the leading edge. If both X values are equal, idx2
        ' is taken.
        Dim idxBA As Integer = If(allPts(idx1).X < allPts(idx2).X, idx1, idx2)
        Dim idxBF As Integer = If(idxBA = idx1, idx2, idx1)

        ' Création des listes alignées (Y=0)
        Dim list1 As New List(Of Point3D)()
        Dim list2 As New List(Of Point3D)()

        ' Steps forward through the indices, wrapping past the end with Mod. This only traces one
        ' surface if allPts is ordered along the closed contour.
        Dim curr As Integer = idxBA
        While curr <> idxBF
            list1.Add(New Point3D(allPts(curr).X, allPts(curr).Y, 0))
            curr = (curr + 1) Mod allPts.Count
        End While
        list1.Add(New Point3D(allPts(idxBF).X, allPts(idxBF).Y, 0))

        ' Steps backward. Adding Count before Mod keeps the index non-negative: with 50 points,
        ' curr 0 becomes 49.
        curr = idxBA
        While curr <> idxBF
            list2.Add(New Point3D(allPts(curr).X, allPts(curr).Y, 0))
            curr = (curr - 1 + allPts.Count) Mod allPts.Count
        End While
        list2.Add(New Point3D(allPts(idxBF).X, allPts(idxBF).Y, 0))

        ' Affectation basée sur la moyenne des Y
        If list1.Average(Function(p) p.Y) > list2.Average(Function(p) p.Y) Then
            ' The surface whose points have the higher mean Y becomes the extrados. This only
            ' holds if the profile is not drawn upside down.
            extrados = list1 : intrados = list2
        Else
            extrados = list2 : intrados = list1
        End If
    End Sub

    ''' <summary>
    ''' Chains the extrados of the chosen section with its reversed intrados. The wire runs leading
    ''' edge to trailing edge over the top, then trailing edge back to leading edge underneath.
    ''' Checklist items 0 and 1 select which surfaces are included.
    ''' </summary>
    Private Function BuildFullCyclePath(isRoot As Boolean) As List(Of Point3D)
        Dim fullPath As New List(Of Point3D)()
        Dim sectionExt = If(isRoot, rootExtrados, tipExtrados)
        Dim sectionInt = If(isRoot, rootIntrados, tipIntrados)

        ' 1) extrados
        If clistGcode.GetItemChecked(0) Then
            fullPath.AddRange(sectionExt)
        End If

        ' 2) intrados inversé
        If clistGcode.GetItemChecked(1) Then
            Dim revInt As New List(Of Point3D)(sectionInt)
            revInt.Reverse()

            ' The extrados ends and the reversed intrados starts on the same trailing-edge point,
            ' so the first reversed point is skipped to avoid a zero-length duplicate move.
            If fullPath.Count > 0 Then
                fullPath.AddRange(revInt.Skip(1))
            Else
                fullPath.AddRange(revInt)
            End If
        End If

        Return fullPath
    End Function

    ''' <summary>
    ''' Reads the form parameters and builds paired root (pointsG) and tip (pointsD) sequences for
    ''' the checked mode. It writes a header, then one four-axis line per pair, extrapolated to the
    ''' wire ends. After saving, it reloads the file for the simulation.
    ''' </summary>
    Private Sub btnExportGcode_Click(sender As Object, e As EventArgs) Handles btnExportGcode.Click
        ' 1. VÉRIFICATIONS ET RÉCUPÉRATION DES PARAMÈTRES
        If rootExtrados.Count = 0 OrElse tipExtrados.Count = 0 Then
            MessageBox.Show("Please load profiles before exporting.") : Exit Sub
        End If

        Dim wireLength As Double = GetSafeDouble(txtWireLength.Text)
        Dim wingLength As Double = GetSafeDouble(txtWingLength.Text)
        Dim targetFeedrate As Double = GetSafeDouble(txtFeedRate.Text)
        Dim temperature As Double = GetSafeDouble(txtTemperature.Text)
        Dim stockWidth As Double = GetSafeDouble(txtStockWidth.Text)
        Dim stockHeight As Double = GetSafeDouble(txtStockHeight.Text)
        Dim stockRLMargin As Double = GetSafeDouble(txtStockRLMargin.Text)
        Dim bottomMargin As Double = GetSafeDouble(txtBottomMargin.Text)
        Dim rootChord As Double = GetSafeDouble(txtRootChord.Text)
        Dim tipChord As Double = GetSafeDouble(txtTipChord.Text)
        Dim backSweep As Double = GetSafeDouble(txtBackSweep.Text)
        Dim dihedral As Double = GetSafeDouble(txtDihedral.Text)

        ' A feed of 0 or less falls back to 300. A wire shorter than the wing is stretched to wing
        ' length plus 10. A missing stock width falls back to the larger chord.
        If targetFeedrate <= 0 Then targetFeedrate = 300
        If wingLength <= 0 Then
            MessageBox.Show("Please enter the wing length.") : Exit Sub
        End If
        If wireLength < wingLength Then wireLength = wingLength + 10
        If stockWidth <= 0 Then stockWidth = Math.Max(rootChord, tipChord)

        ' Facteur d'interpolation pour les sécurités
        Dim safetyFactor As Double = ((wireLength - wingLength) / 2) / wingLength

        ' 2. SÉCURITÉ SYNCHRO : BLOQUE SI FULL CUT + SYNCHRO
        Dim hasTop As Boolean = False, hasBottom As Boolean = False, hasCutouts As Boolean = False
        ' The mode is taken from the text of the checked items, case-insensitively.
        ' BuildFullCyclePath and RefreshPaths use item positions 0 and 1 instead, so renaming or
        ' reordering items affects the two differently.
        For Each itm In clistGcode.CheckedItems
            Dim s = itm.ToString().ToLower()
            If s.Contains("top") OrElse s.Contains("extrados") Then hasTop = True
            If s.Contains("bottom") OrElse s.Contains("intrados") Then hasBottom = True
            If s.Contains("cutout") OrElse s.Contains("cut outs") Then hasCutouts = True
        Next
        If Not (hasTop Or hasBottom Or hasCutouts) Then
            MessageBox.Show("Please select an export mode.") : Exit Sub
        End If

        If hasTop AndAlso hasBottom AndAlso hasCutouts Then
            ' The combined Top+Bottom+Cutouts path is refused when any root sync points exist,
            ' either from the DXF data or from syncRootExt/syncRootInt. Tip sync lists are not
            ' checked.
            Dim hasRootSync As Boolean = (rootDxfData.SyncPointsExtrados IsNot Nothing AndAlso rootDxfData.SyncPointsExtrados.Count > 0) OrElse
                                     (rootDxfData.SyncPointsIntrados IsNot Nothing AndAlso rootDxfData.SyncPointsIntrados.Count > 0) OrElse
                                     (syncRootExt.Count > 0) OrElse (syncRootInt.Count > 0)
            If hasRootSync Then
                MessageBox.Show("export (Top + Bottom + Cutouts) not compatible with synchro points in dxf layer3 " + vbCrLf + vbCrLf + "please select single path options", "Conflit de Synchronisation", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If

        ' 3. PRÉPARATION DES LISTES ET SÉCURITÉS DÉCALÉES
        Dim pointsG As New List(Of Point3D)()
        Dim pointsD As New List(Of Point3D)()
        ' The entry and return point sits 10 mm before X=0. The final raise goes 5 mm above the
        ' stock height.
        Dim finalSafeX As Double = -10 ' Offset fixe des sécurités de départ/fin
        Dim finalSafeY As Double = stockHeight + 5

        ' Each sequence starts with a lead-in point at X=-10 and the first profile point's Y, so
        ' the wire enters the stock horizontally. The two-surface sequences also end at that same
        ' point, closing the loop.
        If hasTop OrElse hasBottom Then
            If hasTop AndAlso hasBottom AndAlso hasCutouts Then
                ' --- SEQUENCE MIXTE : TOP+BOTTOM -> CUTOUTS -> TOP+BOTTOM ---
                pointsG.Add(New Point3D(finalSafeX, rootExtrados(0).Y, 0))
                pointsD.Add(New Point3D(finalSafeX, tipExtrados(0).Y, 0))

                ' Fills both lists between the entry and return points. These are appended
                ' directly to pointsG and pointsD, so root and tip must stay in step.
                BuildFullCyclePathWithCutouts(pointsG, pointsD)

                pointsG.Add(New Point3D(finalSafeX, rootExtrados(0).Y, 0))
                pointsD.Add(New Point3D(finalSafeX, tipExtrados(0).Y, 0))

            ElseIf hasTop AndAlso hasBottom Then
                ' --- SEQUENCE TOP + BOTTOM ---
                pointsG.Add(New Point3D(finalSafeX, rootExtrados(0).Y, 0))
                pointsD.Add(New Point3D(finalSafeX, tipExtrados(0).Y, 0))

                ' 1. CYCLE COMPLET (extrados puis intrados inversé, root et tip)
                pointsG.AddRange(BuildFullCyclePath(True))
                ' Root and tip are paired by index later on, so the two cycles need the same point
                ' count. Extra points on the longer side are dropped.
                pointsD.AddRange(BuildFullCyclePath(False))

                ' 2. SÉCURITÉ DE PASSE ET RETOUR AU DÉPART
                pointsG.Add(New Point3D(finalSafeX, rootExtrados(0).Y, 0))
                pointsD.Add(New Point3D(finalSafeX, tipExtrados(0).Y, 0))

            ElseIf hasTop Then
                ' --- SEQUENCE TOP ONLY : extrados ---
                pointsG.Add(New Point3D(finalSafeX, rootExtrados(0).Y, 0))
                pointsD.Add(New Point3D(finalSafeX, tipExtrados(0).Y, 0))
                ' Single-surface modes add no return point here. The exit move is added when the
                ' G-code lines are written.
                pointsG.AddRange(rootExtrados)
                pointsD.AddRange(tipExtrados)
            ElseIf hasBottom Then
                ' --- SEQUENCE BOTTOM ONLY : intrados ---
                pointsG.Add(New Point3D(finalSafeX, rootIntrados(0).Y, 0))
                pointsD.Add(New Point3D(finalSafeX, tipIntrados(0).Y, 0))
                pointsG.AddRange(rootIntrados)
                pointsD.AddRange(tipIntrados)

            End If
        End If

        ' 5. CONSTRUCTION DU FICHIER G-CODE HEADER
        Dim sb As New StringBuilder()
        ' Header values go inside parentheses so controllers read them as comments.
        ' InvariantCulture keeps a decimal point in the numbers whatever the system locale.
        sb.AppendLine("%")
        sb.AppendLine("(--- Wing Cutting Project ---)")
        sb.AppendLine($"(Generated: {DateTime.Now:yyyy-MM-dd HH:mm})")
        sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "(Wire Length: {0} mm) (Wing Length: {1} mm)", wireLength, wingLength))
        sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "(Root Chord: {0:F2} mm) (Tip Chord: {1:F2} mm)", rootChord, tipChord))
        sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "(Backsweep: {0} mm) (Dihedral: {1} deg)", backSweep, dihedral))
        sb.AppendLine("(--- Stock & Centering ---)")
        sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "(Stock Size: {0:F2} x {1:F2} mm)", stockWidth, stockHeight))
        sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "(Stock position from R/L motors: {0} mm)", (wireLength - wingLength) / 2))
        sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "(Margins in stock: right/left={0} mm, bottom={1} mm)", stockRLMargin, bottomMargin))
        sb.AppendLine("(---------------------------)")
        sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "(Temperature: {0})", temperature))
        sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "(Target Feedrate: {0} mm/min)", targetFeedrate))
        sb.AppendLine("(Mode: G94 Constant Feedrate)")
        sb.AppendLine("(---------------------------)")
        ' G21 selects millimetres, G90 absolute coordinates, and G94 feed in units per minute. M5
        ' makes sure the heater is off before the first move.
        sb.AppendLine("G21 G90")
        sb.AppendLine("G94")
        sb.AppendLine("M5 (Heater OFF)")

        ' 4. GÉNÉRATION DES MOUVEMENTS G-CODE (G94 + Interpolation Linéaire)
        If pointsG.Count > 0 Then
            ' Lines are written only for indices present in both lists, so unequal lengths
            ' silently drop the tail of the longer one.
            Dim count As Integer = Math.Min(pointsG.Count, pointsD.Count)

            For i As Integer = 0 To count - 1
                ' Extends the root-to-tip line by safetyFactor, which is the overhang divided by
                ' the wing length, to reach the motor planes. Example: wire 1000 and wing 800 give
                ' an overhang of 100 and a factor of 0.125. Root X=10 and tip X=30 then give xG =
                ' 10 - 20×0.125 = 7.5 and xD = 30 + 20×0.125 = 32.5.
                Dim xG As Double = pointsG(i).X + (pointsG(i).X - pointsD(i).X) * safetyFactor
                Dim yG As Double = pointsG(i).Y + (pointsG(i).Y - pointsD(i).Y) * safetyFactor
                Dim xD As Double = pointsD(i).X + (pointsD(i).X - pointsG(i).X) * safetyFactor
                Dim yD As Double = pointsD(i).Y + (pointsD(i).Y - pointsG(i).Y) * safetyFactor

                ' The first pair gets a rapid move with the heater off, then M3 with S set to the
                ' temperature, a G4 P2 dwell, and G1 with the feed. Later lines carry only
                ' coordinates and rely on G1 staying modal.
                If i = 0 Then
                    ' Début à G94 (Au point exact)
                    sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "G0 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", xG, yG, xD, yD))
                    sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "M3 S{0:F0}", temperature))
                    sb.AppendLine("G4 P2")
                    sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "G1 F{0:F1}", targetFeedrate))
                Else
                    ' Passage au point interpolé (G94)
                    sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", xG, yG, xD, yD))
                    If i = count - 1 Then
                        ' Fin à G94 (Au point de retour exact côté TIP)
                        If Not (hasTop And hasBottom) Then
                            sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", stockWidth - finalSafeX, yG, stockWidth - finalSafeX, yD))
                        End If


                        ' Séquence de sortie vers le point de départ
                        sb.AppendLine("M5 (Heater OFF)")
                        sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "G0 Y{0:F3} Z{0:F3}", finalSafeY))
                        sb.AppendLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "G0 X{0:F3} A{0:F3}", finalSafeX))
                    End If
                End If
            Next
        End If

        ' --- INTEGRATION DES CUTOUTS SEPARES SI NECESSAIRE ---
        If hasCutouts AndAlso Not (hasTop AndAlso hasBottom) Then
            ' Utilisation de la logique miroir existante pour les cutouts isolés
            Dim rCuts = If(isFlippedY, rootCutouts, rootCutoutsExtrados)
            Dim tCuts = If(isFlippedY, tipCutouts, tipCutoutsExtrados)
            If rCuts.Count > 0 Then
                sb.AppendLine("(SECTION:CUTOUTS SEPARES)")
                sb.AppendLine(GenerateCutoutsGCode(rCuts, tCuts, stockHeight, targetFeedrate, temperature, safetyFactor))
            End If
        End If

        ' M30 ends the program, and the closing % matches the one that opened the file.
        sb.AppendLine("M30") : sb.AppendLine("%")

        ' 7. EXPORT ET VISUALISATION
        Using sfd As New SaveFileDialog()
            sfd.Filter = "G-Code (*.nc)|*.nc" : sfd.FileName = "Wing_Project_G94.nc"
            If sfd.ShowDialog() = DialogResult.OK Then
                Try
                    File.WriteAllText(sfd.FileName, sb.ToString())
                    ParseGCodeFile(sfd.FileName)
                    picVisu3d.Invalidate()
                    MessageBox.Show("G-Code exported successfully.")
                Catch ex As Exception
                    MessageBox.Show("Error: " & ex.Message)
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds the preview paths from the checked surfaces and resizes the slider to match. Unlike
    ''' BuildFullCyclePath, the full reversed intrados is appended, so the trailing-edge point
    ''' appears twice when both surfaces are checked.
    ''' </summary>
    Private Sub RefreshPaths()
        ' 1. Nettoyage des listes de trajectoires
        pathRoot.Clear()
        pathTip.Clear()

        ' 2. Construction dynamique basée sur les éléments cochés

        ' Bloc EXTRADOS (Index 0)
        If clistGcode.GetItemChecked(0) Then
            pathRoot.AddRange(rootExtrados)
            pathTip.AddRange(tipExtrados)
        End If

        ' Bloc INTRADOS (Index 1)
        If clistGcode.GetItemChecked(1) Then
            ' Copie et inversion pour garder la cohérence du sens de coupe
            Dim revRootInt = New List(Of Point3D)(rootIntrados)
            Dim revTipInt = New List(Of Point3D)(tipIntrados)
            revRootInt.Reverse()
            revTipInt.Reverse()

            pathRoot.AddRange(revRootInt)
            pathTip.AddRange(revTipInt)
        End If

        ' 3. Ajustement de la visualisation
        If pathRoot.Count > 0 Then
            ' Mise à jour du TrackBar pour la simulation
            TrackBar1.Maximum = pathRoot.Count - 1
            TrackBar1.Enabled = True
        Else
            TrackBar1.Enabled = False
        End If

        ' 4. Rafraîchissement graphique
        DrawProfiles()
        Draw3DView()
    End Sub

    ''' <summary>
    ''' Every slider move redraws both the 2D profiles and the 3D view.
    ''' </summary>
    Private Sub TrackBar1_Scroll(sender As Object, e As EventArgs) Handles TrackBar1.Scroll
        ' Lorsque l'utilisateur déplace le curseur, mettre à jour la position affichée
        DrawProfiles()
        Draw3DView()
    End Sub

#End Region

#Region "simulation G-code"

    ''' <summary>
    ''' Rebuilds the simulation lists from a G-code file. Each accepted line becomes one root point
    ''' (X,Y), one tip point (A,Z stored as X,Y) and one feed. Any exception stops parsing silently
    ''' and keeps the points read so far.
    ''' </summary>
    Private Sub ParseGCodeFile(filePath As String)
        If gcodePathG Is Nothing Then gcodePathG = New List(Of Point3D)()
        If gcodePathD Is Nothing Then gcodePathD = New List(Of Point3D)()
        If gcodeFeedrates Is Nothing Then gcodeFeedrates = New List(Of Double)()

        gcodePathG.Clear()
        gcodePathD.Clear()
        gcodeFeedrates.Clear()

        Try
            Dim lines As String() = File.ReadAllLines(filePath)
            ' Axes behave modally: a word missing from a line keeps its previous value, and values
            ' start at 0.
            Dim lastX As Double = 0
            Dim lastY As Double = 0
            Dim lastA As Double = 0
            Dim lastZ As Double = 0
            Dim currentFeed As Double = 100
            Dim moveCount As Integer = 0

            For i As Integer = 0 To lines.Length - 1
                Dim line As String = lines(i).Trim().ToUpper()
                ' Lines starting with "(" or "%", and empty lines, are ignored. Text is
                ' upper-cased, so lowercase axis letters also match.
                If Not line.StartsWith("(") AndAlso Not line.StartsWith("%") AndAlso Not String.IsNullOrEmpty(line) Then
                    ' A line is a move if it contains G0 or G1 or starts with X or A. This also
                    ' accepts "G1 F300.0", which adds a point repeating the previous coordinates.
                    ' M3, M5 and G4 lines add nothing.
                    If line.Contains("G0") OrElse line.Contains("G1") OrElse line.StartsWith("X") OrElse line.StartsWith("A") Then
                        Dim feedMatch As Match = Regex.Match(line, "F([0-9.]+)")
                        ' Rapid lines without F use 1500. Other lines change the feed only when F
                        ' is present; otherwise the last feed carries over, starting from 100.
                        If line.Contains("G0") Then
                            ' Déplacement rapide : vitesse par défaut si non précisée
                            If feedMatch.Success Then
                                Double.TryParse(feedMatch.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, currentFeed)
                            Else
                                currentFeed = 1500
                            End If
                        ElseIf feedMatch.Success Then
                            Double.TryParse(feedMatch.Groups(1).Value, NumberStyles.Any, CultureInfo.InvariantCulture, currentFeed)
                        End If

                        Dim x As Double = GetGCodeValue(line, "X", lastX)
                        Dim y As Double = GetGCodeValue(line, "Y", lastY)
                        Dim a As Double = GetGCodeValue(line, "A", lastA)
                        Dim z As Double = GetGCodeValue(line, "Z", lastZ)

                        gcodePathG.Add(New Point3D(x, y, 0))
                        gcodePathD.Add(New Point3D(a, z, 0))
                        gcodeFeedrates.Add(currentFeed)
                        moveCount += 1

                        lastX = x
                        lastY = y
                        lastA = a
                        lastZ = z
                    End If
                End If
            Next

            ' The slider is reset and the view redrawn only when at least two moves were read.
            ' Otherwise the slider keeps its previous range.
            If moveCount > 1 Then
                TrackBar1.Minimum = 0
                TrackBar1.Maximum = gcodePathG.Count - 1
                TrackBar1.Value = 0
                TrackBar1.LargeChange = Math.Max(1, gcodePathG.Count \ 10)
                Draw3DView()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number following the axis letter, or defaultValue when the letter is absent or
    ''' the number does not parse.
    ''' </summary>
    Private Function GetGCodeValue(line As String, axis As String, defaultValue As Double) As Double
        ' Suppression des commentaires
        Dim cleanLine As String = line.Split(";"c)(0).Split("("c)(0).Trim()
        Dim result As Double
        ' Matches an optional sign, optional integer digits, an optional point and at least one
        ' digit. In "X7.500 Y-3.000 A32.500 Z-2.000", axis "Y" yields -3.000.
        Dim pattern As String = axis & "([-+]?[0-9]*\.?[0-9]+)"
        Dim m As Match = Regex.Match(cleanLine, pattern)
        Dim value As Double
        If m.Success AndAlso Double.TryParse(m.Groups(1).Value.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, value) Then
            result = value
        Else
            result = defaultValue
        End If
        Return result
    End Function

    ''' <summary>
    ''' Runs every timer interval. It computes how far through the current segment the elapsed time
    ''' is, moves to the next segment when that segment is done, and draws the wire at the blended
    ''' position.
    ''' </summary>
    Private Sub simTimer_Tick(sender As Object, e As EventArgs) Handles simTimer.Tick
        If gcodePathG Is Nothing OrElse gcodePathG.Count < 2 Then
            StopSimulation()
            Exit Sub
        End If

        ' Elapsed time divided by the segment's duration: 10 ms into a 20 ms segment gives 0.5. It
        ' can exceed 1 between ticks.
        Dim progress As Double = (DateTime.Now - stepStartTime).TotalMilliseconds / segmentDurationMs

        If progress >= 1 Then
            currentStepIndex += 1
            ' Reaching the start of the last point means the path is done, so the final positions
            ' are drawn exactly before stopping.
            If currentStepIndex >= gcodePathG.Count - 1 Then
                RenderInterpolatedWire(gcodePathG.Last(), gcodePathD.Last())
                StopSimulation()
                Exit Sub
            End If
            PrepareNextSegment()
            progress = 0
        End If

        ' Straight-line blend of each side independently, with both sides sharing the same
        ' progress value, so the two ends of the wire arrive together.
        Dim posG As New Point3D(pStartG.X + (pEndG.X - pStartG.X) * progress, pStartG.Y + (pEndG.Y - pStartG.Y) * progress, 0)
        Dim posD As New Point3D(pStartD.X + (pEndD.X - pStartD.X) * progress, pStartD.Y + (pEndD.Y - pStartD.Y) * progress, 0)
        RenderInterpolatedWire(posG, posD)
    End Sub

    ''' <summary>
    ''' Loads the endpoints of the segment starting at currentStepIndex, which must be below the
    ''' last index. It also resets the segment timer.
    ''' </summary>
    Private Sub PrepareNextSegment()
        pStartG = gcodePathG(currentStepIndex)
        pEndG = gcodePathG(currentStepIndex + 1)
        pStartD = gcodePathD(currentStepIndex)
        pEndD = gcodePathD(currentStepIndex + 1)

        Dim feed As Double = gcodeFeedrates(currentStepIndex)
        ' The duration depends only on feed, not on segment length: 300 mm/min gives 60/300×100 =
        ' 20 ms, and the 1500 rapid default gives 4 ms. A feed of 0 or less uses 100 ms.
        segmentDurationMs = If(feed > 0, 60 / feed * 100, 100)
        stepStartTime = DateTime.Now

        ' Moves the slider along with the simulation only while the index is within its range.
        If currentStepIndex <= TrackBar1.Maximum Then
            TrackBar1.Value = currentStepIndex
        End If
    End Sub

    ''' <summary>
    ''' Stops the timer, sets the slider to the last index for one Draw3DView call, then returns it
    ''' to 0.
    ''' </summary>
    Private Sub StopSimulation()
        simTimer.Stop()
        If gcodePathG IsNot Nothing Then
            TrackBar1.Value = Math.Min(gcodePathG.Count - 1, TrackBar1.Maximum)
            Draw3DView()
            TrackBar1.Value = 0
        End If
    End Sub

    ''' <summary>
    ''' Starts from the slider position, or from 0 when that position is at or past the last segment
    ''' start. The 20 ms timer interval is how often the wire is redrawn, not how long a segment
    ''' lasts.
    ''' </summary>
    Private Sub btnPlay_Click(sender As Object, e As EventArgs) Handles btnPlay.Click
        If gcodePathG IsNot Nothing AndAlso gcodePathG.Count >= 2 Then
            currentStepIndex = TrackBar1.Value
            If currentStepIndex >= gcodePathG.Count - 1 Then currentStepIndex = 0
            PrepareNextSegment()
            simTimer.Interval = 20
            simTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Draws one simulation frame into a new bitmap: the background, the traced path so far, the
    ''' wire between the two motor points, and the points where the wire crosses the root and tip
    ''' planes.
    ''' </summary>
    Private Sub RenderInterpolatedWire(posG As Point3D, posD As Point3D)
        Dim wingLength As Double = GetDouble(txtWingLength.Text)
        Dim wireLength As Double = GetDouble(txtWireLength.Text)
        ' The motor planes sit one overhang outside the wing: depth -overhang on the root side and
        ' wingLength + overhang on the tip side. The profiles sit at depths 0 and wingLength.
        Dim overhang As Double = (wireLength - wingLength) / 2
        Dim zG As Double = -overhang
        Dim zD As Double = wingLength + overhang

        Dim bmp As New Bitmap(picVisu3d.Width, picVisu3d.Height)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.FromArgb(20, 20, 20))
            g.SmoothingMode = SmoothingMode.AntiAlias

            Dim originX As Double = picVisu3d.Width / 2 + offset3D.X
            Dim originY As Double = picVisu3d.Height / 2 + offset3D.Y
            Dim scale As Double = zoom3D * 0.8

            ' Oblique projection: each unit of depth shifts a point 0.5 right and 0.3 up on
            ' screen. Y is negated because screen Y grows downward.
            Dim project = Function(pt As Point3D, depth As Double) As PointF
                              Return New PointF(CSng(originX + (pt.X + depth * 0.5) * scale), CSng(originY - (pt.Y + depth * 0.3) * scale))
                          End Function

            DrawStaticBackground(g, project, wingLength, zG, zD)

            ' Position du fil au niveau des profils root et tip
            Dim ratio As Double = overhang / wireLength
            ' The inverse of the export extrapolation, stepping overhang/wireLength of the way
            ' inward from each motor point. With wire 1000 and wing 800 the ratio is 0.1, so motor
            ' X 7.5 and 32.5 map back to a root X of 7.5 + 25×0.1 = 10.
            Dim rootX As Double = posG.X + (posD.X - posG.X) * ratio
            Dim rootY As Double = posG.Y + (posD.Y - posG.Y) * ratio
            Dim tipX As Double = posD.X + (posG.X - posD.X) * ratio
            Dim tipY As Double = posD.Y + (posG.Y - posD.Y) * ratio

            ' The traced path is drawn only after the first two segments.
            If currentStepIndex > 1 Then
                DrawRealPaths(g, project, ratio, wingLength, zG, zD)
            End If

            Using wirePen As New Pen(Color.White, 1.2F), cutPen As New Pen(Color.Cyan, 1.5F)
                Dim ptG As PointF = project(posG, zG)
                Dim ptD As PointF = project(posD, zD)
                Dim ptRoot As PointF = project(New Point3D(rootX, rootY, 0), 0)
                Dim ptTip As PointF = project(New Point3D(tipX, tipY, 0), wingLength)

                g.DrawLine(wirePen, ptG, ptD)
                g.FillEllipse(Brushes.Yellow, ptG.X - 2, ptG.Y - 2, 4, 4)
                g.FillEllipse(Brushes.Yellow, ptD.X - 2, ptD.Y - 2, 4, 4)
                g.FillEllipse(Brushes.Cyan, ptRoot.X - 2, ptRoot.Y - 2, 4, 4)
                g.FillEllipse(Brushes.Cyan, ptTip.X - 2, ptTip.Y - 2, 4, 4)
            End Using
        End Using

        ' The old image is disposed before the new one replaces it, so each frame does not leave a
        ' bitmap behind.
        picVisu3d.Image?.Dispose()
        picVisu3d.Image = bmp
    End Sub

    ''' <summary>
    ''' Recomputes the root-plane and tip-plane wire crossings for every point up to
    ''' currentStepIndex on each frame, using the same ratio mapping. The cost grows with progress
    ''' along the path.
    ''' </summary>
    Private Sub DrawRealPaths(g As Graphics, projectFunc As Func(Of Point3D, Double, PointF), ratio As Double, wSpan As Double, zG As Double, zD As Double)
        Dim rootPts As New List(Of PointF)()
        Dim tipPts As New List(Of PointF)()

        For i As Integer = 0 To currentStepIndex
            Dim pG As Point3D = gcodePathG(i)
            Dim pD As Point3D = gcodePathD(i)
            Dim rootX As Double = pG.X + (pD.X - pG.X) * ratio
            Dim rootY As Double = pG.Y + (pD.Y - pG.Y) * ratio
            Dim tipX As Double = pD.X + (pG.X - pD.X) * ratio
            Dim tipY As Double = pD.Y + (pG.Y - pD.Y) * ratio
            rootPts.Add(projectFunc(New Point3D(rootX, rootY, 0), 0))
            tipPts.Add(projectFunc(New Point3D(tipX, tipY, 0), wSpan))
        Next

        Using pathPen As New Pen(Color.FromArgb(150, Color.Cyan), 1.0F)
            If rootPts.Count > 1 Then
                g.DrawLines(pathPen, rootPts.ToArray())
            End If
            If tipPts.Count > 1 Then
                g.DrawLines(pathPen, tipPts.ToArray())
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Draws the full motor-plane G-code paths at depths zG and zD, with the root and tip extrados
    ''' outlines behind them. Intrados outlines are not drawn. The tip outline is drawn whenever the
    ''' root list has more than one point.
    ''' </summary>
    Private Sub DrawStaticBackground(g As Graphics, projectFunc As Func(Of Point3D, Double, PointF), wSpan As Double, zG As Double, zD As Double)
        Using gcodePen As New Pen(Color.FromArgb(80, Color.Lime), 1.0F)
            Using profilePen As New Pen(Color.FromArgb(60, Color.Gray), 1.0F)
                If gcodePathG IsNot Nothing AndAlso gcodePathG.Count > 1 Then
                    g.DrawLines(gcodePen, gcodePathG.Select(Function(p) projectFunc(p, zG)).ToArray())
                    g.DrawLines(gcodePen, gcodePathD.Select(Function(p) projectFunc(p, zD)).ToArray())
                End If
                If rootExtrados.Count > 1 Then
                    g.DrawLines(profilePen, rootExtrados.Select(Function(p) projectFunc(p, 0)).ToArray())
                    g.DrawLines(profilePen, tipExtrados.Select(Function(p) projectFunc(p, wSpan)).ToArray())
                End If
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Accepts either comma or point as the decimal separator. Returns 0 when parsing fails.
    ''' </summary>
    Private Function GetDouble(txt As String) As Double
        Dim result As Double = 0
        Double.TryParse(txt.Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, result)
        Return result
    End Function

#End Region

End Class
