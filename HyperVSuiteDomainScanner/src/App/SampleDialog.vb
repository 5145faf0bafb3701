' Shows a small fixed-size dialog with a sample picture for one kind of scan profile. A caller
' stores the profile type with SetInfo before the form loads. Form_Load then builds the controls
' through InitializeControlArray, hides every picture and the message label, and shows at most one
' of them according to that type while setting the title. Pressing Escape closes the dialog.
Namespace App
    Partial Friend Class SampleDialog

        ' == Constructor ==

        Public Sub New()
            MyBase.New()

        End Sub

        ' == Public Methods =

        Public Sub SetInfo(ByVal profileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum)

            ' Form_Load reads this field only once, so it must be set before the dialog is shown.
            ' If SetInfo is never called, the field keeps the enum's default value.
            msProfileType = profileType

        End Sub

        ' == Private Methods ==

        Private Sub MyBase_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
            ' Only the key code is compared below, so Escape closes the dialog whatever modifier
            ' keys are held.
            Dim KeyCode As Short = CShort(eventArgs.KeyCode)
            ' Integer division by &H10000 moves the modifier bits down. For example, Keys.Shift
            ' (&H10000) becomes 1, Keys.Control (&H20000) becomes 2 and Keys.Alt (&H40000) becomes
            ' 4.
            Dim Shift As Short = CShort(eventArgs.KeyData \ &H10000)

            Select Case KeyCode

                ' Cancel..
                Case System.Windows.Forms.Keys.Escape
                    Me.Close()

                Case Else

            End Select
        End Sub

        Private Sub Form_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

            Me.Text = _
                "Sample"

            ' The picture and label fields are created here, so this call must come before any of
            ' their properties are touched below.
            InitializeControlArray()

            ' Everything starts hidden so that each branch below only has to reveal one element.
            ' The domain-list picture is left hidden in every branch.
            Me.ImgDomainList.Visible = _
                False
            Me.imgComputerList.Visible = _
                False
            Me.imgIPAddressList.Visible = _
                False
            Me.lblText.Visible = _
                False

            ' An unknown type skips the Select. The dialog then keeps the title "Sample" and shows
            ' nothing.
            If msProfileType <> HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeUnknown Then
                Select Case msProfileType
                    Case HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList
                        Me.Text = _
                            "Sample - Computer List"
                        Me.imgComputerList.Visible = _
                            True

                    Case HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList

                        ' The title comes from the constant, while the computer-list branch uses a
                        ' literal with the same wording.
                        Me.Text = _
                            csIPAddressList
                        Me.imgIPAddressList.Visible = _
                            True

                    ' Both profile types fall through to the same label, which reads "No Sample
                    ' Available."
                    Case HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeSelectedComputerList, _
                            HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeGenericOSFilterWithoutDomains
                        ' No sample is available for these profile types.
                        Me.lblText.Visible = _
                            True

                    ' Every other profile type also gets the label, so an unexpected value still
                    ' produces visible text.
                    Case Else
                        ' Display a generic error message.
                        Me.lblText.Visible = _
                            True
                End Select

            End If
        End Sub

        Private Sub InitializeControlArray()
            ' The container owns the tooltip created below, so disposing the form also disposes
            ' the tooltip.
            Me.components = New System.ComponentModel.Container
            ' Tying the resource manager to SampleDialog lets the embedded images be loaded by
            ' name, such as "imgDomainList.Image".
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SampleDialog))
            Me.ImgDomainList = New System.Windows.Forms.PictureBox
            Me.lblText = New System.Windows.Forms.Label
            Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
            Me.imgIPAddressList = New System.Windows.Forms.PictureBox
            Me.imgComputerList = New System.Windows.Forms.PictureBox
            ' BeginInit and EndInit bracket the picture-box setup, and SuspendLayout defers layout
            ' until every property is set.
            CType(Me.ImgDomainList, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.imgIPAddressList, System.ComponentModel.ISupportInitialize).BeginInit()
            CType(Me.imgComputerList, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'imgDomainList
            '
            Me.ImgDomainList.BackColor = System.Drawing.Color.White
            Me.ImgDomainList.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
            ' Docking to the top of a 268-wide client makes this picture span the full width.
            Me.ImgDomainList.Dock = System.Windows.Forms.DockStyle.Top
            Me.ImgDomainList.Image = CType(resources.GetObject("imgDomainList.Image"), System.Drawing.Image)
            Me.ImgDomainList.InitialImage = Nothing
            Me.ImgDomainList.Location = New System.Drawing.Point(0, 0)
            Me.ImgDomainList.Name = "imgDomainList"
            Me.ImgDomainList.Size = New System.Drawing.Size(268, 72)
            Me.ImgDomainList.TabIndex = 7
            Me.ImgDomainList.TabStop = False
            '
            'lblText
            '
            Me.lblText.BackColor = System.Drawing.SystemColors.Control
            Me.lblText.Cursor = System.Windows.Forms.Cursors.Default
            Me.lblText.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblText.ForeColor = System.Drawing.SystemColors.ControlText
            ' At y=26 with a height of 19, the label sits roughly in the middle of the
            ' 72-pixel-high client area.
            Me.lblText.Location = New System.Drawing.Point(0, 26)
            Me.lblText.Name = "lblText"
            Me.lblText.RightToLeft = System.Windows.Forms.RightToLeft.No
            Me.lblText.Size = New System.Drawing.Size(265, 19)
            Me.lblText.TabIndex = 4
            Me.lblText.Text = "No Sample Available."
            '
            'imgIPAddressList
            '
            Me.imgIPAddressList.Cursor = System.Windows.Forms.Cursors.Default
            Me.imgIPAddressList.Image = CType(resources.GetObject("imgIPAddressList.Image"), System.Drawing.Image)
            ' All three pictures share the origin (0,0) and overlap, so only their visibility
            ' decides which one appears.
            Me.imgIPAddressList.Location = New System.Drawing.Point(0, 0)
            Me.imgIPAddressList.Name = "imgIPAddressList"
            Me.imgIPAddressList.Size = New System.Drawing.Size(265, 71)
            Me.imgIPAddressList.TabIndex = 5
            Me.imgIPAddressList.TabStop = False
            '
            'imgComputerList
            '
            Me.imgComputerList.Cursor = System.Windows.Forms.Cursors.Default
            Me.imgComputerList.Image = CType(resources.GetObject("imgComputerList.Image"), System.Drawing.Image)
            Me.imgComputerList.Location = New System.Drawing.Point(0, 0)
            Me.imgComputerList.Name = "imgComputerList"
            Me.imgComputerList.Size = New System.Drawing.Size(265, 71)
            Me.imgComputerList.TabIndex = 6
            Me.imgComputerList.TabStop = False
            '
            'frmSampleScreen
            '
            Me.ClientSize = New System.Drawing.Size(268, 72)
            ' Controls added earlier sit higher in the z-order, so the domain-list picture would
            ' cover the others if it were visible.
            Me.Controls.Add(Me.ImgDomainList)
            Me.Controls.Add(Me.lblText)
            Me.Controls.Add(Me.imgIPAddressList)
            Me.Controls.Add(Me.imgComputerList)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "frmSampleScreen"
            Me.ShowInTaskbar = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
            ' Form_Load overwrites this title again after this method returns.
            Me.Text = "Sample"
            CType(Me.ImgDomainList, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.imgIPAddressList, System.ComponentModel.ISupportInitialize).EndInit()
            CType(Me.imgComputerList, System.ComponentModel.ISupportInitialize).EndInit()
            ' Passing False resumes layout without forcing an immediate layout pass.
            Me.ResumeLayout(False)

        End Sub

#Region "Members..."

        ' == Constants ==

        Private Const csComputerList As String = _
           "Sample - Computer List"

        ''' <summary>
        ''' Form_Load uses this constant as the title for imported IP address lists.
        ''' </summary>
        Private Const csIPAddressList As String = _
            "Sample - IP Address List"

        ' == Local Members ==

        Private msProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum

#End Region

    End Class
End Namespace
