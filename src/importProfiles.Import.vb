' Both import buttons route into one routine that asks for a DXF file, extracts its profile data
' and stores it as either root or tip geometry. Root and tip each keep the full analysis, an
' untouched point list, a working point list and cutout lists. Stored data is replaced only when
' the main profile has points; then geometry is recomputed and the drawing is repainted.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports netDxf
Imports netDxf.Entities


Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form


    Private Sub btnImportRoot_Click(sender As Object, e As EventArgs) Handles btnImportRoot.Click
        ImportDxfProcess("Root")
    End Sub

    Private Sub btnImportTip_Click(sender As Object, e As EventArgs) Handles btnImportTip.Click
        ImportDxfProcess("Tip")
    End Sub

    ''' <summary>
    ''' Only a label of exactly "Root" fills the root fields; any other value fills the tip fields.
    ''' </summary>
    Private Sub ImportDxfProcess(label As String)
        Using openFile As New OpenFileDialog() With {.Filter = "Fichiers DXF|*.dxf"}
            If openFile.ShowDialog() = DialogResult.OK Then
                ' On récupère le bilan complet de l'analyse du fichier
                Dim analysis As WingDxfData = DxfReader.ExtractProfiles(openFile.FileName)

                txtStats.AppendText($"--- Analyse du fichier {label} ---" & vbCrLf)

                ' With an empty main profile, earlier root or tip data stays as it was and only
                ' the header line is logged.
                If analysis.MainProfile.Count > 0 Then
                    ' 1. Affectation à la géométrie principale
                    If label = "Root" Then
                        rootDxfData = analysis ' Sauvegarde complète
                        ' Two separate list instances, so adding, removing or reordering points in
                        ' the working list leaves the original list unchanged.
                        rootPointsOriginal = New List(Of Point3D)(analysis.MainProfile)
                        rootPoints = New List(Of Point3D)(analysis.MainProfile)
                        ' Cutouts are stored as returned, without building a new list as the
                        ' points are.
                        rootCutoutsOriginal = analysis.Cutouts
                        rootCutoutsExtradosOriginal = analysis.CutoutsExtrados
                    Else
                        tipDxfData = analysis ' Sauvegarde complète
                        tipPointsOriginal = New List(Of Point3D)(analysis.MainProfile)
                        tipPoints = New List(Of Point3D)(analysis.MainProfile)
                        tipCutoutsOriginal = analysis.Cutouts
                        tipCutoutsExtradosOriginal = analysis.CutoutsExtrados
                    End If

                    ' 2. Calcul des stats pour l'affichage immédiat
                    Dim totalSyncPoints As Integer = analysis.SyncPointsExtrados.Count + analysis.SyncPointsIntrados.Count

                    ' 3. Console de log détaillée
                    txtStats.AppendText($"Succès : {label} chargé avec {totalSyncPoints} points de synchro " &
                                    $"({analysis.SyncPointsExtrados.Count} Ext / {analysis.SyncPointsIntrados.Count} Int) " &
                                    $"et {analysis.Cutouts.Count} cutouts." & vbCrLf)

                    ' 4. Finalisation
                    ComputeGeometry()
                    ' Repaint comes after ComputeGeometry so the drawing uses the recomputed data.
                    picProfiles.Invalidate()
                End If
            End If
        End Using
    End Sub


End Class
