Imports Hyper_V_Suite_Common.mVariables
Imports System.ComponentModel

Namespace App.Scheduling.UI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ScanOptionForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Private components As System.ComponentModel.IContainer
    Public WithEvents cmdEditProfile As System.Windows.Forms.Button
    Public WithEvents cmdNewProfile As System.Windows.Forms.Button
    Public WithEvents cboScanProfiles As System.Windows.Forms.ComboBox
    Public WithEvents optScanOption2 As System.Windows.Forms.RadioButton
    Public WithEvents optScanOption0 As System.Windows.Forms.RadioButton
    Public WithEvents optScanOption1 As System.Windows.Forms.RadioButton
    Public WithEvents txtComputer As System.Windows.Forms.TextBox
    Public WithEvents cmdAdd As System.Windows.Forms.Button
    Public WithEvents lstFavourites As System.Windows.Forms.ListBox
    Public WithEvents cmdBrowse As System.Windows.Forms.Button
    Public WithEvents cmdRemove As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents lblNote As System.Windows.Forms.Label
    Public WithEvents lblCaption As System.Windows.Forms.Label
    Public WithEvents Line1 As System.Windows.Forms.Label
    Public WithEvents Line2 As System.Windows.Forms.Label
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox
    Public ToolTip1 As System.Windows.Forms.ToolTip
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents InfoButton As System.Windows.Forms.Button
    Friend WithEvents ScheduleRadio As System.Windows.Forms.RadioButton
    Friend WithEvents RunNowRadio As System.Windows.Forms.RadioButton
    Friend WithEvents OptionPanel As System.Windows.Forms.Panel
    Public WithEvents ImgToolBar As System.Windows.Forms.ImageList
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
      Me.components = New System.ComponentModel.Container()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ScanOptionForm))
      Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
      Me.cmdEditProfile = New System.Windows.Forms.Button
      Me.cmdNewProfile = New System.Windows.Forms.Button
      Me.Frame1 = New System.Windows.Forms.GroupBox
      Me.OptionPanel = New System.Windows.Forms.Panel
      Me.RunNowRadio = New System.Windows.Forms.RadioButton
      Me.ScheduleRadio = New System.Windows.Forms.RadioButton
      Me.InfoButton = New System.Windows.Forms.Button
      Me.cboScanProfiles = New System.Windows.Forms.ComboBox
      Me.optScanOption2 = New System.Windows.Forms.RadioButton
      Me.optScanOption0 = New System.Windows.Forms.RadioButton
      Me.optScanOption1 = New System.Windows.Forms.RadioButton
      Me.txtComputer = New System.Windows.Forms.TextBox
      Me.cmdAdd = New System.Windows.Forms.Button
      Me.lstFavourites = New System.Windows.Forms.ListBox
      Me.cmdBrowse = New System.Windows.Forms.Button
      Me.cmdRemove = New System.Windows.Forms.Button
      Me.cmdOK = New System.Windows.Forms.Button
      Me.cmdCancel = New System.Windows.Forms.Button
      Me.lblNote = New System.Windows.Forms.Label
      Me.lblCaption = New System.Windows.Forms.Label
      Me.Line1 = New System.Windows.Forms.Label
      Me.Line2 = New System.Windows.Forms.Label
      Me.InfoToolTip = New System.Windows.Forms.ToolTip(Me.components)
      Me.ImgToolBar = New System.Windows.Forms.ImageList(Me.components)
      Me.Frame1.SuspendLayout()
      Me.OptionPanel.SuspendLayout()
      Me.SuspendLayout()
      '
      'cmdEditProfile
      '
      Me.cmdEditProfile.BackColor = System.Drawing.SystemColors.Control
      Me.cmdEditProfile.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdEditProfile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.cmdEditProfile.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdEditProfile.Image = CType(resources.GetObject("cmdEditProfile.Image"), System.Drawing.Image)
      Me.cmdEditProfile.Location = New System.Drawing.Point(327, 229)
      Me.cmdEditProfile.Name = "cmdEditProfile"
      Me.cmdEditProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdEditProfile.Size = New System.Drawing.Size(27, 23)
      Me.cmdEditProfile.TabIndex = 13
      Me.cmdEditProfile.TextAlign = System.Drawing.ContentAlignment.BottomCenter
      Me.ToolTip1.SetToolTip(Me.cmdEditProfile, "Edit Profile")
      Me.cmdEditProfile.UseVisualStyleBackColor = True
      Me.cmdEditProfile.Visible = False
      '
      'cmdNewProfile
      '
      Me.cmdNewProfile.BackColor = System.Drawing.SystemColors.Control
      Me.cmdNewProfile.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdNewProfile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.cmdNewProfile.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdNewProfile.Image = CType(resources.GetObject("cmdNewProfile.Image"), System.Drawing.Image)
      Me.cmdNewProfile.Location = New System.Drawing.Point(297, 229)
      Me.cmdNewProfile.Name = "cmdNewProfile"
      Me.cmdNewProfile.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdNewProfile.Size = New System.Drawing.Size(27, 23)
      Me.cmdNewProfile.TabIndex = 12
      Me.cmdNewProfile.TextAlign = System.Drawing.ContentAlignment.BottomCenter
      Me.ToolTip1.SetToolTip(Me.cmdNewProfile, "New Profile")
      Me.cmdNewProfile.UseVisualStyleBackColor = True
      Me.cmdNewProfile.Visible = False
      '
      'Frame1
      '
      Me.Frame1.BackColor = System.Drawing.SystemColors.Control
      Me.Frame1.Controls.Add(Me.OptionPanel)
      Me.Frame1.Controls.Add(Me.InfoButton)
      Me.Frame1.Controls.Add(Me.cmdEditProfile)
      Me.Frame1.Controls.Add(Me.cmdNewProfile)
      Me.Frame1.Controls.Add(Me.cboScanProfiles)
      Me.Frame1.Controls.Add(Me.optScanOption2)
      Me.Frame1.Controls.Add(Me.optScanOption0)
      Me.Frame1.Controls.Add(Me.optScanOption1)
      Me.Frame1.Controls.Add(Me.txtComputer)
      Me.Frame1.Controls.Add(Me.cmdAdd)
      Me.Frame1.Controls.Add(Me.lstFavourites)
      Me.Frame1.Controls.Add(Me.cmdBrowse)
      Me.Frame1.Controls.Add(Me.cmdRemove)
      Me.Frame1.Controls.Add(Me.cmdOK)
      Me.Frame1.Controls.Add(Me.cmdCancel)
      Me.Frame1.Controls.Add(Me.lblNote)
      Me.Frame1.Controls.Add(Me.lblCaption)
      Me.Frame1.Controls.Add(Me.Line1)
      Me.Frame1.Controls.Add(Me.Line2)
      Me.Frame1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
      Me.Frame1.Location = New System.Drawing.Point(0, -6)
      Me.Frame1.Name = "Frame1"
      Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.Frame1.Size = New System.Drawing.Size(355, 377)
      Me.Frame1.TabIndex = 0
      Me.Frame1.TabStop = False
      '
      'OptionPanel
      '
      Me.OptionPanel.Controls.Add(Me.RunNowRadio)
      Me.OptionPanel.Controls.Add(Me.ScheduleRadio)
      Me.OptionPanel.Location = New System.Drawing.Point(10, 325)
      Me.OptionPanel.Name = "Panel1"
      Me.OptionPanel.Size = New System.Drawing.Size(200, 49)
      Me.OptionPanel.TabIndex = 111
      '
      'RunNowRadio
      '
      Me.RunNowRadio.AutoSize = True
      Me.RunNowRadio.Checked = True
      Me.RunNowRadio.Location = New System.Drawing.Point(3, 6)
      Me.RunNowRadio.Name = "rdoRunNow"
      Me.RunNowRadio.Size = New System.Drawing.Size(121, 18)
      Me.RunNowRadio.TabIndex = 109
      Me.RunNowRadio.TabStop = True
      Me.RunNowRadio.Text = "&Run this report now"
      Me.RunNowRadio.UseVisualStyleBackColor = True
      '
      'ScheduleRadio
      '
      Me.ScheduleRadio.AutoSize = True
      Me.ScheduleRadio.Location = New System.Drawing.Point(3, 30)
      Me.ScheduleRadio.Name = "rdoSchedule"
      Me.ScheduleRadio.Size = New System.Drawing.Size(122, 18)
      Me.ScheduleRadio.TabIndex = 110
      Me.ScheduleRadio.Text = "&Schedule this report"
      Me.ScheduleRadio.UseVisualStyleBackColor = True
      '
      'InfoButton
      '
      Me.InfoButton.BackColor = System.Drawing.Color.Transparent
      Me.InfoButton.Image = CType(resources.GetObject("cmdInfo.Image"), System.Drawing.Image)
      Me.InfoButton.ImageAlign = System.Drawing.ContentAlignment.BottomCenter
      Me.InfoButton.Location = New System.Drawing.Point(284, 292)
      Me.InfoButton.Name = "cmdInfo"
      Me.InfoButton.Size = New System.Drawing.Size(27, 23)
      Me.InfoButton.TabIndex = 107
      Me.InfoButton.UseVisualStyleBackColor = False
      '
      'cboScanProfiles
      '
      Me.cboScanProfiles.BackColor = System.Drawing.SystemColors.Window
      Me.cboScanProfiles.Cursor = System.Windows.Forms.Cursors.Default
      Me.cboScanProfiles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
      Me.cboScanProfiles.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.cboScanProfiles.ForeColor = System.Drawing.SystemColors.WindowText
      Me.cboScanProfiles.Location = New System.Drawing.Point(122, 292)
      Me.cboScanProfiles.Name = "cboScanProfiles"
      Me.cboScanProfiles.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cboScanProfiles.Size = New System.Drawing.Size(155, 21)
      Me.cboScanProfiles.TabIndex = 11
      '
      'optScanOption2
      '
      Me.optScanOption2.AutoSize = True
      Me.optScanOption2.BackColor = System.Drawing.SystemColors.Control
      Me.optScanOption2.Cursor = System.Windows.Forms.Cursors.Default
      Me.optScanOption2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.optScanOption2.ForeColor = System.Drawing.SystemColors.ControlText
      Me.optScanOption2.Location = New System.Drawing.Point(4, 295)
      Me.optScanOption2.Name = "optScanOption2"
      Me.optScanOption2.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.optScanOption2.Size = New System.Drawing.Size(117, 17)
      Me.optScanOption2.TabIndex = 10
      Me.optScanOption2.TabStop = True
      Me.optScanOption2.Text = "Select Scan &Profile:"
      Me.optScanOption2.UseVisualStyleBackColor = False
      '
      'optScanOption0
      '
      Me.optScanOption0.AutoSize = True
      Me.optScanOption0.BackColor = System.Drawing.SystemColors.Control
      Me.optScanOption0.Cursor = System.Windows.Forms.Cursors.Default
      Me.optScanOption0.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.optScanOption0.ForeColor = System.Drawing.SystemColors.ControlText
      Me.optScanOption0.Location = New System.Drawing.Point(4, 18)
      Me.optScanOption0.Name = "optScanOption0"
      Me.optScanOption0.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.optScanOption0.Size = New System.Drawing.Size(117, 17)
      Me.optScanOption0.TabIndex = 1
      Me.optScanOption0.TabStop = True
      Me.optScanOption0.Text = "Scan &Entire Domain"
      Me.optScanOption0.UseVisualStyleBackColor = False
      '
      'optScanOption1
      '
      Me.optScanOption1.AutoSize = True
      Me.optScanOption1.BackColor = System.Drawing.SystemColors.Control
      Me.optScanOption1.Cursor = System.Windows.Forms.Cursors.Default
      Me.optScanOption1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.optScanOption1.ForeColor = System.Drawing.SystemColors.ControlText
      Me.optScanOption1.Location = New System.Drawing.Point(4, 76)
      Me.optScanOption1.Name = "optScanOption1"
      Me.optScanOption1.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.optScanOption1.Size = New System.Drawing.Size(189, 17)
      Me.optScanOption1.TabIndex = 3
      Me.optScanOption1.TabStop = True
      Me.optScanOption1.Text = "Scan &Selected Server(s) in Domain"
      Me.optScanOption1.UseVisualStyleBackColor = False
      '
      'txtComputer
      '
      Me.txtComputer.AcceptsReturn = True
      Me.txtComputer.BackColor = System.Drawing.SystemColors.Window
      Me.txtComputer.Cursor = System.Windows.Forms.Cursors.IBeam
      Me.txtComputer.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.txtComputer.ForeColor = System.Drawing.SystemColors.WindowText
      Me.txtComputer.Location = New System.Drawing.Point(22, 110)
      Me.txtComputer.MaxLength = 0
      Me.txtComputer.Name = "txtComputer"
      Me.txtComputer.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.txtComputer.Size = New System.Drawing.Size(188, 21)
      Me.txtComputer.TabIndex = 5
      '
      'cmdAdd
      '
      Me.cmdAdd.BackColor = System.Drawing.SystemColors.Control
      Me.cmdAdd.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdAdd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.cmdAdd.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdAdd.Location = New System.Drawing.Point(214, 110)
      Me.cmdAdd.Name = "cmdAdd"
      Me.cmdAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdAdd.Size = New System.Drawing.Size(63, 21)
      Me.cmdAdd.TabIndex = 6
      Me.cmdAdd.Text = "A&dd"
      Me.cmdAdd.UseVisualStyleBackColor = True
      '
      'lstFavourites
      '
      Me.lstFavourites.BackColor = System.Drawing.SystemColors.Window
      Me.lstFavourites.Cursor = System.Windows.Forms.Cursors.Default
      Me.lstFavourites.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lstFavourites.ForeColor = System.Drawing.SystemColors.WindowText
      Me.lstFavourites.IntegralHeight = False
      Me.lstFavourites.Location = New System.Drawing.Point(22, 136)
      Me.lstFavourites.Name = "lstFavourites"
      Me.lstFavourites.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.lstFavourites.Size = New System.Drawing.Size(257, 150)
      Me.lstFavourites.Sorted = True
      Me.lstFavourites.TabIndex = 7
      '
      'cmdBrowse
      '
      Me.cmdBrowse.BackColor = System.Drawing.SystemColors.Control
      Me.cmdBrowse.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdBrowse.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.cmdBrowse.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdBrowse.Location = New System.Drawing.Point(284, 136)
      Me.cmdBrowse.Name = "cmdBrowse"
      Me.cmdBrowse.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdBrowse.Size = New System.Drawing.Size(63, 21)
      Me.cmdBrowse.TabIndex = 8
      Me.cmdBrowse.Text = "Add &From"
      Me.cmdBrowse.UseVisualStyleBackColor = True
      '
      'cmdRemove
      '
      Me.cmdRemove.BackColor = System.Drawing.SystemColors.Control
      Me.cmdRemove.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdRemove.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.cmdRemove.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdRemove.Location = New System.Drawing.Point(284, 162)
      Me.cmdRemove.Name = "cmdRemove"
      Me.cmdRemove.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdRemove.Size = New System.Drawing.Size(63, 21)
      Me.cmdRemove.TabIndex = 9
      Me.cmdRemove.Text = "&Remove"
      Me.cmdRemove.UseVisualStyleBackColor = True
      '
      'cmdOK
      '
      Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
      Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdOK.Location = New System.Drawing.Point(216, 331)
      Me.cmdOK.Name = "cmdOK"
      Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdOK.Size = New System.Drawing.Size(63, 23)
      Me.cmdOK.TabIndex = 14
      Me.cmdOK.Text = "&OK"
      Me.cmdOK.UseVisualStyleBackColor = True
      '
      'cmdCancel
      '
      Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
      Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
      Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
      Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
      Me.cmdCancel.Location = New System.Drawing.Point(285, 331)
      Me.cmdCancel.Name = "cmdCancel"
      Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.cmdCancel.Size = New System.Drawing.Size(63, 23)
      Me.cmdCancel.TabIndex = 15
      Me.cmdCancel.Text = "&Cancel"
      Me.cmdCancel.UseVisualStyleBackColor = True
      '
      'lblNote
      '
      Me.lblNote.BackColor = System.Drawing.SystemColors.Control
      Me.lblNote.Cursor = System.Windows.Forms.Cursors.Default
      Me.lblNote.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblNote.ForeColor = System.Drawing.SystemColors.ControlText
      Me.lblNote.Location = New System.Drawing.Point(22, 36)
      Me.lblNote.Name = "lblNote"
      Me.lblNote.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.lblNote.Size = New System.Drawing.Size(314, 37)
      Me.lblNote.TabIndex = 2
      Me.lblNote.Text = "Selecting this option may take significant amount of time to complete depending o" & _
          "n the size of the domain."
      '
      'lblCaption
      '
      Me.lblCaption.AutoSize = True
      Me.lblCaption.BackColor = System.Drawing.SystemColors.Control
      Me.lblCaption.Cursor = System.Windows.Forms.Cursors.Default
      Me.lblCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblCaption.ForeColor = System.Drawing.SystemColors.ControlText
      Me.lblCaption.Location = New System.Drawing.Point(22, 94)
      Me.lblCaption.Name = "lblCaption"
      Me.lblCaption.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.lblCaption.Size = New System.Drawing.Size(113, 13)
      Me.lblCaption.TabIndex = 4
      Me.lblCaption.Text = "Enter Computer &Name"
      '
      'Line1
      '
      Me.Line1.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
      Me.Line1.Location = New System.Drawing.Point(2, 324)
      Me.Line1.Name = "Line1"
      Me.Line1.Size = New System.Drawing.Size(349, 1)
      Me.Line1.TabIndex = 16
      '
      'Line2
      '
      Me.Line2.BackColor = System.Drawing.Color.White
      Me.Line2.Location = New System.Drawing.Point(2, 326)
      Me.Line2.Name = "Line2"
      Me.Line2.Size = New System.Drawing.Size(349, 1)
      Me.Line2.TabIndex = 17
      '
      'ImgToolBar
      '
      Me.ImgToolBar.ImageStream = CType(resources.GetObject("ImgToolBar.ImageStream"), System.Windows.Forms.ImageListStreamer)
      Me.ImgToolBar.TransparentColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
      Me.ImgToolBar.Images.SetKeyName(0, "domains")
      Me.ImgToolBar.Images.SetKeyName(1, "compare")
      Me.ImgToolBar.Images.SetKeyName(2, "registry")
      Me.ImgToolBar.Images.SetKeyName(3, "users11")
      Me.ImgToolBar.Images.SetKeyName(4, "powerexport1")
      Me.ImgToolBar.Images.SetKeyName(5, "policies")
      Me.ImgToolBar.Images.SetKeyName(6, "events")
      Me.ImgToolBar.Images.SetKeyName(7, "services")
      Me.ImgToolBar.Images.SetKeyName(8, "resources")
      Me.ImgToolBar.Images.SetKeyName(9, "tools")
      Me.ImgToolBar.Images.SetKeyName(10, "print")
      Me.ImgToolBar.Images.SetKeyName(11, "preview")
      Me.ImgToolBar.Images.SetKeyName(12, "help")
      Me.ImgToolBar.Images.SetKeyName(13, "applications")
      Me.ImgToolBar.Images.SetKeyName(14, "unchecked")
      Me.ImgToolBar.Images.SetKeyName(15, "checked")
      Me.ImgToolBar.Images.SetKeyName(16, "builtin_old")
      Me.ImgToolBar.Images.SetKeyName(17, "newreports")
      Me.ImgToolBar.Images.SetKeyName(18, "powerexport")
      Me.ImgToolBar.Images.SetKeyName(19, "ScanProfileManager")
      Me.ImgToolBar.Images.SetKeyName(20, "ScanProfileManager 1")
      Me.ImgToolBar.Images.SetKeyName(21, "builtin")
      Me.ImgToolBar.Images.SetKeyName(22, "ARKHIVE1")
      Me.ImgToolBar.Images.SetKeyName(23, "ARKHIVE11")
      Me.ImgToolBar.Images.SetKeyName(24, "ARKHIVE2")
      Me.ImgToolBar.Images.SetKeyName(25, "ARKHIVEold1")
      Me.ImgToolBar.Images.SetKeyName(26, "ARKHIVEt")
      Me.ImgToolBar.Images.SetKeyName(27, "UserProfileManager")
      Me.ImgToolBar.Images.SetKeyName(28, "ARKHIVE")
      Me.ImgToolBar.Images.SetKeyName(29, "Power Search1")
      Me.ImgToolBar.Images.SetKeyName(30, "Power Search2")
      Me.ImgToolBar.Images.SetKeyName(31, "Power Search3")
      Me.ImgToolBar.Images.SetKeyName(32, "Power Search")
      Me.ImgToolBar.Images.SetKeyName(33, "users")
      Me.ImgToolBar.Images.SetKeyName(34, "ExplorerReporter")
      Me.ImgToolBar.Images.SetKeyName(35, "DAC Reports")
      '
      'ScanOptionForm
      '
      Me.AcceptButton = Me.cmdOK
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.BackColor = System.Drawing.SystemColors.Control
      Me.CancelButton = Me.cmdCancel
      Me.ClientSize = New System.Drawing.Size(356, 372)
      Me.Controls.Add(Me.Frame1)
      Me.Cursor = System.Windows.Forms.Cursors.Default
      Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
      Me.KeyPreview = True
      Me.Location = New System.Drawing.Point(3, 22)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "frmSelectHosts"
      Me.RightToLeft = System.Windows.Forms.RightToLeft.No
      Me.ShowInTaskbar = False
      Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
      Me.Text = "Scan Option"
      Me.Frame1.ResumeLayout(False)
      Me.Frame1.PerformLayout()
      Me.OptionPanel.ResumeLayout(False)
      Me.OptionPanel.PerformLayout()
      Me.ResumeLayout(False)

    End Sub
    Friend WithEvents InfoToolTip As System.Windows.Forms.ToolTip
End Class
End Namespace
