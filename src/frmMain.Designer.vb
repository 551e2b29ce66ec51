<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.lblStationNumber = New System.Windows.Forms.Label()
        Me.lblStationNumberValue = New System.Windows.Forms.Label()
        Me.lblCoreStatus = New System.Windows.Forms.Label()
        Me.lblReaderStatus = New System.Windows.Forms.Label()
        Me.RenleTroRFIDLogo225x1331 = New NorthernApex.RenleTroRFIDLogo225x133()
        Me.dgvCartContents = New System.Windows.Forms.DataGridView()
        Me.colBarcodeDGV = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTimestampDGV = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colQuantityDGV = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lblCurGoodTags = New System.Windows.Forms.Label()
        Me.lblCurPalletCount = New System.Windows.Forms.Label()
        Me.cmsMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.btnMenu = New System.Windows.Forms.Button()
        Me.TabControl = New DevExpress.XtraTab.XtraTabControl()
        Me.tabContactingCore = New DevExpress.XtraTab.XtraTabPage()
        Me.ppLoading = New DevExpress.XtraWaitForm.ProgressPanel()
        Me.tabScan = New DevExpress.XtraTab.XtraTabPage()
        Me.btnStopScan = New System.Windows.Forms.Button()
        Me.tabError = New DevExpress.XtraTab.XtraTabPage()
        Me.tmrClockUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.lblClockTime = New System.Windows.Forms.Label()
        Me.tmrClearCount = New System.Windows.Forms.Timer(Me.components)
        CType(Me.dgvCartContents, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsMenu.SuspendLayout()
        CType(Me.TabControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControl.SuspendLayout()
        Me.tabContactingCore.SuspendLayout()
        Me.tabScan.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStationNumber
        '
        Me.lblStationNumber.AutoSize = True
        Me.lblStationNumber.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStationNumber.Location = New System.Drawing.Point(13, 12)
        Me.lblStationNumber.Name = "lblStationNumber"
        Me.lblStationNumber.Size = New System.Drawing.Size(130, 21)
        Me.lblStationNumber.TabIndex = 0
        Me.lblStationNumber.Text = "Station Number:"
        '
        'lblStationNumberValue
        '
        Me.lblStationNumberValue.AutoSize = True
        Me.lblStationNumberValue.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStationNumberValue.Location = New System.Drawing.Point(151, 12)
        Me.lblStationNumberValue.Name = "lblStationNumberValue"
        Me.lblStationNumberValue.Size = New System.Drawing.Size(123, 21)
        Me.lblStationNumberValue.TabIndex = 1
        Me.lblStationNumberValue.Text = "0000"
        '
        'lblCoreStatus
        '
        Me.lblCoreStatus.BackColor = System.Drawing.Color.Red
        Me.lblCoreStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblCoreStatus.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCoreStatus.Location = New System.Drawing.Point(13, 186)
        Me.lblCoreStatus.Name = "lblCoreStatus"
        Me.lblCoreStatus.Size = New System.Drawing.Size(263, 67)
        Me.lblCoreStatus.TabIndex = 6
        Me.lblCoreStatus.Text = "Core Status"
        Me.lblCoreStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblReaderStatus
        '
        Me.lblReaderStatus.BackColor = System.Drawing.Color.Red
        Me.lblReaderStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblReaderStatus.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReaderStatus.Location = New System.Drawing.Point(13, 42)
        Me.lblReaderStatus.Name = "lblReaderStatus"
        Me.lblReaderStatus.Size = New System.Drawing.Size(263, 67)
        Me.lblReaderStatus.TabIndex = 2
        Me.lblReaderStatus.Text = "Reader Status"
        Me.lblReaderStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RenleTroRFIDLogo225x1331
        '
        Me.RenleTroRFIDLogo225x1331.Location = New System.Drawing.Point(775, 14)
        Me.RenleTroRFIDLogo225x1331.Name = "RenleTroRFIDLogo225x1331"
        Me.RenleTroRFIDLogo225x1331.Size = New System.Drawing.Size(225, 133)
        Me.RenleTroRFIDLogo225x1331.TabIndex = 5
        Me.RenleTroRFIDLogo225x1331.TabStop = False
        '
        'dgvCartContents
        '
        Me.dgvCartContents.AllowUserToAddRows = False
        Me.dgvCartContents.AllowUserToDeleteRows = False
        Me.dgvCartContents.AllowUserToResizeRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Segoe UI", 12.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgvCartContents.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvCartContents.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvCartContents.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colBarcodeDGV, Me.colTimestampDGV, Me.colQuantityDGV})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvCartContents.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgvCartContents.Location = New System.Drawing.Point(276, 4)
        Me.dgvCartContents.Name = "dgvCartContents"
        Me.dgvCartContents.ReadOnly = True
        Me.dgvCartContents.RowHeadersVisible = False
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.DarkOrange
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.White
        Me.dgvCartContents.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.dgvCartContents.RowTemplate.Height = 28
        Me.dgvCartContents.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvCartContents.Size = New System.Drawing.Size(706, 228)
        Me.dgvCartContents.TabIndex = 1
        '
        'colBarcodeDGV
        '
        Me.colBarcodeDGV.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colBarcodeDGV.HeaderText = "Tag Number"
        Me.colBarcodeDGV.Name = "colBarcodeDGV"
        Me.colBarcodeDGV.ReadOnly = True
        Me.colBarcodeDGV.Width = 98
        '
        'colTimestampDGV
        '
        Me.colTimestampDGV.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colTimestampDGV.HeaderText = "Time Last Seen"
        Me.colTimestampDGV.Name = "colTimestampDGV"
        Me.colTimestampDGV.ReadOnly = True
        '
        'colQuantityDGV
        '
        Me.colQuantityDGV.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.colQuantityDGV.HeaderText = "Qty"
        Me.colQuantityDGV.Name = "colQuantityDGV"
        Me.colQuantityDGV.ReadOnly = True
        Me.colQuantityDGV.Width = 43
        '
        'lblCurGoodTags
        '
        Me.lblCurGoodTags.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblCurGoodTags.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurGoodTags.Location = New System.Drawing.Point(13, 114)
        Me.lblCurGoodTags.Name = "lblCurGoodTags"
        Me.lblCurGoodTags.Size = New System.Drawing.Size(184, 67)
        Me.lblCurGoodTags.TabIndex = 4
        Me.lblCurGoodTags.Text = "Current Pallet Count"
        Me.lblCurGoodTags.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblCurPalletCount
        '
        Me.lblCurPalletCount.AutoSize = True
        Me.lblCurPalletCount.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCurPalletCount.Location = New System.Drawing.Point(203, 114)
        Me.lblCurPalletCount.Name = "lblCurPalletCount"
        Me.lblCurPalletCount.Size = New System.Drawing.Size(73, 67)
        Me.lblCurPalletCount.TabIndex = 5
        Me.lblCurPalletCount.Text = "Pallet Count Value"
        '
        'cmsMenu
        '
        Me.cmsMenu.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmsMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOptions, Me.mnuSep1, Me.mnuExit})
        Me.cmsMenu.Name = "cmsMenu"
        Me.cmsMenu.Size = New System.Drawing.Size(153, 70)
        '
        'mnuOptions
        '
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(152, 22)
        Me.mnuOptions.Text = "Options"
        '
        'mnuSep1
        '
        Me.mnuSep1.Name = "mnuSep1"
        Me.mnuSep1.Size = New System.Drawing.Size(149, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(152, 22)
        Me.mnuExit.Text = "Quit"
        '
        'lblTitle
        '
        Me.lblTitle.AutoSize = True
        Me.lblTitle.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.Color.Navy
        Me.lblTitle.Location = New System.Drawing.Point(280, -3)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.Size = New System.Drawing.Size(501, 47)
        Me.lblTitle.TabIndex = 9
        Me.lblTitle.Text = "Gate Portal"
        Me.lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnMenu
        '
        Me.btnMenu.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMenu.BackColor = System.Drawing.Color.Transparent
        Me.btnMenu.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMenu.Image = CType(resources.GetObject("btnMenu.Image"), System.Drawing.Image)
        Me.btnMenu.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnMenu.Location = New System.Drawing.Point(947, 15)
        Me.btnMenu.Name = "btnMenu"
        Me.btnMenu.Padding = New System.Windows.Forms.Padding(4, 4, 4, 4)
        Me.btnMenu.Size = New System.Drawing.Size(53, 40)
        Me.btnMenu.TabIndex = 8
        Me.btnMenu.Text = "Menu"
        Me.btnMenu.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnMenu.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnMenu.UseVisualStyleBackColor = True
        '
        'TabControl
        '
        Me.TabControl.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.TabControl.Location = New System.Drawing.Point(13, 252)
        Me.TabControl.Name = "TabControl"
        Me.TabControl.PaintStyleName = "Flat"
        Me.TabControl.SelectedTabPage = Me.tabContactingCore
        Me.TabControl.Size = New System.Drawing.Size(987, 240)
        Me.TabControl.TabIndex = 19
        Me.TabControl.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.tabContactingCore, Me.tabScan, Me.tabError})
        '
        'tabContactingCore
        '
        Me.tabContactingCore.Appearance.PageClient.BackColor = System.Drawing.SystemColors.Control
        Me.tabContactingCore.Appearance.PageClient.Options.UseBackColor = True
        Me.tabContactingCore.Controls.Add(Me.ppLoading)
        Me.tabContactingCore.Name = "tabContactingCore"
        Me.tabContactingCore.Size = New System.Drawing.Size(982, 235)
        Me.tabContactingCore.Text = "Connecting to Core..."
        '
        'ppLoading
        '
        Me.ppLoading.Appearance.BackColor = System.Drawing.Color.Gainsboro
        Me.ppLoading.Appearance.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ppLoading.Appearance.Options.UseBackColor = True
        Me.ppLoading.Appearance.Options.UseFont = True
        Me.ppLoading.AppearanceCaption.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ppLoading.AppearanceCaption.Options.UseFont = True
        Me.ppLoading.AppearanceDescription.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ppLoading.AppearanceDescription.Options.UseFont = True
        Me.ppLoading.Caption = "Contacting Core..."
        Me.ppLoading.CaptionToDescriptionDistance = 2
        Me.ppLoading.Location = New System.Drawing.Point(79, 51)
        Me.ppLoading.LookAndFeel.SkinName = "Whiteprint"
        Me.ppLoading.LookAndFeel.UseDefaultLookAndFeel = False
        Me.ppLoading.Name = "ppLoading"
        Me.ppLoading.Size = New System.Drawing.Size(828, 156)
        Me.ppLoading.TabIndex = 20
        Me.ppLoading.Text = "Loading..."
        Me.ppLoading.Visible = True
        '
        'tabScan
        '
        Me.tabScan.Controls.Add(Me.lblCurPalletCount)
        Me.tabScan.Controls.Add(Me.dgvCartContents)
        Me.tabScan.Controls.Add(Me.btnStopScan)
        Me.tabScan.Controls.Add(Me.lblCurGoodTags)
        Me.tabScan.Name = "tabScan"
        Me.tabScan.Size = New System.Drawing.Size(982, 235)
        Me.tabScan.Text = "Ready to Scan"
        '
        'btnStopScan
        '
        Me.btnStopScan.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStopScan.Image = Global.Visibility_Portal.My.Resources.Resources.StopScan
        Me.btnStopScan.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnStopScan.Location = New System.Drawing.Point(807, 216)
        Me.btnStopScan.Name = "btnStopScan"
        Me.btnStopScan.Size = New System.Drawing.Size(175, 16)
        Me.btnStopScan.TabIndex = 0
        Me.btnStopScan.Text = "Stop Scan"
        Me.btnStopScan.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnStopScan.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnStopScan.UseVisualStyleBackColor = True
        Me.btnStopScan.Visible = False
        '
        'tabError
        '
        Me.tabError.Name = "tabError"
        Me.tabError.Size = New System.Drawing.Size(982, 235)
        Me.tabError.Text = "Error"
        '
        'tmrClockUpdate
        '
        Me.tmrClockUpdate.Interval = 1000
        '
        'lblClockTime
        '
        Me.lblClockTime.AutoSize = True
        Me.lblClockTime.Font = New System.Drawing.Font("Segoe UI", 15.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblClockTime.ForeColor = System.Drawing.Color.Black
        Me.lblClockTime.Location = New System.Drawing.Point(276, 44)
        Me.lblClockTime.Name = "lblClockTime"
        Me.lblClockTime.Size = New System.Drawing.Size(501, 45)
        Me.lblClockTime.TabIndex = 21
        Me.lblClockTime.Text = "Monday Jan 30, 2013 12:00 AM"
        Me.lblClockTime.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(120.0!, 120.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(1012, 504)
        Me.Controls.Add(Me.lblClockTime)
        Me.Controls.Add(Me.TabControl)
        Me.Controls.Add(Me.lblStationNumber)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblStationNumberValue)
        Me.Controls.Add(Me.lblCoreStatus)
        Me.Controls.Add(Me.lblReaderStatus)
        Me.Controls.Add(Me.btnMenu)
        Me.Controls.Add(Me.RenleTroRFIDLogo225x1331)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "Visibility Portal"
        CType(Me.dgvCartContents, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsMenu.ResumeLayout(False)
        CType(Me.TabControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControl.ResumeLayout(False)
        Me.tabContactingCore.ResumeLayout(False)
        Me.tabScan.ResumeLayout(False)
        Me.tabScan.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents RenleTroRFIDLogo225x1331 As NorthernApex.RenleTroRFIDLogo225x133
    Friend WithEvents lblStationNumber As System.Windows.Forms.Label
    Friend WithEvents lblStationNumberValue As System.Windows.Forms.Label
    Friend WithEvents btnMenu As System.Windows.Forms.Button
    Friend WithEvents cmsMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents lblReaderStatus As System.Windows.Forms.Label
    Friend WithEvents lblCurGoodTags As System.Windows.Forms.Label
    Friend WithEvents lblCurPalletCount As System.Windows.Forms.Label
    Friend WithEvents lblCoreStatus As System.Windows.Forms.Label
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents TabControl As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents tabContactingCore As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents tabScan As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents tabError As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents ppLoading As DevExpress.XtraWaitForm.ProgressPanel
    Friend WithEvents btnStopScan As System.Windows.Forms.Button
    Friend WithEvents dgvCartContents As System.Windows.Forms.DataGridView
    Friend WithEvents colBarcodeDGV As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTimestampDGV As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colQuantityDGV As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents tmrClockUpdate As System.Windows.Forms.Timer
    Friend WithEvents lblClockTime As System.Windows.Forms.Label
    Friend WithEvents tmrClearCount As System.Windows.Forms.Timer
End Class
