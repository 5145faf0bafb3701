Namespace App
''' <summary>
''' Lists the entries of an import (ImportResults) with the error found for each, so the user can
''' see which lines of the file were rejected. Call SetInfo before ShowDialog.
''' </summary>
Friend Class ImportDialog

    Private m_sProfileName As String
    Private m_lProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum
    Private m_cImportResults As ImportResults

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Sub SetInfo(ByVal sAppPath As String, ByVal sLogFile As String, ByVal sProfileName As String, _
                       ByVal lProfileType As HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum, _
                       ByVal lImportSource As ScanConstants.ImportDataSource, ByVal sImportFile As String, _
                       ByVal oScanProfile As HyperVSuiteDomainScanner.ScanProfile, ByVal cImportResults As ImportResults)
        m_sProfileName = sProfileName
        m_lProfileType = lProfileType
        m_cImportResults = cImportResults
    End Sub

    Private Sub ImportDialog_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim iHandle As Short
        Dim hostInfo As HostInfoItem
        ' The window keeps its designer title when no profile name was passed.
        If Not mGlob.ISEmpty(m_sProfileName) Then
            Me.Text = "Imported Entries - " & m_sProfileName
        End If
        ' The IP Address column keeps its designer width only for imported IP address list
        ' profiles; any other type sets it to 0, which hides it.
        colIPAddress.Width = IIf(m_lProfileType = HyperVSuiteDomainScanner.ScanProfile.ScanProfileTypeEnum.spTypeImportedIPAddressList, colIPAddress.Width, 0)
        ' With no results object the list stays empty and only this message is shown.
        If m_cImportResults Is Nothing Then
            lblSummary.Text = "No entries have been imported."
            Exit Sub
        End If
        ' For example, 10 entries of which 3 have a non-zero ErrorNumber read "10 entries
        ' imported, 3 with errors."
        lblSummary.Text = m_cImportResults.TotalItemsCount & " entries imported, " & m_cImportResults.ErrorItemsCount & " with errors."
        If m_cImportResults.OpenHostInfoEnum(iHandle) Then
            ' The first item is fetched before the loop. With three entries the handle goes 1, 2,
            ' 3, and the fourth call returns Nothing and sets the invalid handle that ends the
            ' loop; an empty list adds no rows.
            hostInfo = m_cImportResults.GetNextHostInfoItem(iHandle)
            While iHandle <> INVALID_HOSTINFO_HANDLE_VALUE
                With lvwEntries.Items.Add(UCase(hostInfo.DomainName))
                    .SubItems.Add(UCase(hostInfo.HostName))
                    .SubItems.Add(hostInfo.IPAddress)
                    .SubItems.Add(IIf(hostInfo.ErrorNumber = 0, "OK", hostInfo.ErrorDescription))
                    ' Rows with any non-zero error number are drawn in red so rejected lines stand
                    ' out.
                    If hostInfo.ErrorNumber <> 0 Then .ForeColor = System.Drawing.Color.Red
                End With
                hostInfo = m_cImportResults.GetNextHostInfoItem(iHandle)
            End While
        End If
    End Sub

End Class
End Namespace
