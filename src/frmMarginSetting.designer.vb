Partial Class frmMarginSetting
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance4 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance5 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance6 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance7 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance8 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance9 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance10 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance11 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance12 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance13 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance14 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance15 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance16 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Me.UltraPanel1 = New Infragistics.Win.Misc.UltraPanel
        Me.UltraPanel2 = New Infragistics.Win.Misc.UltraPanel
        Me.grditems = New Infragistics.Win.UltraWinGrid.UltraGrid
        Me.UltraPanel3 = New Infragistics.Win.Misc.UltraPanel
        Me.UltraPanel5 = New Infragistics.Win.Misc.UltraPanel
        Me.UltraLabel4 = New Infragistics.Win.Misc.UltraLabel
        Me.UltraLabel3 = New Infragistics.Win.Misc.UltraLabel
        Me.UltraLabel2 = New Infragistics.Win.Misc.UltraLabel
        Me.UltraLabel1 = New Infragistics.Win.Misc.UltraLabel
        Me.ProgBar = New Infragistics.Win.UltraWinProgressBar.UltraProgressBar
        Me.lblsplpaste = New Infragistics.Win.Misc.UltraLabel
        Me.lblrep = New Infragistics.Win.Misc.UltraLabel
        Me.lblfnd = New Infragistics.Win.Misc.UltraLabel
        Me.lblcv = New Infragistics.Win.Misc.UltraLabel
        Me.UltraPanel4 = New Infragistics.Win.Misc.UltraPanel
        Me.Num_EditiorComp = New Infragistics.Win.UltraWinEditors.UltraNumericEditor
        Me.lblCellCnt = New Infragistics.Win.Misc.UltraLabel
        Me.lblRowNo = New Infragistics.Win.Misc.UltraLabel
        Me.cmbenter = New Infragistics.Win.UltraWinEditors.UltraComboEditor
        Me.lblenter = New Infragistics.Win.Misc.UltraLabel
        Me.btnModifed = New Infragistics.Win.Misc.UltraButton
        Me.btnClear = New Infragistics.Win.Misc.UltraButton
        Me.btnUpdate = New Infragistics.Win.Misc.UltraButton
        Me.btnexit = New Infragistics.Win.Misc.UltraButton
        Me.lblloadmsg = New System.Windows.Forms.Label
        Me.UltraPanel1.ClientArea.SuspendLayout()
        Me.UltraPanel1.SuspendLayout()
        Me.UltraPanel2.ClientArea.SuspendLayout()
        Me.UltraPanel2.SuspendLayout()
        CType(Me.grditems, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.UltraPanel3.ClientArea.SuspendLayout()
        Me.UltraPanel3.SuspendLayout()
        Me.UltraPanel5.ClientArea.SuspendLayout()
        Me.UltraPanel5.SuspendLayout()
        Me.UltraPanel4.ClientArea.SuspendLayout()
        Me.UltraPanel4.SuspendLayout()
        CType(Me.Num_EditiorComp, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cmbenter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        'UltraPanel1
        'UltraPanel1.ClientArea
        Me.UltraPanel1.ClientArea.Controls.Add(Me.UltraPanel2)
        Me.UltraPanel1.ClientArea.Controls.Add(Me.UltraPanel3)
        Me.UltraPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UltraPanel1.Location = New System.Drawing.Point(0, 0)
        Me.UltraPanel1.Name = "UltraPanel1"
        Me.UltraPanel1.Size = New System.Drawing.Size(995, 718)
        Me.UltraPanel1.TabIndex = 0
        Me.UltraPanel1.Visible = False
        'UltraPanel2
        'UltraPanel2.ClientArea
        Me.UltraPanel2.ClientArea.Controls.Add(Me.grditems)
        Me.UltraPanel2.Dock = System.Windows.Forms.DockStyle.Top
        Me.UltraPanel2.Location = New System.Drawing.Point(0, 0)
        Me.UltraPanel2.Name = "UltraPanel2"
        Me.UltraPanel2.Size = New System.Drawing.Size(995, 611)
        Me.UltraPanel2.TabIndex = 0
        'grditems
        Appearance1.BackColor = System.Drawing.SystemColors.Window
        Appearance1.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.grditems.DisplayLayout.Appearance = Appearance1
        Me.grditems.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.grditems.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance2.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance2.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance2.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance2.BorderColor = System.Drawing.SystemColors.Window
        Me.grditems.DisplayLayout.GroupByBox.Appearance = Appearance2
        Appearance3.ForeColor = System.Drawing.SystemColors.GrayText
        Me.grditems.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance3
        Me.grditems.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance4.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance4.BackColor2 = System.Drawing.SystemColors.Control
        Appearance4.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance4.ForeColor = System.Drawing.SystemColors.GrayText
        Me.grditems.DisplayLayout.GroupByBox.PromptAppearance = Appearance4
        Me.grditems.DisplayLayout.MaxColScrollRegions = 1
        Me.grditems.DisplayLayout.MaxRowScrollRegions = 1
        Appearance5.BackColor = System.Drawing.SystemColors.Window
        Appearance5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.grditems.DisplayLayout.Override.ActiveCellAppearance = Appearance5
        Appearance6.BackColor = System.Drawing.SystemColors.Highlight
        Appearance6.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.grditems.DisplayLayout.Override.ActiveRowAppearance = Appearance6
        Me.grditems.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.grditems.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance7.BackColor = System.Drawing.SystemColors.Window
        Me.grditems.DisplayLayout.Override.CardAreaAppearance = Appearance7
        Appearance8.BorderColor = System.Drawing.Color.Silver
        Appearance8.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.grditems.DisplayLayout.Override.CellAppearance = Appearance8
        Me.grditems.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.CellSelect
        Me.grditems.DisplayLayout.Override.CellPadding = 0
        Appearance9.BackColor = System.Drawing.SystemColors.Control
        Appearance9.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance9.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance9.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance9.BorderColor = System.Drawing.SystemColors.Window
        Me.grditems.DisplayLayout.Override.GroupByRowAppearance = Appearance9
        Appearance10.TextHAlignAsString = "Left"
        Me.grditems.DisplayLayout.Override.HeaderAppearance = Appearance10
        Me.grditems.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.grditems.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance11.BackColor = System.Drawing.SystemColors.Window
        Appearance11.BorderColor = System.Drawing.Color.Silver
        Me.grditems.DisplayLayout.Override.RowAppearance = Appearance11
        Me.grditems.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance12.BackColor = System.Drawing.SystemColors.ControlLight
        Me.grditems.DisplayLayout.Override.TemplateAddRowAppearance = Appearance12
        Me.grditems.DisplayLayout.Override.WrapHeaderText = Infragistics.Win.DefaultableBoolean.[False]
        Me.grditems.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.grditems.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.grditems.DisplayLayout.ViewStyle = Infragistics.Win.UltraWinGrid.ViewStyle.SingleBand
        Me.grditems.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.grditems.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grditems.Location = New System.Drawing.Point(0, 0)
        Me.grditems.Name = "grditems"
        Me.grditems.Size = New System.Drawing.Size(995, 611)
        Me.grditems.TabIndex = 0
        Me.grditems.Text = "UltraGrid1"
        'UltraPanel3
        'UltraPanel3.ClientArea
        Me.UltraPanel3.ClientArea.Controls.Add(Me.UltraPanel5)
        Me.UltraPanel3.ClientArea.Controls.Add(Me.UltraPanel4)
        Me.UltraPanel3.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.UltraPanel3.Location = New System.Drawing.Point(0, 634)
        Me.UltraPanel3.Name = "UltraPanel3"
        Me.UltraPanel3.Size = New System.Drawing.Size(995, 84)
        Me.UltraPanel3.TabIndex = 1
        'UltraPanel5
        'UltraPanel5.ClientArea
        Me.UltraPanel5.ClientArea.Controls.Add(Me.UltraLabel4)
        Me.UltraPanel5.ClientArea.Controls.Add(Me.UltraLabel3)
        Me.UltraPanel5.ClientArea.Controls.Add(Me.UltraLabel2)
        Me.UltraPanel5.ClientArea.Controls.Add(Me.UltraLabel1)
        Me.UltraPanel5.ClientArea.Controls.Add(Me.ProgBar)
        Me.UltraPanel5.ClientArea.Controls.Add(Me.lblsplpaste)
        Me.UltraPanel5.ClientArea.Controls.Add(Me.lblrep)
        Me.UltraPanel5.ClientArea.Controls.Add(Me.lblfnd)
        Me.UltraPanel5.ClientArea.Controls.Add(Me.lblcv)
        Me.UltraPanel5.Dock = System.Windows.Forms.DockStyle.Right
        Me.UltraPanel5.Location = New System.Drawing.Point(597, 0)
        Me.UltraPanel5.Name = "UltraPanel5"
        Me.UltraPanel5.Size = New System.Drawing.Size(398, 84)
        Me.UltraPanel5.TabIndex = 19
        'UltraLabel4
        Appearance13.ForeColor = System.Drawing.Color.Blue
        Me.UltraLabel4.Appearance = Appearance13
        Me.UltraLabel4.AutoSize = True
        Me.UltraLabel4.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UltraLabel4.Location = New System.Drawing.Point(127, 31)
        Me.UltraLabel4.Name = "UltraLabel4"
        Me.UltraLabel4.Size = New System.Drawing.Size(101, 15)
        Me.UltraLabel4.TabIndex = 22
        Me.UltraLabel4.Text = "Ctrl + Shift + V"
        'UltraLabel3
        Me.UltraLabel3.AutoSize = True
        Me.UltraLabel3.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UltraLabel3.Location = New System.Drawing.Point(228, 3)
        Me.UltraLabel3.Name = "UltraLabel3"
        Me.UltraLabel3.Size = New System.Drawing.Size(110, 29)
        Me.UltraLabel3.TabIndex = 21
        Me.UltraLabel3.Text = "Find column      :" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Find && Replace :"
        'UltraLabel2
        Appearance14.ForeColor = System.Drawing.Color.Blue
        Me.UltraLabel2.Appearance = Appearance14
        Me.UltraLabel2.AutoSize = True
        Me.UltraLabel2.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UltraLabel2.Location = New System.Drawing.Point(341, 31)
        Me.UltraLabel2.Name = "UltraLabel2"
        Me.UltraLabel2.Size = New System.Drawing.Size(53, 42)
        Me.UltraLabel2.TabIndex = 20
        Me.UltraLabel2.Text = "Ctrl + C" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Ctrl + V" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Ctrl + Z"
        'UltraLabel1
        Appearance15.ForeColor = System.Drawing.Color.Blue
        Me.UltraLabel1.Appearance = Appearance15
        Me.UltraLabel1.AutoSize = True
        Me.UltraLabel1.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UltraLabel1.Location = New System.Drawing.Point(127, 4)
        Me.UltraLabel1.Name = "UltraLabel1"
        Me.UltraLabel1.Size = New System.Drawing.Size(82, 29)
        Me.UltraLabel1.TabIndex = 19
        Me.UltraLabel1.Text = "Ctrl+F1" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Ctrl+Shft+H"
        'ProgBar
        Me.ProgBar.Location = New System.Drawing.Point(7, 90)
        Me.ProgBar.Name = "ProgBar"
        Me.ProgBar.Size = New System.Drawing.Size(319, 24)
        Me.ProgBar.TabIndex = 18
        Me.ProgBar.Text = "[Formatted]"
        Me.ProgBar.Visible = False
        'lblsplpaste
        Me.lblsplpaste.AutoSize = True
        Me.lblsplpaste.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblsplpaste.Location = New System.Drawing.Point(2, 31)
        Me.lblsplpaste.Name = "lblsplpaste"
        Me.lblsplpaste.Size = New System.Drawing.Size(123, 15)
        Me.lblsplpaste.TabIndex = 4
        Me.lblsplpaste.Text = "Column paste       :"
        'lblrep
        Appearance16.ForeColor = System.Drawing.Color.Blue
        Me.lblrep.Appearance = Appearance16
        Me.lblrep.AutoSize = True
        Me.lblrep.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblrep.Location = New System.Drawing.Point(340, 4)
        Me.lblrep.Name = "lblrep"
        Me.lblrep.Size = New System.Drawing.Size(54, 29)
        Me.lblrep.TabIndex = 1
        Me.lblrep.Text = "Ctrl + F" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Ctrl + H"
        'lblfnd
        Me.lblfnd.AutoSize = True
        Me.lblfnd.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblfnd.Location = New System.Drawing.Point(2, 4)
        Me.lblfnd.Name = "lblfnd"
        Me.lblfnd.Size = New System.Drawing.Size(122, 29)
        Me.lblfnd.TabIndex = 0
        Me.lblfnd.Text = "Colourant Margin : " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Replace All           :"
        'lblcv
        Me.lblcv.AutoSize = True
        Me.lblcv.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblcv.Location = New System.Drawing.Point(228, 30)
        Me.lblcv.Name = "lblcv"
        Me.lblcv.Size = New System.Drawing.Size(108, 42)
        Me.lblcv.TabIndex = 2
        Me.lblcv.Text = "Copy                 :" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Paste                :" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Undo                 :"
        'UltraPanel4
        'UltraPanel4.ClientArea
        Me.UltraPanel4.ClientArea.Controls.Add(Me.Num_EditiorComp)
        Me.UltraPanel4.ClientArea.Controls.Add(Me.lblCellCnt)
        Me.UltraPanel4.ClientArea.Controls.Add(Me.lblRowNo)
        Me.UltraPanel4.ClientArea.Controls.Add(Me.cmbenter)
        Me.UltraPanel4.ClientArea.Controls.Add(Me.lblenter)
        Me.UltraPanel4.ClientArea.Controls.Add(Me.btnModifed)
        Me.UltraPanel4.ClientArea.Controls.Add(Me.btnClear)
        Me.UltraPanel4.ClientArea.Controls.Add(Me.btnUpdate)
        Me.UltraPanel4.ClientArea.Controls.Add(Me.btnexit)
        Me.UltraPanel4.Dock = System.Windows.Forms.DockStyle.Left
        Me.UltraPanel4.Location = New System.Drawing.Point(0, 0)
        Me.UltraPanel4.Name = "UltraPanel4"
        Me.UltraPanel4.Size = New System.Drawing.Size(593, 84)
        Me.UltraPanel4.TabIndex = 18
        'Num_EditiorComp
        Me.Num_EditiorComp.Location = New System.Drawing.Point(19, 52)
        Me.Num_EditiorComp.MaskInput = "{double:-9.2}"
        Me.Num_EditiorComp.MaxValue = 99.99R
        Me.Num_EditiorComp.MinValue = -99.99R
        Me.Num_EditiorComp.Name = "Num_EditiorComp"
        Me.Num_EditiorComp.NumericType = Infragistics.Win.UltraWinEditors.NumericType.[Double]
        Me.Num_EditiorComp.PromptChar = Global.Microsoft.VisualBasic.ChrW(32)
        Me.Num_EditiorComp.Size = New System.Drawing.Size(93, 21)
        Me.Num_EditiorComp.TabIndex = 1
        Me.Num_EditiorComp.Visible = False
        'lblCellCnt
        Me.lblCellCnt.AutoSize = True
        Me.lblCellCnt.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblCellCnt.Location = New System.Drawing.Point(151, 11)
        Me.lblCellCnt.Name = "lblCellCnt"
        Me.lblCellCnt.Size = New System.Drawing.Size(66, 15)
        Me.lblCellCnt.TabIndex = 24
        Me.lblCellCnt.Text = "cell count"
        'lblRowNo
        Me.lblRowNo.AutoSize = True
        Me.lblRowNo.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lblRowNo.Location = New System.Drawing.Point(25, 10)
        Me.lblRowNo.Name = "lblRowNo"
        Me.lblRowNo.Size = New System.Drawing.Size(0, 0)
        Me.lblRowNo.TabIndex = 23
        'cmbenter
        Me.cmbenter.DisplayStyle = CType(7, Infragistics.Win.EmbeddableElementDisplayStyle)
        Me.cmbenter.Location = New System.Drawing.Point(191, 51)
        Me.cmbenter.Name = "cmbenter"
        Me.cmbenter.Size = New System.Drawing.Size(90, 21)
        Me.cmbenter.TabIndex = 21
        Me.cmbenter.TabStop = False
        'lblenter
        Me.lblenter.AutoSize = True
        Me.lblenter.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblenter.Location = New System.Drawing.Point(277, 55)
        Me.lblenter.Name = "lblenter"
        Me.lblenter.Size = New System.Drawing.Size(145, 15)
        Me.lblenter.TabIndex = 20
        Me.lblenter.Text = "On enter key, focus to"
        'btnModifed
        Me.btnModifed.ButtonStyle = CType(20, Infragistics.Win.UIElementButtonStyle)
        Me.btnModifed.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnModifed.Location = New System.Drawing.Point(336, 16)
        Me.btnModifed.Name = "btnModifed"
        Me.btnModifed.Size = New System.Drawing.Size(103, 33)
        Me.btnModifed.TabIndex = 19
        Me.btnModifed.TabStop = False
        Me.btnModifed.Text = "Show modified - F7"
        'btnClear
        Me.btnClear.ButtonStyle = CType(20, Infragistics.Win.UIElementButtonStyle)
        Me.btnClear.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClear.Location = New System.Drawing.Point(118, 16)
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(103, 33)
        Me.btnClear.TabIndex = 17
        Me.btnClear.TabStop = False
        Me.btnClear.Text = "Re&fresh" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "F5"
        'btnUpdate
        Me.btnUpdate.ButtonStyle = CType(20, Infragistics.Win.UIElementButtonStyle)
        Me.btnUpdate.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUpdate.Location = New System.Drawing.Point(9, 16)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(103, 33)
        Me.btnUpdate.TabIndex = 16
        Me.btnUpdate.TabStop = False
        Me.btnUpdate.Text = "&Save" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "F6"
        'btnexit
        Me.btnexit.ButtonStyle = CType(20, Infragistics.Win.UIElementButtonStyle)
        Me.btnexit.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnexit.Location = New System.Drawing.Point(227, 16)
        Me.btnexit.Name = "btnexit"
        Me.btnexit.Size = New System.Drawing.Size(103, 33)
        Me.btnexit.TabIndex = 18
        Me.btnexit.TabStop = False
        Me.btnexit.Text = "E&xit" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "F12"
        'lblloadmsg
        Me.lblloadmsg.AutoSize = True
        Me.lblloadmsg.BackColor = System.Drawing.Color.Transparent
        Me.lblloadmsg.Font = New System.Drawing.Font("Verdana", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblloadmsg.Location = New System.Drawing.Point(369, 325)
        Me.lblloadmsg.Name = "lblloadmsg"
        Me.lblloadmsg.Size = New System.Drawing.Size(255, 23)
        Me.lblloadmsg.TabIndex = 2
        Me.lblloadmsg.Text = "Loading please wait...."
        Me.lblloadmsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        'frmMarginSetting
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(995, 718)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblloadmsg)
        Me.Controls.Add(Me.UltraPanel1)
        Me.KeyPreview = True
        Me.Name = "frmMarginSetting"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Margin Settings"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.UltraPanel1.ClientArea.ResumeLayout(False)
        Me.UltraPanel1.ResumeLayout(False)
        Me.UltraPanel2.ClientArea.ResumeLayout(False)
        Me.UltraPanel2.ResumeLayout(False)
        CType(Me.grditems, System.ComponentModel.ISupportInitialize).EndInit()
        Me.UltraPanel3.ClientArea.ResumeLayout(False)
        Me.UltraPanel3.ResumeLayout(False)
        Me.UltraPanel5.ClientArea.ResumeLayout(False)
        Me.UltraPanel5.ClientArea.PerformLayout()
        Me.UltraPanel5.ResumeLayout(False)
        Me.UltraPanel4.ClientArea.ResumeLayout(False)
        Me.UltraPanel4.ClientArea.PerformLayout()
        Me.UltraPanel4.ResumeLayout(False)
        CType(Me.Num_EditiorComp, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cmbenter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
