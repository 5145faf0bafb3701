' Shows a sample dialog whose title and single visible picture depend on a scan profile type. A
' caller passes the type through SetInfo before the form loads. The Load handler then reads it to
' show the computer-list image, the IP-address-list image, or the text label. Escape closes the
' dialog.
Imports HyperVSuiteDomainScanner

Namespace App

Friend Class SampleDialog2
    Private Const C_Computer_List As String = "Sample - Computer List"
    Private Const C_IP_Address_List As String = "Sample - IP Address List"
    ''' <summary>
    ''' This is set only by SetInfo and read once in the Load handler, so changing it after the form
    ''' has loaded does not change what is displayed.
    ''' </summary>
    Dim vScanProfileType As ScanProfile.ScanProfileTypeEnum

    Public Sub SetInfo(ByVal profileType As ScanProfile.ScanProfileTypeEnum)
        vScanProfileType = profileType
    End Sub

    Private Sub frmIPQuickDisplay_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        ' KeyData holds the modifier flags above the low 16 bits, and integer division by &H10000
        ' shifts them down; for example, Shift+Escape is &H1001B, which gives 1.
        Dim Shift As Short = eventArgs.KeyData \ &H10000

        If KeyCode = System.Windows.Forms.Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub frmPingSampleScreen_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Me.Text = "Sample"

        ' All four controls share position (0,0), so hide them all and then show at most one.
        ImgDomainList.Visible = False
        imgComputerList.Visible = False
        imgIPAddressList.Visible = False
        lblText.Visible = False

        ' An unknown type leaves every control hidden and the title as "Sample"; any other type
        ' not matched below shows the text label.
        If vScanProfileType <> ScanProfile.ScanProfileTypeEnum.spTypeUnknown Then
            Select Case vScanProfileType
                Case ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList
                    Me.Text = C_Computer_List
                    imgComputerList.Visible = True
                Case ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList
                    Me.Text = C_IP_Address_List
                    imgIPAddressList.Visible = True
                Case Else
                    lblText.Visible = True
            End Select
        End If
    End Sub
End Class
End Namespace
