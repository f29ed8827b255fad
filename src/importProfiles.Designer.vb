Partial Class importProfiles
    Inherits System.Windows.Forms.Form

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(importProfiles))
        btnImportRoot = New Button()
        picProfiles = New PictureBox()
        picVisu3d = New PictureBox()
        btnExportGcode = New Button()
        txtStats = New TextBox()
        clistGcode = New CheckedListBox()
        MenuStrip1 = New MenuStrip()
        MenuFile = New ToolStripMenuItem()
        Open = New ToolStripMenuItem()
        SAVE = New ToolStripMenuItem()
        MenuTools = New ToolStripMenuItem()
        DatToDxfSpline = New ToolStripMenuItem()
        DatToDxfPoly = New ToolStripMenuItem()
        pnlControls = New Panel()
        btnPlay = New Button()
        txtTemperature = New TextBox()
        Label15 = New Label()
        Label14 = New Label()
        txtStockRLMargin = New TextBox()
        txtRightkerf = New TextBox()
        txtFeedRate = New TextBox()
        txtLeftkerf = New TextBox()
        Label10 = New Label()
        Label11 = New Label()
        Label9 = New Label()
        Label1 = New Label()
        txtStockWidth = New TextBox()
        Label5 = New Label()
        txtStockHeight = New TextBox()
        txtBottomMargin = New TextBox()
        Label6 = New Label()
        Label8 = New Label()
        btnFlipY = New Button()
        btnFlipX = New Button()
        TrackBar1 = New TrackBar()
        btnImportTip = New Button()
        txtWingLength = New TextBox()
        txtDihedral = New TextBox()
        txtBackSweep = New TextBox()
        Label2 = New Label()
        Label3 = New Label()
        Label4 = New Label()
        clFlip = New CheckedListBox()
        Panel1 = New Panel()
        Label7 = New Label()
        Label12 = New Label()
        Label13 = New Label()
        txtRootChord = New TextBox()
        txtTipChord = New TextBox()
        Panel2 = New Panel()
        txtWireLength = New TextBox()
        CType(picProfiles, ComponentModel.ISupportInitialize).BeginInit()
        CType(picVisu3d, ComponentModel.ISupportInitialize).BeginInit()
        MenuStrip1.SuspendLayout()
        pnlControls.SuspendLayout()
        CType(TrackBar1, ComponentModel.ISupportInitialize).BeginInit()
        Panel1.SuspendLayout()
        SuspendLayout()
        ' txtWireLength
        txtWireLength.Location = New Point(283, 61)
        txtWireLength.Name = "txtWireLength"
        txtWireLength.Size = New Size(44, 23)
        txtWireLength.TabIndex = 18
        txtWireLength.Text = "800"
        ' btnImportRoot
        btnImportRoot.Location = New Point(12, 30)
        btnImportRoot.Name = "btnImportRoot"
        btnImportRoot.Size = New Size(100, 25)
        btnImportRoot.TabIndex = 0
        btnImportRoot.Text = "Import Root"
        btnImportRoot.UseVisualStyleBackColor = True
        ' picProfiles
        picProfiles.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        picProfiles.BackColor = Color.Black
        picProfiles.Location = New Point(12, 60)
        picProfiles.Name = "picProfiles"
        picProfiles.Size = New Size(1176, 300)
        picProfiles.TabIndex = 2
        picProfiles.TabStop = False
        ' picVisu3d
        picVisu3d.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        picVisu3d.BackColor = Color.FromArgb(CByte(30), CByte(30), CByte(30))
        picVisu3d.Location = New Point(674, 370)
        picVisu3d.Name = "picVisu3d"
        picVisu3d.Size = New Size(514, 310)
        picVisu3d.TabIndex = 3
        picVisu3d.TabStop = False
        ' btnExportGcode
        btnExportGcode.Location = New Point(124, 176)
        btnExportGcode.Name = "btnExportGcode"
        btnExportGcode.Size = New Size(110, 35)
        btnExportGcode.TabIndex = 3
        btnExportGcode.Text = "Export Gcode"
        ' txtStats
        txtStats.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        txtStats.Font = New Font("Consolas", 9F)
        txtStats.Location = New Point(12, 607)
        txtStats.Multiline = True
        txtStats.Name = "txtStats"
        txtStats.ReadOnly = True
        txtStats.ScrollBars = ScrollBars.Vertical
        txtStats.Size = New Size(315, 73)
        txtStats.TabIndex = 8
        ' clistGcode
        clistGcode.FormattingEnabled = True
        clistGcode.Items.AddRange(New Object() {"top skin", "bottom skin", "cutout"})
        clistGcode.Location = New Point(18, 164)
        clistGcode.Name = "clistGcode"
        clistGcode.Size = New Size(100, 58)
        clistGcode.TabIndex = 2
        ' MenuStrip1
        MenuStrip1.Items.AddRange(New ToolStripItem() {MenuFile, MenuTools})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(1200, 24)
        MenuStrip1.TabIndex = 15
        MenuStrip1.Text = "MenuStrip1"
        ' MenuFile
        MenuFile.DropDownItems.AddRange(New ToolStripItem() {Open, SAVE})
        MenuFile.Name = "MenuFile"
        MenuFile.Size = New Size(37, 20)
        MenuFile.Text = "&File"
        ' Open
        Open.Name = "Open"
        Open.ShortcutKeys = CType((Keys.Control Or Keys.O), Keys)
        Open.Size = New Size(146, 22)
        Open.Text = "&Open"
        ' SAVE
        SAVE.Name = "SAVE"
        SAVE.ShortcutKeys = CType((Keys.Control Or Keys.S), Keys)
        SAVE.Size = New Size(146, 22)
        SAVE.Text = "&Save"
        ' MenuTools
        MenuTools.DropDownItems.AddRange(New ToolStripItem() {DatToDxfSpline, DatToDxfPoly})
        MenuTools.Name = "MenuTools"
        MenuTools.Size = New Size(47, 20)
        MenuTools.Text = "&Tools"
        ' DatToDxfSpline
        DatToDxfSpline.Name = "DatToDxfSpline"
        DatToDxfSpline.Size = New Size(251, 22)
        DatToDxfSpline.Text = "&Convert .dat to .dxf with Spline"
        ' DatToDxfPoly
        DatToDxfPoly.Name = "DatToDxfPoly"
        DatToDxfPoly.Size = New Size(251, 22)
        DatToDxfPoly.Text = "&Convert .dat to .dxf with Polylines"
        ' pnlControls
        pnlControls.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlControls.Controls.Add(btnPlay)
        pnlControls.Controls.Add(txtTemperature)
        pnlControls.Controls.Add(Label15)
        pnlControls.Controls.Add(txtWireLength)
        pnlControls.Controls.Add(Label14)
        pnlControls.Controls.Add(txtStockRLMargin)
        pnlControls.Controls.Add(txtRightkerf)
        pnlControls.Controls.Add(txtFeedRate)
        pnlControls.Controls.Add(txtLeftkerf)
        pnlControls.Controls.Add(Label10)
        pnlControls.Controls.Add(Label11)
        pnlControls.Controls.Add(Label9)
        pnlControls.Controls.Add(Label1)
        pnlControls.Controls.Add(clistGcode)
        pnlControls.Controls.Add(btnExportGcode)
        pnlControls.Controls.Add(txtStockWidth)
        pnlControls.Controls.Add(Label5)
        pnlControls.Controls.Add(txtStockHeight)
        pnlControls.Controls.Add(txtBottomMargin)
        pnlControls.Controls.Add(Label6)
        pnlControls.Controls.Add(Label8)
        pnlControls.Location = New Point(333, 370)
        pnlControls.Name = "pnlControls"
        pnlControls.Size = New Size(335, 231)
        pnlControls.TabIndex = 9
        ' btnPlay
        btnPlay.Location = New Point(240, 176)
        btnPlay.Name = "btnPlay"
        btnPlay.Size = New Size(72, 35)
        btnPlay.TabIndex = 38
        btnPlay.Text = "Play"
        btnPlay.UseVisualStyleBackColor = True
        ' txtTemperature
        txtTemperature.Location = New Point(281, 94)
        txtTemperature.Name = "txtTemperature"
        txtTemperature.Size = New Size(46, 23)
        txtTemperature.TabIndex = 20
        txtTemperature.Text = "370"
        ' Label15
        Label15.AutoSize = True
        Label15.Location = New Point(203, 99)
        Label15.Name = "Label15"
        Label15.Size = New Size(74, 15)
        Label15.TabIndex = 19
        Label15.Text = "Temperature"
        Label15.TextAlign = ContentAlignment.MiddleRight
        ' Label14
        Label14.AutoSize = True
        Label14.ImageAlign = ContentAlignment.MiddleRight
        Label14.Location = New Point(206, 64)
        Label14.Name = "Label14"
        Label14.Size = New Size(71, 15)
        Label14.TabIndex = 17
        Label14.Text = "Wire Length"
        ' txtStockRLMargin
        txtStockRLMargin.Location = New Point(122, 93)
        txtStockRLMargin.Name = "txtStockRLMargin"
        txtStockRLMargin.Size = New Size(55, 23)
        txtStockRLMargin.TabIndex = 37
        txtStockRLMargin.Text = "20"
        ' txtRightkerf
        txtRightkerf.Location = New Point(281, 32)
        txtRightkerf.Name = "txtRightkerf"
        txtRightkerf.Size = New Size(46, 23)
        txtRightkerf.TabIndex = 35
        txtRightkerf.Text = "1"
        ' txtFeedRate
        txtFeedRate.Location = New Point(283, 127)
        txtFeedRate.Name = "txtFeedRate"
        txtFeedRate.Size = New Size(44, 23)
        txtFeedRate.TabIndex = 16
        txtFeedRate.Text = "100"
        ' txtLeftkerf
        txtLeftkerf.Location = New Point(281, 3)
        txtLeftkerf.Name = "txtLeftkerf"
        txtLeftkerf.Size = New Size(46, 23)
        txtLeftkerf.TabIndex = 34
        txtLeftkerf.Text = ".5"
        ' Label10
        Label10.AutoSize = True
        Label10.Location = New Point(216, 35)
        Label10.Name = "Label10"
        Label10.Size = New Size(59, 15)
        Label10.TabIndex = 33
        Label10.Text = "Right Kerf"
        Label10.TextAlign = ContentAlignment.MiddleRight
        ' Label11
        Label11.AutoSize = True
        Label11.Location = New Point(23, 96)
        Label11.Name = "Label11"
        Label11.Size = New Size(95, 15)
        Label11.TabIndex = 36
        Label11.Text = "right/left Margin"
        ' Label9
        Label9.AutoSize = True
        Label9.Location = New Point(223, 11)
        Label9.Name = "Label9"
        Label9.Size = New Size(51, 15)
        Label9.TabIndex = 32
        Label9.Text = "Left Kerf"
        Label9.TextAlign = ContentAlignment.MiddleRight
        ' Label1
        Label1.AutoSize = True
        Label1.ImageAlign = ContentAlignment.MiddleRight
        Label1.Location = New Point(223, 130)
        Label1.Name = "Label1"
        Label1.Size = New Size(52, 15)
        Label1.TabIndex = 15
        Label1.Text = "Feedrate"
        ' txtStockWidth
        txtStockWidth.Location = New Point(124, 62)
        txtStockWidth.Name = "txtStockWidth"
        txtStockWidth.Size = New Size(53, 23)
        txtStockWidth.TabIndex = 27
        ' Label5
        Label5.AutoSize = True
        Label5.Location = New Point(43, 8)
        Label5.Name = "Label5"
        Label5.Size = New Size(75, 15)
        Label5.TabIndex = 24
        Label5.Text = "Stock Heigth"
        Label5.TextAlign = ContentAlignment.MiddleRight
        ' txtStockHeight
        txtStockHeight.Location = New Point(124, 4)
        txtStockHeight.Name = "txtStockHeight"
        txtStockHeight.Size = New Size(53, 23)
        txtStockHeight.TabIndex = 25
        ' txtBottomMargin
        txtBottomMargin.Location = New Point(124, 33)
        txtBottomMargin.Name = "txtBottomMargin"
        txtBottomMargin.Size = New Size(53, 23)
        txtBottomMargin.TabIndex = 31
        txtBottomMargin.Text = "10"
        ' Label6
        Label6.AutoSize = True
        Label6.Location = New Point(45, 65)
        Label6.Name = "Label6"
        Label6.Size = New Size(71, 15)
        Label6.TabIndex = 26
        Label6.Text = "Stock Width"
        ' Label8
        Label8.AutoSize = True
        Label8.Location = New Point(7, 36)
        Label8.Name = "Label8"
        Label8.Size = New Size(111, 15)
        Label8.TabIndex = 30
        Label8.Text = "top/bottom Margin"
        Label8.TextAlign = ContentAlignment.MiddleRight
        ' btnFlipY
        btnFlipY.Location = New Point(71, 69)
        btnFlipY.Name = "btnFlipY"
        btnFlipY.Size = New Size(52, 26)
        btnFlipY.TabIndex = 12
        btnFlipY.Text = "Flip Y"
        btnFlipY.UseVisualStyleBackColor = True
        ' btnFlipX
        btnFlipX.Location = New Point(14, 68)
        btnFlipX.Name = "btnFlipX"
        btnFlipX.Size = New Size(51, 27)
        btnFlipX.TabIndex = 11
        btnFlipX.Text = "Flip X"
        btnFlipX.UseVisualStyleBackColor = True
        ' TrackBar1
        TrackBar1.Location = New Point(214, 10)
        TrackBar1.Name = "TrackBar1"
        TrackBar1.Size = New Size(974, 45)
        TrackBar1.TabIndex = 10
        ' btnImportTip
        btnImportTip.Location = New Point(118, 30)
        btnImportTip.Name = "btnImportTip"
        btnImportTip.Size = New Size(90, 24)
        btnImportTip.TabIndex = 17
        btnImportTip.Text = "Import Tip"
        btnImportTip.UseVisualStyleBackColor = True
        ' txtWingLength
        txtWingLength.Location = New Point(116, 374)
        txtWingLength.Name = "txtWingLength"
        txtWingLength.Size = New Size(53, 23)
        txtWingLength.TabIndex = 18
        txtWingLength.Text = "500"
        ' txtDihedral
        txtDihedral.Location = New Point(116, 432)
        txtDihedral.Name = "txtDihedral"
        txtDihedral.Size = New Size(53, 23)
        txtDihedral.TabIndex = 19
        txtDihedral.Text = "0"
        ' txtBackSweep
        txtBackSweep.Location = New Point(116, 403)
        txtBackSweep.Name = "txtBackSweep"
        txtBackSweep.Size = New Size(53, 23)
        txtBackSweep.TabIndex = 20
        txtBackSweep.Text = "20"
        ' Label2
        Label2.AutoSize = True
        Label2.Location = New Point(39, 377)
        Label2.Name = "Label2"
        Label2.Size = New Size(72, 15)
        Label2.TabIndex = 21
        Label2.Text = "Wing length"
        ' Label3
        Label3.AutoSize = True
        Label3.Location = New Point(41, 407)
        Label3.Name = "Label3"
        Label3.Size = New Size(69, 15)
        Label3.TabIndex = 22
        Label3.Text = "back Sweep"
        Label3.TextAlign = ContentAlignment.MiddleRight
        ' Label4
        Label4.AutoSize = True
        Label4.Location = New Point(59, 435)
        Label4.Name = "Label4"
        Label4.Size = New Size(51, 15)
        Label4.TabIndex = 23
        Label4.Text = "Dihedral"
        Label4.TextAlign = ContentAlignment.MiddleRight
        ' clFlip
        clFlip.FormattingEnabled = True
        clFlip.Items.AddRange(New Object() {"Left", "Right"})
        clFlip.Location = New Point(32, 26)
        clFlip.Name = "clFlip"
        clFlip.Size = New Size(63, 40)
        clFlip.TabIndex = 28
        ' Panel1
        Panel1.Controls.Add(Label7)
        Panel1.Controls.Add(btnFlipX)
        Panel1.Controls.Add(clFlip)
        Panel1.Controls.Add(btnFlipY)
        Panel1.Location = New Point(193, 377)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(134, 102)
        Panel1.TabIndex = 29
        ' Label7
        Label7.AutoSize = True
        Label7.Location = New Point(32, 4)
        Label7.Name = "Label7"
        Label7.Size = New Size(46, 15)
        Label7.TabIndex = 30
        Label7.Text = "Profiles"
        ' Label12
        Label12.AutoSize = True
        Label12.Location = New Point(44, 464)
        Label12.Name = "Label12"
        Label12.Size = New Size(68, 15)
        Label12.TabIndex = 38
        Label12.Text = "Root Chord"
        Label12.TextAlign = ContentAlignment.MiddleRight
        ' Label13
        Label13.AutoSize = True
        Label13.Location = New Point(51, 495)
        Label13.Name = "Label13"
        Label13.Size = New Size(60, 15)
        Label13.TabIndex = 39
        Label13.Text = "Tip Chord"
        Label13.TextAlign = ContentAlignment.MiddleRight
        ' txtRootChord
        txtRootChord.Location = New Point(118, 461)
        txtRootChord.Name = "txtRootChord"
        txtRootChord.ReadOnly = True
        txtRootChord.Size = New Size(51, 23)
        txtRootChord.TabIndex = 40
        ' txtTipChord
        txtTipChord.Location = New Point(118, 490)
        txtTipChord.Name = "txtTipChord"
        txtTipChord.ReadOnly = True
        txtTipChord.Size = New Size(51, 23)
        txtTipChord.TabIndex = 41
        ' Panel2
        Panel2.Location = New Point(12, 370)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(315, 231)
        Panel2.TabIndex = 42
        ' importProfiles
        ClientSize = New Size(1200, 700)
        Controls.Add(txtTipChord)
        Controls.Add(txtRootChord)
        Controls.Add(Label13)
        Controls.Add(Label12)
        Controls.Add(Panel1)
        Controls.Add(Label4)
        Controls.Add(Label3)
        Controls.Add(Label2)
        Controls.Add(txtBackSweep)
        Controls.Add(txtDihedral)
        Controls.Add(txtWingLength)
        Controls.Add(btnImportTip)
        Controls.Add(picProfiles)
        Controls.Add(picVisu3d)
        Controls.Add(txtStats)
        Controls.Add(TrackBar1)
        Controls.Add(pnlControls)
        Controls.Add(btnImportRoot)
        Controls.Add(MenuStrip1)
        Controls.Add(Panel2)
        Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        MainMenuStrip = MenuStrip1
        MinimumSize = New Size(1000, 650)
        Name = "importProfiles"
        Text = "WihoWi"
        CType(picProfiles, ComponentModel.ISupportInitialize).EndInit()
        CType(picVisu3d, ComponentModel.ISupportInitialize).EndInit()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        pnlControls.ResumeLayout(False)
        pnlControls.PerformLayout()
        CType(TrackBar1, ComponentModel.ISupportInitialize).EndInit()
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
