Namespace HyperVSuiteDomainScanner
Public Class frmSample
    Private Const COMPUTER_LIST_CSV As String = "Sample - Computer List"
    Private Const IP_ADDRESS_LIST_CSV As String = "Sample - IP Address List"
    Private miProfileType As ScanProfile.ScanProfileTypeEnum

    ''' <summary>
    ''' Call this before the form loads, because the Load handler reads the value.
    ''' </summary>
    Public Sub SetInfo(ByVal profileType As ScanProfile.ScanProfileTypeEnum)
        miProfileType = profileType
    End Sub

    Private Sub frmSample_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000
        If KeyCode = System.Windows.Forms.Keys.Escape Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Hides the domain picture, both import pictures and the message, then shows the matching
    ''' picture, or the message for any other known type. An unknown type keeps the title "Sample"
    ''' and shows none of them.
    ''' </summary>
    Private Sub frmSample_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Me.Text = "Sample"
        Me._imgDomainList.Visible = False
        Me.imgComputerList.Visible = False
        Me.imgIPAddressList.Visible = False
        Me.lblText.Visible = False

        If miProfileType <> ScanProfile.ScanProfileTypeEnum.spTypeUnknown Then
            Select Case miProfileType
                Case ScanProfile.ScanProfileTypeEnum.spTypeImportedComputerList
                    Me.Text = COMPUTER_LIST_CSV
                    Me.imgComputerList.Visible = True
                Case ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList
                    Me.Text = IP_ADDRESS_LIST_CSV
                    Me.imgIPAddressList.Visible = True
                Case Else
                    Me.lblText.Visible = True
            End Select
        End If
    End Sub
End Class
End Namespace
