' Shows product, version, folder and license details, and lets the user view the license
' agreement, activate, purchase or upgrade, and move the application data folder. The full
' constructor stores the evaluation object, callbacks and paths, then calls LoadDetails, whose
' Finally block always runs LoadLicenseDetails, so license text is filled even if the banner part
' fails. LoadLicenseDetails reads license values into the private fields and picks a message
' layout by license type; it runs again after a successful activation. A folder change is reported
' to the stored callback with the old and new paths, and the old path is then replaced.
Imports System.IO
Imports Activation

Namespace ZalvaVik.Dialogs
Public Class AboutDialog
    Inherits System.Windows.Forms.Form

#Region "   Private Variables   "

    ''' <summary>
    ''' These fields are passed to GetORPutLicenseInfo in LoadLicenseDetails and read when the
    ''' license text is built; the empty defaults are what the text shows for any value left unset.
    ''' </summary>
    Private m_ProgramName As String = ""
    Private m_LongBrandNam As String = ""
    Private m_LicenseType As String = ""
    Private m_LicenseTypeName As String = ""
    Private m_LicensedTo2 As String = ""
    Private m_LicensedTo As String = ""
    ''' <summary>
    ''' Shown as the length of the evaluation period in the day-counter messages, and also passed to
    ''' GetProductCommonInfo.
    ''' </summary>
    Private m_NdaysNotRegistered As Short
    Private m_ValidUntil As String = ""
    Private m_ValidFrom As String = ""
    Private m_ValidUntilCaption As String = ""
    Private m_ValidFromCaption As String = ""
    Private m_LicenseKey As String = ""
    Private m_RegistrationKey As String = ""
    Private m_ActivationKey As String = ""
    Private m_UpGradeUrl As String = ""
    Private m_ShortProdName As String = ""
    Private m_NumberOfUsers As String = ""
    Private m_ProductFiles As String = ""
    Private m_AppDataFiles As String = ""

    ''' <summary>
    ''' Used for the app path, the expiry check, the current day number and the activation-complete
    ''' notice, so it must be set before LoadDetails runs.
    ''' </summary>
    Private m_objLicense As Fennodex_LicEvaluation
    Private m_AppDataChangeHandler As Fennodex_LicEvaluation.AppDataFolderChangeCallback
    ''' <summary>
    ''' Starts as the user data path given to the constructor and is shown in ProgramDataBox; after
    ''' each folder change it becomes the new path, so the next callback gets the right old path.
    ''' </summary>
    Private m_OldUserDataLocation As String = ""
    Private m_showAppDataFolderChangeTooltip As Boolean = False
    Private m_AppDataFolderName As String = ""

#End Region
    ''' <summary>
    ''' Builds the controls only; the full constructor chains here before touching any of them.
    ''' </summary>
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Sub New(ByVal objEval As Fennodex_LicEvaluation _
        , ByVal loadAtStartup As Boolean _
        , ByVal productLogo As Object _
        , ByVal programFilesPath As String _
        , ByVal appDataPath As String _
        , ByVal userDataPath As String _
        , ByVal appDataFolderName As String _
        , ByVal showAppDataFolderChangeTooltip As Boolean _
        , ByVal handler As Fennodex_LicEvaluation.AppDataFolderChangeCallback _
        , ByVal licenseActivationHandler As Fennodex_LicEvaluation.LicenseActivatedCallback)


        ' Controls must exist before the logo, labels and button are set below.
        Me.New()

        m_AppDataChangeHandler = handler
        ' The activation callback is kept in a shared LicenseManager field, not on this form.
        LicenseManager.gobjLicenseActivationHandler = licenseActivationHandler

        m_OldUserDataLocation = userDataPath
        m_showAppDataFolderChangeTooltip = showAppDataFolderChangeTooltip
        m_AppDataFolderName = appDataFolderName


        m_objLicense = objEval
        m_ProductFiles = programFilesPath
        m_AppDataFiles = appDataPath

        ' The app data path goes to the evaluation object before LoadDetails, whose license reads
        ' go through that object.
        m_objLicense.SetAppPath(appDataPath)


        ' A failing image assignment, such as an object that is not an Image, is ignored so the
        ' dialog still opens.
        Try
            Me.LogoPictureBox.Image = productLogo
        Catch ex As Exception

        End Try
        LoadDetails()
        ' At startup with an unexpired evaluation the close button becomes a bold Start button; an
        ' expired one keeps its usual caption.
        If loadAtStartup = True AndAlso m_objLicense.IsEvalPeriodExpired = False Then
            CloseButton.Text = "&Start"
            CloseButton.Font = New Font(Me.Font, FontStyle.Bold)
        End If
    End Sub
    ''' <summary>
    ''' Public so the dialog can be refreshed; title, banner and folder boxes are set first, and
    ''' LoadLicenseDetails runs in Finally even when that part throws.
    ''' </summary>
    Public Sub LoadDetails()
        Try
            Dim ProductDispName As String = ""
            Dim LongBrandName As String = ""
            Dim ShortBrandName As String = ""
            ' Only ProductDispName is read afterwards; the brand names returned here stay in
            ' locals.
            LicenseManager.GetProductCommonInfo(LicenseManager.gstrProductShortName, "", "", _
                                 "", "", 0, ProductDispName, _
                                 LongBrandName, ShortBrandName)

            Me.Text = "About " & ProductDispName

            Me.BannerLabel.Text = LicenseManager.gstrProductLongName _
               & m_LongBrandNam & vbNewLine & "Version: " & LicenseManager.gstrProductVersion


            Me.CopyRightLabel.Text = LicenseManager.gstrCopyright & vbNewLine & _
                "Email: support@vendor.example   Web: www.vendor.example"
            Me.ProgramFilesBox.Text = m_ProductFiles
            ' Shows the user data path, not appDataPath; ChangeAppDataButton_Click compares the
            ' new folder against this text.
            Me.ProgramDataBox.Text = m_OldUserDataLocation
        Catch ex As Exception

        Finally
            LoadLicenseDetails()
        End Try

    End Sub
    Private Sub LoadLicenseDetails()
        ' Plain and bold fonts derive from the agreement button's font, so the license text
        ' matches the buttons.
        Dim FontName As Font = LicenseAgreementButton.Font
        Dim FontNameBold As New Font(FontName, FontStyle.Bold)

        Dim ShortBrandName As String
        Dim LongBrandName As String
        Dim MoreInfo As String
        Try
            ' Refreshes the license state from the config file before the GET below reads it; the
            ' same order holds when this runs again after activation.
            m_objLicense.UpdateLicenseInfo(3, "USE_CONFIG_FILE", LicenseManager.gstrConfigFileName, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion, _
                "", "", "", "", 0, "")

            Call LicenseManager.GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", LicenseManager.gstrConfigFileName, _
                LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion, "", "", m_ProgramName, _
                m_LicenseKey, m_RegistrationKey, m_ActivationKey, m_LicenseType, m_LicenseTypeName, m_LicensedTo2 _
                , m_NdaysNotRegistered, "", m_LicensedTo _
                , "", "", "", m_ValidUntil, "" _
                , m_ValidFrom, m_ValidUntilCaption, m_ValidFromCaption _
                , m_UpGradeUrl, m_ShortProdName, m_NumberOfUsers)

            ' Cleared so repeated calls do not append to old text; every later write uses
            ' SelectedText, which inserts at the caret and leaves it after the insert, so each
            ' piece appends with the colour and font set just before it.
            LicenseInfoBox.Text = ""

            LongBrandName = ""
            ShortBrandName = ""

            LicenseManager.GetProductCommonInfo(LicenseManager.gstrProductShortName, LicenseManager.gstrProductLongName, "", _
                                 m_ShortProdName, m_UpGradeUrl, m_NdaysNotRegistered, "", _
                                LongBrandName, ShortBrandName)

            ' Order matters: a missing type comes first, then expiry, which overrides any type,
            ' then the paid types, then Evaluation Copy; any other type string leaves the box
            ' empty and the upgrade button unchanged.
            If m_LicenseType Is Nothing OrElse m_LicenseType.Trim = "" Then
                Me.LicenseInfoBox.SelectionColor = System.Drawing.SystemColors.ControlText
                Me.LicenseInfoBox.SelectedText = "Unable to retrieve license information from the license files." & vbNewLine + vbNewLine
                Me.LicenseInfoBox.SelectedText = "Please uninstall and reinstall the application or contact technical support at support@vendor.example with the product name and version for more information."

            ElseIf m_objLicense.IsEvalPeriodExpired Then
                Me.LicenseInfoBox.Text = ""
                ' A type name X gives "Your X has expired." in bold red, followed by plain
                ' instructions.
                MoreInfo = "Your " & m_LicenseTypeName & " has expired."
                Me.LicenseInfoBox.SelectionFont = FontNameBold
                Me.LicenseInfoBox.SelectionColor = System.Drawing.Color.Red
                Me.LicenseInfoBox.SelectedText = MoreInfo
                MoreInfo = vbNewLine & vbNewLine & _
                    "Please purchase the product to continue using the software by clicking the 'Purchase' button." & vbNewLine & vbNewLine

                MoreInfo = MoreInfo & "Click 'Activate' button to activate the product if you have the valid license."
                Me.LicenseInfoBox.SelectionFont = FontName
                Me.LicenseInfoBox.SelectionColor = System.Drawing.SystemColors.ControlText
                Me.LicenseInfoBox.SelectedText = MoreInfo

                Me.UpgradeButton.Text = "&Purchase..."
                Me.UpgradeButton.Tag = "http://www.vendor.example"

            ElseIf m_LicenseType = "Multi License" Or m_LicenseType = "Single License" Or m_LicenseType = "NFR License" Or m_LicenseType = "Consulting License" Then
                ' NFR licenses show the same day counter as evaluations; a day of 12 and a period
                ' of 30 read "You are on day 12 of your 30 day evaluation period." with both
                ' numbers in red, and the bold font stays in effect for the text that follows,
                ' since it is not reset in this branch.
                If m_LicenseType = "NFR License" Then
                    Me.LicenseInfoBox.SelectionFont = FontNameBold
                    Me.LicenseInfoBox.SelectionColor = System.Drawing.SystemColors.ControlText
                    Me.LicenseInfoBox.SelectedText = "You are on day "
                    Me.LicenseInfoBox.SelectionColor = System.Drawing.Color.Red
                    Me.LicenseInfoBox.SelectedText = m_objLicense.GetNthDay
                    Me.LicenseInfoBox.SelectionColor = System.Drawing.SystemColors.ControlText
                    Me.LicenseInfoBox.SelectedText = " of your "
                    Me.LicenseInfoBox.SelectionColor = System.Drawing.Color.Red
                    Me.LicenseInfoBox.SelectedText = CStr(m_NdaysNotRegistered)
                    Me.LicenseInfoBox.SelectionColor = System.Drawing.SystemColors.ControlText
                    Me.LicenseInfoBox.SelectedText = " day evaluation period. " & vbNewLine & vbNewLine

                End If
                If m_LicenseType = "Consulting License" Then
                    ' Empty captions fall back to default labels, written back into the fields.
                    If m_ValidUntilCaption = "" Then
                        m_ValidUntilCaption = "Valid Until"
                    End If
                    If m_ValidFromCaption = "" Then
                        m_ValidFromCaption = "Valid From"
                    End If

                    MoreInfo = "License Type: " & m_LicenseTypeName
                    ' The user count is added in parentheses only when set, so a count of 5 gives
                    ' "License Type: X (5)".
                    If m_NumberOfUsers <> "" Then
                        MoreInfo = MoreInfo & " (" & m_NumberOfUsers & ")"
                    End If
                    MoreInfo = MoreInfo & _
                                         vbNewLine & vbNewLine & m_ValidFromCaption & ": " & m_ValidFrom _
                                          & vbNewLine & vbNewLine _
                                          & m_ValidUntilCaption & ": " & m_ValidUntil & vbNewLine & vbNewLine _
                                          & "This product is licensed to: " & m_LicensedTo & vbNewLine & vbNewLine & m_LicensedTo2
                Else
                    MoreInfo = "License Type: " & m_LicenseTypeName
                    If m_NumberOfUsers <> "" Then
                        MoreInfo = MoreInfo & " (" & m_NumberOfUsers & ")"
                    End If
                    MoreInfo = MoreInfo & vbNewLine & vbNewLine & "This product is licensed to: " _
                                & m_LicensedTo & vbNewLine & vbNewLine & m_LicensedTo2
                End If
                ' NFR keeps a Purchase caption and the other paid types get Upgrade; either way
                ' the button opens its Tag through UpgradeButton_Click.
                Me.UpgradeButton.Text = IIf(m_LicenseType = "NFR License", "&Purchase...", "&Upgrade...")
                Me.UpgradeButton.Tag = "http://www.vendor.example"
                Me.LicenseInfoBox.SelectionColor = System.Drawing.SystemColors.ControlText
                Me.LicenseInfoBox.SelectedText = MoreInfo
            ElseIf m_LicenseType = "Evaluation Copy" Then
                Me.LicenseInfoBox.SelectionFont = FontNameBold
                Me.LicenseInfoBox.SelectionColor = System.Drawing.SystemColors.ControlText
                Me.LicenseInfoBox.SelectedText = "You are on day "
                Me.LicenseInfoBox.SelectionColor = System.Drawing.Color.Red
                Me.LicenseInfoBox.SelectedText = m_objLicense.GetNthDay
                Me.LicenseInfoBox.SelectionColor = System.Drawing.SystemColors.ControlText
                Me.LicenseInfoBox.SelectedText = " of your "
                Me.LicenseInfoBox.SelectionColor = System.Drawing.Color.Red
                Me.LicenseInfoBox.SelectedText = CStr(m_NdaysNotRegistered)
                Me.LicenseInfoBox.SelectionColor = System.Drawing.SystemColors.ControlText
                Me.LicenseInfoBox.SelectedText = " day evaluation period. " & vbNewLine & vbNewLine

                ' Unlike the paid branch there is no "licensed to" line; LongBrandName comes from
                ' the GetProductCommonInfo call above.
                MoreInfo = "License Type: " & m_LicenseTypeName _
                    & vbNewLine & vbNewLine _
                    & m_LicensedTo2 _
                    & LongBrandName

                Me.LicenseInfoBox.SelectedText = MoreInfo
                Me.UpgradeButton.Text = "&Purchase..."
                Me.UpgradeButton.Tag = "http://www.vendor.example"
            End If

            ' The agreement button is enabled only when License.txt exists in the startup folder,
            ' checked on every load.
            Me.LicenseAgreementButton.Enabled = System.IO.File.Exists(System.IO.Path.Combine(Application.StartupPath, "License.txt"))
        Catch ex As Exception
            ' The error is appended after any text already written, so partial license text stays
            ' above the message.
            Me.LicenseInfoBox.SelectionColor = System.Drawing.SystemColors.ControlText
            Me.LicenseInfoBox.SelectedText = "The following error occurred while loading license information:" _
                & vbNewLine & vbNewLine
            Me.LicenseInfoBox.SelectionColor = Color.Red
            Me.LicenseInfoBox.SelectedText = ex.Message
        End Try
    End Sub
    ''' <summary>
    ''' Loads the agreement into a new modal dialog owned by this form.
    ''' </summary>
    Private Sub LicenseAgreementButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LicenseAgreementButton.Click
        Dim objDlg As New LicenseForm2

        objDlg.ShowLicenseAgreement()
        objDlg.ShowDialog(Me)

    End Sub

    ''' <summary>
    ''' On OK the license text is rebuilt first, then the evaluation object is told that activation
    ''' completed.
    ''' </summary>
    Private Sub RegisterButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RegisterButton.Click
        Dim dlgres As DialogResult
        Dim notifyReg As ActivationForm = New ActivationForm

        notifyReg = New ActivationForm

        dlgres = notifyReg.ShowDialog()
        notifyReg.Close()
        If dlgres = DialogResult.OK Then
            LoadLicenseDetails()
            m_objLicense.OnActivationComplete()
        End If
    End Sub

    Private Sub UpgradeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UpgradeButton.Click
        ' Process.Start gets the Tag set in LoadLicenseDetails and opens it with the shell's
        ' default handler.
        System.Diagnostics.Process.Start(UpgradeButton.Tag)
    End Sub

    Private Sub ChangeAppDataButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChangeAppDataButton.Click

        Dim dlgRes As DialogResult

        ' The folder browser starts at the folder currently shown.
        AppDataFolderDialog.SelectedPath = Me.ProgramDataBox.Text
        dlgRes = AppDataFolderDialog.ShowDialog

        ' Picking the folder already shown does nothing; paths are compared ignoring case.
        If dlgRes = DialogResult.OK AndAlso _
            Not String.Equals(Me.ProgramDataBox.Text, AppDataFolderDialog.SelectedPath, StringComparison.InvariantCultureIgnoreCase) Then
            Dim newDirectory As String
            Dim selectedPath As String

            selectedPath = AppDataFolderDialog.SelectedPath
            ' The app data folder name is appended unless the pick already ends with it: with a
            ' name of AppX, choosing D:\Work gives D:\Work\AppX, while choosing D:\Work\AppX keeps
            ' it as is.
            If selectedPath.EndsWith("\" & m_AppDataFolderName, StringComparison.InvariantCultureIgnoreCase) Then
                newDirectory = selectedPath
            Else
                newDirectory = IO.Path.Combine(selectedPath, m_AppDataFolderName)
            End If
            ' Picking the parent of the current folder leads back to the same path, so nothing is
            ' reported.
            If String.Equals(newDirectory, Me.ProgramDataBox.Text, StringComparison.InvariantCultureIgnoreCase) Then
                Exit Sub
            End If

            ' The box shows the new path before the callback runs; without a callback the box
            ' changes but m_OldUserDataLocation does not.
            Me.ProgramDataBox.Text = newDirectory
            If m_AppDataChangeHandler IsNot Nothing Then
                Try
                    ' Callback failures are ignored, and Finally still records the new path, so
                    ' the next change is reported from here.
                    m_AppDataChangeHandler.Invoke(m_OldUserDataLocation, newDirectory)
                Catch ex As Exception

                Finally
                    m_OldUserDataLocation = newDirectory
                End Try
            End If

        End If
    End Sub



    Private Sub AboutDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' When the constructor asked for it, the tooltip is set for hovering and also shown once
        ' for 3000 ms, three seconds, as the form first appears.
        If m_showAppDataFolderChangeTooltip = True Then
            AppDataToolTip.SetToolTip(ChangeAppDataButton, "Change application data folder location if required.")
            AppDataToolTip.Show("Change application data folder location if required.", Me.ChangeAppDataButton, 3000)
        End If
    End Sub
End Class
End Namespace
