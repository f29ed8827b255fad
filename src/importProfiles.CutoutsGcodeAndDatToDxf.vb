' Turns matching root and tip cutout loops into G-code and converts .dat profile files into DXF
' drawings, as part of a Windows Forms window. The G-code generator walks each root/tip pair
' together, writing root coordinates on the X/Y axes and tip coordinates on A/Z, with M3/M5 lines
' that the output labels as heater on and off. The two click handlers each ask for a file and call
' the matching converter. Each converter reads two numeric columns, scales them by 100 and saves a
' spline or a polyline beside the source file.
Imports System.IO
Imports System.Globalization
Imports netDxf
Imports netDxf.Entities

Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Réordonne un cutout pour que le point d'entrée soit le plus proche du point de Skin.
    ''' Ferme la boucle à la fin.
    ''' </summary>
    Private Function ReorderCutoutByProximity(cutout As List(Of Point3D), skinPoint As Point3D) As List(Of Point3D)
        ' A Nothing list or a list with fewer than three points comes back as the same instance,
        ' with no rotation and no closing point added.
        If cutout Is Nothing OrElse cutout.Count < 3 Then Return cutout

        ' 1. Trouver l'index du point le plus proche du point de Skin
        Dim startIdx As Integer = 0
        ' Squared distances are compared, which avoids a square root without changing which point
        ' is nearest. Z is ignored, and the strict "<" keeps the first point on ties.
        Dim minDist As Double = Double.MaxValue
        For i As Integer = 0 To cutout.Count - 1
            Dim dist = Math.Pow(cutout(i).X - skinPoint.X, 2) + Math.Pow(cutout(i).Y - skinPoint.Y, 2)
            If dist < minDist Then
                minDist = dist
                startIdx = i
            End If
        Next

        ' 2. Créer la nouvelle liste en commençant par l'index trouvé (en conservant les points originaux)
        Dim reordered As New List(Of Point3D)
        For i As Integer = 0 To cutout.Count - 1
            ' This rotates the loop with a modulo. For five points and startIdx 3, the order is 3,
            ' 4, 0, 1, 2. Adding the closing copy below gives six points.
            reordered.Add(cutout((startIdx + i) Mod cutout.Count))
        Next

        ' 3. Fermer la boucle : le dernier point = le premier point (Fermeture topologique)
        reordered.Add(New Point3D(reordered(0).X, reordered(0).Y, reordered(0).Z))

        Return reordered
    End Function

    ''' <summary>
    ''' Génère du G-Code en extrudant les cutouts Root et Tip en parallèle.
    ''' Sépare le traitement des cutouts sans aucune interaction avec le Skin.
    ''' </summary>
    Private Function GenerateCutoutsGCode(cutoutsRoot As List(Of List(Of Point3D)),
                                           cutoutsTip As List(Of List(Of Point3D)),
                                           stockHeight As Double,
                                           feedBase As Double,
                                           tempValue As Double,
                                           projectionRatio As Double) As String

        ' When the loop counts differ, the user sees a message and an empty string is returned
        ' without any G-code, so callers must handle "".
        If cutoutsRoot.Count <> cutoutsTip.Count Then
            MessageBox.Show($"Erreur : Nombre de cutouts non identique !{vbCrLf}Root : {cutoutsRoot.Count} | Tip : {cutoutsTip.Count}", "Erreur de synchronisation", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If

        Dim sb As New System.Text.StringBuilder()
        ' Rapid moves travel at this height on both Y and Z. For example, stockHeight 50 gives
        ' 55.000.
        Dim safeZ As Double = stockHeight + 5.0
        ' This is the longest interpolated step, measured on the projected root path only.
        Dim segmentLength As Double = 0.15

        sb.AppendLine("(--- SECTION: CUTOUTS INDEPENDANTS ---)")
        sb.AppendLine("G90 G21")
        sb.AppendLine("G94 (Constant Feedrate Mode)")
        sb.AppendLine("M5 (Heater OFF for safe travel)")
        ' {0} is used twice, so Y and Z both go to safeZ, while X and A park at -10.
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G0 X-10 Y{0:F3} A-10 Z{0:F3}", safeZ))

        For loopIdx As Integer = 0 To cutoutsRoot.Count - 1
            Dim r = cutoutsRoot(loopIdx)
            Dim t = cutoutsTip(loopIdx)
            ' A skipped pair writes no output, but loopIdx still advances, so the START CUTOUT
            ' numbers can have gaps.
            If r.Count < 2 OrElse t.Count < 2 Then Continue For

            Dim startIdx As Integer = 0
            Dim maxY As Double = r(0).Y
            ' The root point with the highest Y is the entry point, and the first one wins on
            ' ties. The same index is then used on the tip, so root and tip points must correspond
            ' index by index; only the points that both loops hold are searched.
            For i As Integer = 1 To Math.Min(r.Count, t.Count) - 1
                If r(i).Y > maxY Then
                    maxY = r(i).Y
                    startIdx = i
                End If
            Next

            ' Each side is pushed away from the other by projectionRatio times the root–tip
            ' difference. With root X 10, tip X 6 and a ratio of 0.5, rProj_X is 12 and tProj_X is
            ' 4. A ratio of 0 keeps the points as they are.
            Dim rProj_X As Double = r(startIdx).X + (r(startIdx).X - t(startIdx).X) * projectionRatio
            Dim rProj_Y As Double = r(startIdx).Y + (r(startIdx).Y - t(startIdx).Y) * projectionRatio
            Dim tProj_X As Double = t(startIdx).X + (t(startIdx).X - r(startIdx).X) * projectionRatio
            Dim tProj_Y As Double = t(startIdx).Y + (t(startIdx).Y - r(startIdx).Y) * projectionRatio

            sb.AppendLine($"(--- START CUTOUT {loopIdx + 1} ---)")
            ' This is a rapid move to the projected entry X/A at safe height. Format index 1 fills
            ' both Y and Z with safeZ.
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G0 X{0:F3} Y{1:F3} A{2:F3} Z{1:F3}", rProj_X, safeZ, tProj_X))
            ' F0 rounds tempValue to a whole number for the S word.
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "M3 S{0:F0} (Heater ON)", tempValue))
            sb.AppendLine("G4 P2 (Dwell for heat stabilization)")
            ' Only this move carries F. The coordinate lines after it have no G or F word, so they
            ' rely on the modal G1 and this feed.
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G1 X{0:F3} Y{1:F3} A{2:F3} Z{3:F3} F{4:F1}", rProj_X, rProj_Y, tProj_X, tProj_Y, feedBase))

            ' Only points held by both loops are used, and any extra points on the longer loop are
            ' dropped. At i = count - 1, idxNR wraps back to startIdx, so the last segment returns
            ' to the entry point. If an input loop already repeats its first point, that segment
            ' has zero length.
            Dim count As Integer = Math.Min(r.Count, t.Count)
            For i As Integer = 0 To count - 1
                Dim idxR = (startIdx + i) Mod count
                Dim idxNR = (startIdx + i + 1) Mod count
                Dim rP1 = r(idxR)
                Dim rP2 = r(idxNR)
                Dim tP1 = t(idxR)
                Dim tP2 = t(idxNR)

                Dim rpX1 = rP1.X + (rP1.X - tP1.X) * projectionRatio
                Dim rpY1 = rP1.Y + (rP1.Y - tP1.Y) * projectionRatio
                Dim rpX2 = rP2.X + (rP2.X - tP2.X) * projectionRatio
                Dim rpY2 = rP2.Y + (rP2.Y - tP2.Y) * projectionRatio

                ' The step count comes from the projected root segment alone. For dR = 1.0,
                ' Ceiling(6.67) gives 7 steps. A zero-length segment still gets one step through
                ' Math.Max.
                Dim dR As Double = Math.Sqrt(Math.Pow(rpX2 - rpX1, 2) + Math.Pow(rpY2 - rpY1, 2))
                Dim nbStepsSegment As Integer = CInt(Math.Max(1, Math.Ceiling(dR / segmentLength)))

                ' Starting at s = 1 skips each segment's start point, since the previous segment
                ' or the entry move already wrote it.
                For s As Integer = 1 To nbStepsSegment
                    Dim ratio As Double = s / nbStepsSegment
                    ' Interpolating the raw points and then projecting gives the same points as
                    ' interpolating projected ends, because the projection is linear.
                    Dim rX = rP1.X + (rP2.X - rP1.X) * ratio
                    Dim rY = rP1.Y + (rP2.Y - rP1.Y) * ratio
                    Dim tX = tP1.X + (tP2.X - tP1.X) * ratio
                    Dim tY = tP1.Y + (tP2.Y - tP1.Y) * ratio

                    Dim pX = rX + (rX - tX) * projectionRatio
                    Dim pY = rY + (rY - tY) * projectionRatio
                    Dim qX = tX + (tX - rX) * projectionRatio
                    Dim qY = tY + (tY - rY) * projectionRatio

                    sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "X{0:F3} Y{1:F3} A{2:F3} Z{3:F3}", pX, pY, qX, qY))
                Next
            Next

            ' After the heater line, only Y and Z are lifted to safeZ; X and A stay where the cut
            ' ended.
            sb.AppendLine("M5 (Heater OFF)")
            sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G0 Y{0:F3} Z{0:F3} (Quick Lift)", safeZ))
        Next

        sb.AppendLine("(--- END OF CUTOUTS ---)")
        ' String.Format without arguments returns the text unchanged.
        sb.AppendLine(String.Format(CultureInfo.InvariantCulture, "G0 X-10 A-10 (Return to Start X)"))
        Return sb.ToString()
    End Function

    Private Sub DatToDxfSpline_Click(sender As Object, e As EventArgs) Handles DatToDxfSpline.Click
        Dim ofd As New OpenFileDialog() With {
            .Filter = "Profils Aerofoil (*.dat)|*.dat|Tous les fichiers (*.*)|*.*",
            .Title = "Choisir un profil .dat à convertir"
        }

        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                ' A False result means too few points were read and no file was written. Read or
                ' save exceptions reach the Catch and are shown as critical.
                If Not ConvertirDatEnDxfSpline(ofd.FileName) Then
                    MessageBox.Show("Le fichier .dat semble vide ou mal formé.", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Catch ex As Exception
                MessageBox.Show("Erreur critique : " & ex.Message, "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub DatToDxfPoly_Click(sender As Object, e As EventArgs) Handles DatToDxfPoly.Click
        Dim ofd As New OpenFileDialog() With {
            .Filter = "Profils Aerofoil (*.dat)|*.dat|Tous les fichiers (*.*)|*.*",
            .Title = "Convertir en Polylignes (Compatibilité Max)"
        }

        If ofd.ShowDialog() = DialogResult.OK Then
            Try
                If Not ConvertirDatEnDxfPoly(ofd.FileName) Then
                    MessageBox.Show("Le fichier .dat semble vide ou mal formé.", "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Catch ex As Exception
                MessageBox.Show("Erreur critique : " & ex.Message, "Erreur", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Conversion vers DXF avec Spline (Lissée, idéale pour CAM 3D)
    ''' </summary>
    Private Function ConvertirDatEnDxfSpline(ByVal fullPath As String) As Boolean
        Try
            Dim points As New List(Of netDxf.Vector3)()
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            ' The loop below starts at index 1, so the first line of the file, the .dat header, is
            ' never parsed as coordinates.
            Dim lines() As String = File.ReadAllLines(fullPath)

            ' Extraction simple
            For i As Integer = 1 To lines.Length - 1
                Dim ligne As String = lines(i).Trim()
                If String.IsNullOrWhiteSpace(ligne) Then Continue For

                ' Only the first two tokens are read, and extra columns are ignored. Lines whose
                ' first two tokens do not both parse are skipped without notice.
                Dim parts() As String = ligne.Split(New Char() {" "c, Chr(9)}, StringSplitOptions.RemoveEmptyEntries)
                Dim x, y As Double
                ' Each value is multiplied by 100, so a coordinate of 0.5 becomes 50.
                If parts.Length >= 2 AndAlso Double.TryParse(parts(0), NumberStyles.Any, inv, x) AndAlso Double.TryParse(parts(1), NumberStyles.Any, inv, y) Then
                    ' Conversion MM pour DXF 2D plan
                    points.Add(New netDxf.Vector3(x * 100, y * 100, 0))
                End If
            Next

            ' A spline needs at least three parsed points; otherwise no file is written and False
            ' is returned.
            If points.Count > 2 Then
                ' Fermeture stricte du profil si nécessaire
                If points.First().X <> points.Last().X OrElse points.First().Y <> points.Last().Y Then
                    ' The closure test uses exact equality, so a last point that differs even
                    ' slightly from the first still gets a copy of the first point appended.
                    points.Add(points.First())
                End If
                Dim doc As New DxfDocument(Header.DxfVersion.AutoCad2013)
                Dim spline As New Spline(points)

                doc.Entities.Add(spline)
                ' The output keeps the source path and name, with the extension changed to .dxf.
                doc.Save(Path.ChangeExtension(fullPath, ".dxf"))
                Return True
            Else
                Return False
            End If

        Catch
            ' A file that cannot be read or saved goes on to the caller, which shows its cause.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Conversion vers DXF avec Polyline (Légère, idéale EDM filaire)
    ''' </summary>
    Private Function ConvertirDatEnDxfPoly(ByVal fullPath As String) As Boolean
        Try
            Dim points As New List(Of netDxf.Entities.Polyline2DVertex)()
            Dim inv As CultureInfo = CultureInfo.InvariantCulture
            Dim lines() As String = File.ReadAllLines(fullPath)

            ' On garde TOUS les points (indispensable pour les bouts de profil proches)
            For i As Integer = 1 To lines.Length - 1
                Dim ligne As String = lines(i).Trim()
                If String.IsNullOrWhiteSpace(ligne) Then Continue For

                Dim parts() As String = ligne.Split(New Char() {" "c, Chr(9)}, StringSplitOptions.RemoveEmptyEntries)
                Dim x, y As Double
                If parts.Length >= 2 AndAlso Double.TryParse(parts(0), NumberStyles.Any, inv, x) AndAlso Double.TryParse(parts(1), NumberStyles.Any, inv, y) Then
                    points.Add(New netDxf.Entities.Polyline2DVertex(x * 100, y * 100))
                End If
            Next

            ' A polyline needs only two points, while the spline conversion needs three.
            If points.Count > 1 Then
                Dim doc As New DxfDocument(Header.DxfVersion.AutoCad2013)
                Dim poly As New Polyline2D(points)

                ' Ferme la polyligne si le dernier point diffère du premier
                If points(0).Position.X <> points(points.Count - 1).Position.X OrElse
                   points(0).Position.Y <> points(points.Count - 1).Position.Y Then
                    ' This converter closes the shape with the IsClosed flag instead of adding a
                    ' vertex. When the first and last points match exactly, the flag stays False
                    ' and the duplicate end point closes the outline.
                    poly.IsClosed = True
                End If

                doc.Entities.Add(poly)
                doc.Save(Path.ChangeExtension(fullPath, ".dxf"))
                Return True
            Else
                Return False
            End If

        Catch
            ' The exception is rethrown unchanged to DatToDxfPoly_Click, which shows its message.
            Throw
        End Try
    End Function
End Class
