' Declares a Windows Forms window: its controls as WithEvents fields, plus the point lists, view
' settings, two-sided path lists and timer state that the rest of the partial class works on. The
' constructor runs InitializeComponent before the instance is used. Dispose releases the component
' container and then always hands off to the base form's cleanup.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class importProfiles
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Container for designer-created components; it is released in Dispose only when it is not
    ''' Nothing.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods of this class bind to these controls' events through Handles
    ''' clauses.
    ''' </summary>
    Friend WithEvents btnImportRoot As Button
    Friend WithEvents picProfiles As PictureBox
    Friend WithEvents picVisu3d As PictureBox
    Friend WithEvents btnExportGcode As Button
    Friend WithEvents txtStats As TextBox
    Friend WithEvents clistGcode As CheckedListBox
    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents MenuFile As ToolStripMenuItem
    Friend WithEvents Open As ToolStripMenuItem
    Friend WithEvents SAVE As ToolStripMenuItem
    Friend WithEvents MenuTools As ToolStripMenuItem
    Friend WithEvents DatToDxfPoly As ToolStripMenuItem
    Friend WithEvents DatToDxfSpline As ToolStripMenuItem
    Friend WithEvents pnlControls As Panel
    Friend WithEvents TrackBar1 As TrackBar
    Friend WithEvents btnFlipX As Button
    Friend WithEvents btnFlipY As Button
    Friend WithEvents txtFeedRate As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents btnImportTip As Button
    Friend WithEvents txtWingLength As TextBox
    Friend WithEvents txtWireLength As TextBox
    Friend WithEvents txtDihedral As TextBox
    Friend WithEvents txtBackSweep As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents txtStockHeight As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents txtStockWidth As TextBox
    Friend WithEvents clFlip As CheckedListBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents txtBottomMargin As TextBox
    Friend WithEvents Label9 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents txtLeftkerf As TextBox
    Friend WithEvents txtRightkerf As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents txtStockRLMargin As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents txtRootChord As TextBox
    Friend WithEvents txtTipChord As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents txtTemperature As TextBox
    Friend WithEvents btnPlay As Button
    Friend WithEvents Panel2 As Panel

#Region "Declarations"

    ' --- Declarations de POINTS---
    Private rootPoints As New List(Of Point3D)
    Private tipPoints As New List(Of Point3D)
    ''' <summary>
    ''' Each cutout collection holds one List(Of Point3D) per contour, so a profile can carry any
    ''' number of contours, including none.
    ''' </summary>
    Private rootCutoutsOriginal As New List(Of List(Of Point3D))
    ' Liste de tous les contours fermés Root
    Private tipCutoutsOriginal As New List(Of List(Of Point3D))
    ' Liste de tous les contours fermés Tip
    Private rootCutoutsExtradosOriginal As New List(Of List(Of Point3D))
    ' Liste de tous les contours fermés Root
    Private tipCutoutsExtradosOriginal As New List(Of List(Of Point3D))
    ' Liste de tous les contours fermés Tip
    Private rootCutouts As New List(Of List(Of Point3D))
    ' Liste de tous les contours fermés Root
    Private tipCutouts As New List(Of List(Of Point3D))
    ' Liste de tous les contours fermés Tip
    Private rootCutoutsExtrados As New List(Of List(Of Point3D))
    ' Liste de tous les contours fermés Root
    Private tipCutoutsExtrados As New List(Of List(Of Point3D))
    ' Liste de tous les contours fermés Tip
    Private rootPointsOriginal As New List(Of Point3D)
    ''' <summary>
    ''' Original and working lists are separate List instances, so clearing or refilling one does
    ''' not change the other.
    ''' </summary>
    Private tipPointsOriginal As New List(Of Point3D)
    Private rootExtrados As New List(Of Point3D)
    Private rootIntrados As New List(Of Point3D)
    Private tipExtrados As New List(Of Point3D)
    Private tipIntrados As New List(Of Point3D)

    ''' <summary>
    ''' Starts at 1.0, so the 3D view begins at unit scale until it is changed.
    ''' </summary>
    Private zoom3D As Double = 1.0
    ''' <summary>
    ''' Starts at (0, 0), so the 3D view begins with no pan.
    ''' </summary>
    Private offset3D As New PointF(0.0F, 0.0F)
    Private lastMousePos As Point ' pour suivre la position de la souris
    ''' <summary>
    ''' Starts False, so drag handling stays off until it is set.
    ''' </summary>
    Private isDragging As Boolean = False
    ''' <summary>
    ''' Starts at 500.0 until a different span is assigned.
    ''' </summary>
    Private wingSpan As Double = 500.0 ' Valeur par défaut
    Private pathRoot As New List(Of Point3D)
    Private pathTip As New List(Of Point3D)
    ' Variables globales
    Private isFlippedY As Boolean = False
    ''' <summary>
    ''' Both flip flags start False, so neither axis begins mirrored.
    ''' </summary>
    Private isFlippedX As Boolean = False
    Private gcodePathG As New List(Of Point3D)
    ''' <summary>
    ''' The G and D paths are separate lists, so two point sequences can be kept side by side.
    ''' </summary>
    Private gcodePathD As New List(Of Point3D)

    ''' <summary>
    ''' Dim at class level declares a Private field; WithEvents allows a Handles simTimer.Tick
    ''' method to receive its ticks.
    ''' </summary>
    Dim WithEvents simTimer As New Timer()
    Private currentStepIndex As Integer = 0
    Private stepStartTime As DateTime
    ''' <summary>
    ''' Starts at 0 until a segment duration is computed.
    ''' </summary>
    Private segmentDurationMs As Double = 0
    ''' <summary>
    ''' One declaration gives both names the Point3D type.
    ''' </summary>
    Private pStartG, pEndG As Point3D
    Private pStartD, pEndD As Point3D
    Private currentGCodeIndex As Integer = 0
    ''' <summary>
    ''' Separate from the point lists, so keeping it index-aligned with the paths is left to the
    ''' code that fills them.
    ''' </summary>
    Private gcodeFeedrates As New List(Of Double)
    Private rootDxfData As New WingDxfData()
    Private tipDxfData As New WingDxfData()

    ''' <summary>
    ''' Each name on the line gets its own New list, so the four sync lists never share an instance.
    ''' </summary>
    Private syncRootExt As New List(Of Point3D), syncTipExt As New List(Of Point3D)
    Private syncRootInt As New List(Of Point3D), syncTipInt As New List(Of Point3D)

#End Region

    ''' <summary>
    ''' InitializeComponent must run first so the control fields are set before any other code
    ''' touches them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' AndAlso skips components.Dispose when disposing is False or no container exists.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Inside Finally, so the base form is disposed even if components.Dispose throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
