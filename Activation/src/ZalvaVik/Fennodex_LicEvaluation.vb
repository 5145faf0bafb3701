Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.IO
Imports ZalvaVik.Dialogs
Imports Activation

Namespace ZalvaVik
''' <summary>
''' Decides at start-up whether the product runs as an evaluation or under a full license. It reads
''' the license file for the evaluation period and the dates recorded on earlier runs, and reads the
''' config file for the license fields exposed by the read-only properties. Much of its state lives
''' in shared LicenseManager globals, so every instance reads and writes the same flags.
''' </summary>
Public Class Fennodex_LicEvaluation


    ''' <summary>
    ''' Number of evaluation days taken from the [EVALUATIONPERIOD] entry by ReadEvaluationPeriod;
    ''' DifferentialDate compares each recorded date's day difference against it.
    ''' </summary>
    Private lTotalDate As Short        'Total Evaluation days '
    ''' <summary>
    ''' Day difference between now and the first recorded date, filled by CheckEvaluationDates; it
    ''' stays 0 when no dates exist, and UpdateLicenseInfo resets it to 0.
    ''' </summary>
    Private lStartDate As Short        'Striked at which Day

    ''' <summary>
    ''' Set True by an [EVALUATIONPERIOD] entry and False by [ALWAYSRUN]=[YES], whichever comes
    ''' later in the file; published to LicenseManager.gbDateFlag only when ReadEvaluationPeriod
    ''' finishes without error.
    ''' </summary>
    Private bDateflag As Boolean       'Date Limitation
    ''' <summary>
    ''' Recorded date strings indexed from 1; index 0 is never written because the count is
    ''' incremented before each ReDim Preserve.
    ''' </summary>
    Private DateStr() As String        'Storing All the Date from Licnese file
    ''' <summary>
    ''' Count of dates in DateStr and also its highest index; kept below 25000 when adding, and
    ''' UpdateLicenseInfo sets it back to 0.
    ''' </summary>
    Private ilasdat As Short           'cosunt Incre Daste[]

    ''' <summary>
    ''' Once set by [ORIGINAL]=[YES] or a perpetual evaluation period, it is never cleared here, and
    ''' Evaluation then skips all date checks.
    ''' </summary>
    Private FullApp As Boolean         'FULL Application
    Private strTitle As String
    Private gstrCustomerName As String
    Private iUnusedCount As Short
    Private bUnusedFlag As Boolean
    Private strCopyrightText As String
    Public strMsg As String
    Private strLicenseFilePath As String
    Private strProductLicenseType As String
    Private gstrLicenseDisplayName As String
    Private gstrLicenseDescription As String
    Private gszLicenseNumber As String
    Private gsLicenseEdition As String
    Private objFormActivate As ActivationForm
    ''' <summary>
    ''' Created with the instance; Evaluation closes it and sets it to Nothing before every return,
    ''' so SetProductTitle, SetCopyrightString, ActivateFullVersion and EvalMsg need to run before
    ''' Evaluation.
    ''' </summary>
    Private frmMain As New LicenseForm
    Private gszZalvaVikFilePath As String
    Private gszFENNODEXAppDataPath As String
    Private gszFennodexCmnAppDataPath As String
    Private strUnused1 As String
    Private strUnused2 As String
    Private iUnusedValue As Short
    ''' <summary>
    ''' These license fields are filled only by GetLicenseInfo or UpdateLicenseInfo when their
    ''' option is neither 1 nor 2.
    ''' </summary>
    Private gstrTransactionID As String
    Private gstrCustomerEmail As String
    Private gstrPurchasedDate As String
    Private gstrValidUntilDate As String
    Private strUnused3 As String
    Private gstrValidFromDate As String
    Private gstrValidUntilDisplayName As String
    Private gstrValidFromDisplayName As String
    Private gstrUnitDisplayName As String
    Private gstrTotalNumberOfUnits As String

    ''' <summary>
    ''' Shows or hides the activate button and the activation ID label together; the button's
    ''' Enabled state also decides whether Evaluation runs its configuration checks.
    ''' </summary>
    Public Sub ActivateFullVersion(ByVal bEnable As Boolean)
        frmMain.cmdActivateFullVersion.Enabled = bEnable
        frmMain.cmdActivateFullVersion.Visible = bEnable
        frmMain.lblActivationID.Visible = bEnable
    End Sub

    ''' <summary>
    ''' Records the current time as a [DATE]=[...] entry in the license file and returns True; on an
    ''' exception it shows a message and returns False. Each successful call adds one more date,
    ''' which ReadEvaluationPeriod later loads into DateStr.
    ''' </summary>
    Private Function DateAndStoreintoDatfile() As Boolean
        Dim strActualString As String = String.Empty
        Dim strEncryptedString As String
        Dim CurrentDate As Date = Nothing
        strEncryptedString = String.Empty
        Try
            CurrentDate = Now
            ' The "G" pattern with invariant format info gives month/day/year plus 24-hour time,
            ' so the stored text does not depend on the user's regional settings.
            strEncryptedString = CurrentDate.ToString("G", System.Globalization.DateTimeFormatInfo.InvariantInfo)
            ' Wraps the time in the same [DATE]=[ marker that ReadEvaluationPeriod and
            ' ReadDatesFromLicenseFile look for; both strip the first 8 characters to get the date
            ' back.
            strActualString = "[DATE]=[" & strEncryptedString & "]"
            ' Only the license file path and the entry text carry data in this PUT call; every
            ' other slot is blank or 0.
            LicenseManager.GetORPutLicenseInfo("USE_LICENSE_FILE", "PUT", strLicenseFilePath, "", "", _
                                     strActualString, "", "", "", "", "", "", "", "", 0, _
                                     "", "", "", "", "", "", "", "", "", "", "", "", "")

            Return True
        Catch ex As Exception
            ' Inside a Catch block the VB Err object reflects the caught exception. The function
            ' then falls out without a Return, so the result is False.
            MessageBox.Show(Err.Description, LicenseManager.gstrProductLongName + " - WF", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            ' The Finally block runs after Return True as well, and it does not change the value
            ' already returned.
            strActualString = Nothing
            strEncryptedString = Nothing
            CurrentDate = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the date count is under 25000 and every recorded date passes
    ''' DifferentialDate. It then records today's date and sets gnStart. With no recorded dates the
    ''' checks are skipped, today is stored as the first date, and gnStart becomes lStartDate + 1,
    ''' which is 1 on a fresh instance.
    ''' </summary>
    Private Function CheckEvaluationDates() As Boolean
        Dim iCount As Short
        Dim strNowinstalledDate As String
        ' A count of 25000 or more skips everything, so the function returns False and the trial
        ' is treated as over.
        If Not ilasdat >= 25000 Then
            If Not ilasdat = 0 Then
                ' Walks from 1 because DateStr is filled from index 1. The first date that fails
                ' exits at once with the default False, before today's date is recorded here.
                For iCount = 1 To ilasdat
                    'Perform the Date Difference to check the evalpriod over or not
                    If Not DifferentialDate((DateStr(iCount))) Then Exit Function
                Next iCount
                ' The first date read from the file is the reference point for counting elapsed
                ' days.
                strNowinstalledDate = DateStr(1)
                ' Only the day count is kept. For example, a difference of 3 days leaves
                ' lStartDate at 3 and gives gnStart 4.
                LicenseManager.GetDateDiffValues(strNowinstalledDate, "NOW_LAST", lStartDate, 0, 0, 0, 0)
            End If
            If Not DateAndStoreintoDatfile() Then
                Exit Function
            End If
            ' gnStart is a 1-based day number, so the day of the first recorded date reports as
            ' day 1; GetNthDay returns this value.
            LicenseManager.gnStart = CShort(lStartDate + 1)
            CheckEvaluationDates = True
        End If
    End Function

    ''' <summary>
    ''' Reads the license file line by line, decodes each line with Deentinf, and appends every
    ''' [DATE] entry to DateStr. It does not reset ilasdat first, so dates are added after any
    ''' already held. Returns False if the file does not exist.
    ''' </summary>
    Private Function ReadDatesFromLicenseFile() As Boolean
        On Error GoTo ErrHandler

        Dim strReadValue As String
        Dim strDeenvalue As String
        If Not File.Exists(strLicenseFilePath) Then Exit Function

        ' Opens file number 1 for reading in shared mode, so other readers of the license file are
        ' not blocked.
        FileOpen(1, strLicenseFilePath, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)

        '    Loop To Keep Reading The Data From License File Line By Line
        '    From The Location Specified, And Until The End Of File Ie EOF
        ' Get Dates Lines From License File
        Do While Not EOF(1)
            'Read The Lines From The Specified Location
            strReadValue = LineInput(1)

            'Deentizes the Information and Stores it in Local Variables
            strDeenvalue = LicenseManager.Deentinf(1, strReadValue)

            '    To Check Whether The strDeenvalue Variable is Empty
            '    And Also if the DATE String is Present in it
            If Not (strDeenvalue = "") And InStr(strDeenvalue, "[DATE]") > 0 Then

                'Remove The DATE String from The strDeenvalue Variable
                strDeenvalue = Mid(strDeenvalue, 9, 22)

                'Incrementing The Dates Count To Increase
                'The Number Of Array Elements Present In The DateStr() Array
                ilasdat = ilasdat + 1

                'Redimensioning The DateStr() Array To fit the value in the variable ilasdat
                ReDim Preserve DateStr(ilasdat)

                'Storing The Required Dates From The strDeenvalue Variable Into
                'The Array Element Of The DateStr() Array
                DateStr(ilasdat) = strDeenvalue
            End If
            ' Cleared so that a line that does not match leaves nothing behind for the next pass.
            strReadValue = ""
            strDeenvalue = ""
        Loop
        FileClose(1)

        Return True

' Reached only through On Error, because the success path returns at the line above; the error is
' shown and the result stays False.
ErrHandler:
        Dim intErrorNumber As Integer

        intErrorNumber = Err.Number
        MsgBox(Err.Description, MsgBoxStyle.Information, LicenseManager.gstrProductLongName + " - RF")

    End Function
    'This is used for finding the Difference between Specified Date and Current Date'
    Private Function DifferentialDate(ByVal strSavedDate As String) As Boolean
        ' Returns True only when the day difference lies in the range 0 to lTotalDate − 1. With
        ' lTotalDate 30, differences of 0 and 29 pass, 30 fails, and −1 (a recorded date later
        ' than the clock) fails.
        Dim idiffbedat As Short
        Dim ihourdiff As Short
        Dim mindiff As Short
        Dim Fdiff As Integer
        Dim sdiff As Integer

        ' The hour, minute and the two further outputs are received but not used; only the
        ' whole-day difference matters.
        LicenseManager.GetDateDiffValues(strSavedDate, "NOW_LAST", idiffbedat, ihourdiff, mindiff, Fdiff, sdiff)
        If ((idiffbedat < lTotalDate) And (idiffbedat >= 0)) Then
            DifferentialDate = True
        Else
            ' On failure it still records the current date. The result stays False whether or not
            ' that store succeeds, because nothing sets it True on this branch.
            If Not DateAndStoreintoDatfile() Then Exit Function
        End If
    End Function

    ''' <summary>
    ''' The buffer holds 145 null characters. The API writes the path into it and returns the
    ''' character count, which Left uses to cut off the unused nulls. A trailing backslash is then
    ''' ensured, so C:\Windows\System32 becomes C:\Windows\System32\. If the call returns 0, the
    ''' result is just "\".
    ''' </summary>
    Private Function GetSystemDir() As String
        Dim temp As String
        Dim length_temp As Int32
        temp = New String(CChar(vbNullChar), 145)
        length_temp = GetSystemDirectory(temp, 145)
        temp = Left(temp, length_temp)
        If Right(temp, 1) <> "\" Then
            GetSystemDir = temp & "\"
        Else
            GetSystemDir = temp
        End If

    End Function
    ''' <summary>
    ''' ANSI entry point of the Win32 call; the ByVal String is marshalled as a buffer that the
    ''' function fills.
    ''' </summary>
    Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal p0 As String, ByVal p1 As Int32) As Int32
    '---------------------------------------------------------------
    'Evaluation
    'This is the main function of the license asking window
    'Which decides which kind of license needs to shown
    '2.full version, 1.For evalution purpose
    'Main Function
    Public Function Evaluation(ByVal szProductName As String, ByVal szVersion As String, ByVal iCallerId As Short) As CReturn
        ' Main entry point, returning a CReturn. It first checks the machine configuration when
        ' the activate button is enabled, then reads the evaluation period and dates, then either
        ' shows the trial or expired license form in a loop or takes the full path. Finally it
        ' reloads license info from the config and turns any result other than cancel into the
        ' Appeval-mode result.
        Dim objAutoConfig As ZalvaVik.Fennodex_LicAutoConfig
        Dim iRval As Short

        ' The whole configuration and activation-ID block depends on the button's Enabled state,
        ' which ActivateFullVersion controls.
        If frmMain.cmdActivateFullVersion.Enabled Then
            objAutoConfig = New Fennodex_LicAutoConfig
            objAutoConfig.SetAppPath(LicenseManager.gszAppPath)
            ' Option 3 loads the config values into this instance, including
            ' strProductLicenseType, which the checks below rely on.
            GetLicenseInfo(3, "USE_CONFIG_FILE", LicenseManager.gstrConfigFileName, szProductName, szVersion)
            ' CheckState codes as handled here: 3 to 6 abort with a message, 2 means recently
            ' activated, 0 means the machine needs configuring, and any other code falls through
            ' to the evaluation checks.
            iRval = objAutoConfig.CheckState(szProductName, szVersion)

            If iRval = 3 Or iRval = 4 Or iRval = 5 Or iRval = 6 Then
                Evaluation = CReturn.AppCancel
                objAutoConfig = Nothing
                ' The form is closed and released before the message box appears, so nothing of
                ' the license window stays open on these abort paths.
                frmMain.Close()
                frmMain = Nothing
                Select Case iRval
                    Case 3
                        MsgBox("System has not been configured properly", MsgBoxStyle.Critical, LicenseManager.gstrProductLongName)
                    Case 4
                        MsgBox("Unable to retrieve license type." + vbCrLf + "Contact technical support at support@vendor.example " + vbCrLf + "with the product name and version to obtain the correct license file.", MsgBoxStyle.Critical, LicenseManager.gstrProductLongName)
                    Case 5
                        MsgBox("The current product and license file mismatch." + vbCrLf + "Contact technical support at support@vendor.example " + vbCrLf + "with the product name and version to obtain the correct license file.", MsgBoxStyle.Critical, LicenseManager.gstrProductLongName)
                    Case 6
                        MsgBox("The current product version and license file version mismatch." + vbCrLf + "Contact technical support at support@vendor.example " + vbCrLf + "with product name and version to obtain the correct license file.", MsgBoxStyle.Critical, LicenseManager.gstrProductLongName)
                End Select
                Exit Function
            Else
                ' Publishes the license type globally for code that reads LicenseManager instead
                ' of this instance.
                LicenseManager.gstrProductLicenseType = strProductLicenseType
            End If

            ' A recently activated license returns the AppFull-mode result at once, skipping the
            ' evaluation period and date checks.
            If iRval = 2 Then 'Recently activated License
                Evaluation = LicenseManager.GetEvalFlag_common(strProductLicenseType, LicenseManager.LicenseMode.AppFull)
                objAutoConfig = Nothing
                frmMain.Close()
                frmMain = Nothing
                Exit Function
            End If

            ' Code 0 configures the machine first, so that GetIDFromCFG below can read an ID for
            ' this product and version.
            If iRval = 0 Then 'Configure the machine
                objAutoConfig.SetAppPath(LicenseManager.gszAppPath)
                objAutoConfig.ConfigureMechine(szProductName, szVersion)
            End If
            LicenseManager.gszActivationID = objAutoConfig.GetIDFromCFG(szProductName, szVersion)

            ' For Exchange, the ID is wrapped in its own first and last characters; for example,
            ' ABC becomes AABCC. An empty ID stays empty.
            If LicenseManager.iProductCode = ProductInfo.Exchange Then
                Dim strStartChar As String
                Dim strEndChar As String
                Dim strActivationID As String
                strStartChar = Left(LicenseManager.gszActivationID, 1)
                strEndChar = Right(LicenseManager.gszActivationID, 1)
                strActivationID = strStartChar + LicenseManager.gszActivationID + strEndChar
                LicenseManager.gszActivationID = strActivationID
            End If
            objAutoConfig = Nothing
        End If

        'Both Eval checking and Date checking
        lTotalDate = ReadEvaluationPeriod()
        ' ReadEvaluationPeriod also sets FullApp and fills DateStr, so it must run before the
        ' FullApp test and CheckEvaluationDates below.
        LicenseManager.gnTotal = lTotalDate

        If Not FullApp Then 'If it is Trail version
            ' True means the trial is still within its period; False means the date limit is
            ' broken or a date could not be stored.
            If CheckEvaluationDates() Then 'if size is zero then date limitation break
                ' If gbActivateFullVersion is already True here, the loop never runs and the
                ' result keeps its default 0, which is AppCancel. The loop repeats only when
                ' activation was requested but IsItFirstTime still reports a first run.
                While (Not LicenseManager.gbActivateFullVersion)
                    'Set the CopyRight string
                    If strCopyrightText <> "" Then
                        SetCopyrightString(strCopyrightText)
                    End If
                    ' Appends the ID to the label's existing text on every pass, while the text
                    ' box is overwritten.
                    frmMain.lblActivationID.Text = frmMain.lblActivationID.Text + LicenseManager.gszActivationID
                    frmMain.txtActivationID.Text = LicenseManager.gszActivationID
                    ' Cleared on every pass so that only the form's OK button, or the check for
                    ' other callers, can set it.
                    LicenseManager.gbOkFlag = False
                    frmMain.Text = LicenseManager.gstrProductLongName
                    ' Caller id 0 shows the form modally. Any other caller is answered from the OK
                    ' button's Enabled state without showing the form.
                    If iCallerId = 0 Then
                        frmMain.ShowDialog()
                    ElseIf frmMain.cmdOK.Enabled = True Then
                        LicenseManager.gbOkFlag = True
                    Else
                        LicenseManager.gbOkFlag = False
                    End If
                    ' OK without an activation request continues as an evaluation.
                    If LicenseManager.gbOkFlag = True And LicenseManager.gbActivateFullVersion = False Then
                        Evaluation = LicenseManager.GetEvalFlag_common(strProductLicenseType, LicenseManager.LicenseMode.Appeval)
                        Exit While
                    ElseIf LicenseManager.gbOkFlag = False And LicenseManager.gbActivateFullVersion = True Then
                        Dim objCheckConfig As Object = New Fennodex_LicAutoConfig
                        If Not objCheckConfig.IsItFirstTime(szProductName, szVersion, LicenseManager.gszAppPath) Then
                            Evaluation = LicenseManager.GetEvalFlag_common(strProductLicenseType, LicenseManager.LicenseMode.AppFull)
                            Exit While
                        Else
                            Evaluation = CReturn.AppCancel
                            LicenseManager.gbActivateFullVersion = False
                        End If
                    Else
                        ' Any other combination, such as closing the form without OK, cancels the
                        ' run.
                        Evaluation = CReturn.AppCancel
                        Exit While
                    End If 'End OF Gbokflag
                End While
            Else 'Date Limitaion Breaks
                ' Marks the trial as exceeded; IsEvalPeriodExpired treats this flag as expired
                ' without checking the dates again.
                LicenseManager.gbExceed = True
                ' In the expired loop there is no OK path to an evaluation, so only a confirmed
                ' activation gives a result other than cancel.
                While (Not LicenseManager.gbActivateFullVersion)
                    'Set the CopyRight string
                    If strCopyrightText <> "" Then
                        SetCopyrightString(strCopyrightText)
                    End If
                    frmMain.lblActivationID.Text = frmMain.lblActivationID.Text + LicenseManager.gszActivationID
                    frmMain.txtActivationID.Text = LicenseManager.gszActivationID

                    ' Each pass works on a newly created LicenseForm, which replaces the form held
                    ' in frmMain.
                    frmMain = New LicenseForm()
                    frmMain.Show()
                    If iCallerId = 0 Then
                        frmMain.ShowDialog()
                    End If

                    'If user click cancel button
                    If LicenseManager.gbOkFlag = False And LicenseManager.gbActivateFullVersion = True Then
                        Dim objCheckConfig As Object = New Fennodex_LicAutoConfig
                        If Not objCheckConfig.IsItFirstTime(szProductName, szVersion, LicenseManager.gszAppPath) Then
                            Evaluation = LicenseManager.GetEvalFlag_common(strProductLicenseType, LicenseManager.LicenseMode.AppFull)
                            Exit While
                        Else
                            Evaluation = CReturn.AppCancel
                            LicenseManager.gbActivateFullVersion = False
                        End If
                    Else
                        Evaluation = CReturn.AppCancel
                        Exit While
                    End If 'End of gbOkFlag
                End While
            End If 'Date evaluation
            '----------------------------
        Else 'For FUll SSS Application
            ' The full-application path asks GetEvalFlag_common in Appeval mode with the current
            ' license type and shows no form.
            Evaluation = LicenseManager.GetEvalFlag_common(strProductLicenseType, LicenseManager.LicenseMode.Appeval)
        End If

        ' Every path that reaches here closes and releases the form.
        frmMain.Close()
        frmMain = Nothing

        ' Reloads license info from the config, because activation through the form may have
        ' changed it. This also overwrites gnTotal with the config's period.
        GetLicenseInfo(3, "USE_CONFIG_FILE", LicenseManager.gstrConfigFileName, szProductName, szVersion)

        ' Cancel is returned unchanged. Any other result, including the AppFull results set above,
        ' is replaced by the Appeval-mode result for the freshly read license type.
        If Evaluation = CReturn.AppCancel Then
            Exit Function
        Else
            Evaluation = LicenseManager.GetEvalFlag_common(strProductLicenseType, LicenseManager.LicenseMode.Appeval)  'APPEVALUATION
        End If
    End Function

    Private Sub SetOkFlag(ByVal bAns As Boolean)
        LicenseManager.gbOkFlag = bAns
    End Sub

    'Set product Title'
    'Added new optinal parameter for Adding Spaces to the title letterwise
    Public Sub SetProductTitle(ByVal strProductTitle As String, Optional ByRef bSpace As Boolean = False)
        ' With bSpace, each character is prefixed by a space, so ABC becomes " A B C" and then "A
        ' B C" after Trim. When both the long name and the version are set, they replace the title
        ' entirely. All three title labels end up with the same text.
        Dim i As Short
        With frmMain
            .lblTitle1.Text = ""
            If bSpace Then
                For i = 1 To Len(strProductTitle)
                    .lblTitle1.Text = .lblTitle1.Text + " " + Mid(strProductTitle, i, 1)
                Next i
            Else
                .lblTitle1.Text = strProductTitle
            End If
            ' The long name and version take precedence over the title passed in, whatever bSpace
            ' was.
            If LicenseManager.gstrProductLongName <> "" And LicenseManager.gstrProductVersion <> "" Then
                .lblTitle1.Text = LicenseManager.gstrProductLongName & vbCrLf & "Version: " & LicenseManager.gstrProductVersion
            End If

            ' Only the first title is kept, and ReadEvaluationPeriod's product name is used only
            ' if this field is still empty.
            If strTitle = "" Then
                strTitle = strProductTitle
            End If
            .lblTitle1.Text = Trim(.lblTitle1.Text)
            .lblTitle2.Text = Trim(.lblTitle1.Text)
            .lblTitle3.Text = Trim(.lblTitle1.Text)
        End With
    End Sub

    Private Sub SetFullApplication()
        FullApp = True
    End Sub

    ''' <summary>
    ''' Concatenates all lines of the license file, decodes them once, splits the result on
    ''' LICENSEINFO_SEPARATOR, and scans each entry. It returns the evaluation days, or 0 when the
    ''' file is missing, the period is perpetual or empty, there is no period entry, or an error
    ''' occurs.
    ''' </summary>
    Private Function ReadEvaluationPeriod() As Short
        On Error GoTo ErrHandler

        Dim i As Short
        Dim iCount As Int32
        Dim strDeenValue As String
        Dim strTemp As String = ""
        Dim strGetsProductName As String
        Dim arrLicenseInfo As Object
        Dim temp As String

        temp = ""

        ' Both flags are reset on every call, so a file without a period entry leaves date
        ' limitation off.
        bDateflag = False
        LicenseManager.gbDateFlag = False ' set the default for datelimitation

        'If License file is does not exists return from this function
        If Not File.Exists(strLicenseFilePath) Then Exit Function

        strGetsProductName = ""
        strDeenValue = ""
        iCount = 0

        FileClose(iCount)
        FileOpen(1, strLicenseFilePath, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)

        Do While Not EOF(1)
            strGetsProductName = LineInput(1)
            ' Lines are joined without line breaks, so the decoded text is one continuous string
            ' before splitting.
            strTemp = strTemp + strGetsProductName
            strGetsProductName = ""
        Loop
        FileClose(1)

        strDeenValue = LicenseManager.Deentinf(1, strTemp)
        arrLicenseInfo = Split(strDeenValue, LicenseManager.LICENSEINFO_SEPARATOR)

        For i = LBound(arrLicenseInfo) To UBound(arrLicenseInfo)
            temp = arrLicenseInfo(i)
            ' InStr returns a position, so any non-zero value counts as found.
            If InStr(temp, "[ORIGINAL]=[YES]") Then
                ' "[ORIGINAL]=[" is 12 characters, so Mid starts at 13 and drops the closing
                ' bracket; for example, "[ORIGINAL]=[YES]" gives YES.
                temp = Mid(temp, 13, Len(temp) - 13)
                SetFullApplication()
            ElseIf InStr(temp, "[EVALUATIONPERIOD]=[") > 0 Then
                ' "[EVALUATIONPERIOD]=[" is 20 characters. For example, "[EVALUATIONPERIOD]=[30]"
                ' has length 23, so Mid(temp, 21, 2) gives 30 and the function returns 30.
                temp = Mid(temp, 21, Len(temp) - 21)
                ' LCase lets any capitalisation of perpetual match; FullApp is set and the
                ' returned period stays 0.
                If LCase(temp) = "perpetual" Then
                    FullApp = True 'i.e Once the user Buys The FullPack. i.e He gets the Full License
                ElseIf Not temp = "" Then
                    ' Non-numeric text makes CShort raise an error. That jumps to ErrHandler, and
                    ' gbDateFlag keeps the False set above.
                    ReadEvaluationPeriod = CShort(temp)
                End If
                ' Date limitation is switched on even for a perpetual period or an empty value.
                bDateflag = True    ' datelimitation
            ElseIf InStr(temp, "[ALWAYSRUN]=[YES]") Then
                ' Entries are processed in order, so a later [EVALUATIONPERIOD] entry switches
                ' date limitation back on.
                bDateflag = False
            ElseIf InStr(temp, "[PRODUCTNAME]=[") > 0 Then
                ' "[PRODUCTNAME]=[" is 15 characters, so the name starts at 16 and the closing
                ' bracket is dropped.
                temp = Mid(temp, 16, Len(temp) - 16)    ' extract the product name
                If Not temp = "" Then
                    If strTitle = "" Then
                        strTitle = Trim(temp)  ' Add product name into the title variable
                    End If
                End If
            ElseIf (InStr(temp, "[DATE]=[")) And (ilasdat < 25000) Then
                ' "[DATE]=[" is 8 characters, and the closing bracket is dropped. ilasdat is not
                ' reset at the start, so a second call appends the same dates again;
                ' UpdateLicenseInfo sets the count back to 0.
                ilasdat = ilasdat + 1
                ReDim Preserve DateStr(ilasdat)
                DateStr(ilasdat) = Mid(temp, 9, Len(temp) - 9)
            End If
            temp = ""
        Next i

        'Initializing The Global Variable gbDateFlag With The Local Varaiable bDateflag Value
        LicenseManager.gbDateFlag = bDateflag
        ' Exits before the handler, so gbDateFlag is published only when the scan completes.
        Exit Function

' Errors are swallowed, and the function returns whatever period was assigned before the failure,
' usually 0.
ErrHandler:
        Dim intErrorNumber As Integer

        intErrorNumber = Err.Number
    End Function

    Public Sub SetCopyrightString(ByVal strCopyright As String)
        If strCopyright <> "" Then
            frmMain.lblCopyright.Text = strCopyright
        End If

        If strCopyrightText = "" Then
            strCopyrightText = strCopyright
        End If

        If strCopyright = "" Then
            LicenseManager.gstrCopyright = "Example Vendor Co. All rights reserved."
        Else
            LicenseManager.gstrCopyright = strCopyright
        End If
    End Sub
    ''' <summary>
    ''' Returns whichever of ReadEvaluationPeriod or the config read last set gnTotal. After
    ''' Evaluation finishes, that is the config's period.
    ''' </summary>
    Public Function GetTotalPeriod() As Short
        GetTotalPeriod = LicenseManager.gnTotal
    End Function

    ''' <summary>
    ''' Set only by CheckEvaluationDates as the elapsed days plus 1.
    ''' </summary>
    Public Function GetNthDay() As Short
        GetNthDay = LicenseManager.gnStart '
    End Function

    ''' <summary>
    ''' Use to get consulting day. It will return number of day exactly from valid from date
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetNthDayforConsultingLicense() As Short
        ' Returns the days since the valid-from date plus 1, so the start day itself is day 1; a
        ' valid-from two days ago gives 3. It returns 0 when no valid-from date is set or the
        ' conversion fails.
        Dim nthDay As Short

        Dim strValidFrom As String
        Dim dtValidFrom As Date

        Try

            strValidFrom = Me.ValidFromDate
            If Not String.IsNullOrEmpty(strValidFrom) Then

                ' LicenseManager converts the stored text into a Date for the current culture
                ' before the subtraction.
                dtValidFrom = LicenseManager.GetDateinCurrentCultureFormat(strValidFrom)

                ' Convert this into day only
                nthDay = Now.Date.Subtract(dtValidFrom).TotalDays
                ' The double from TotalDays is converted to Short implicitly. A time part in the
                ' valid-from date can therefore round the day count.
                nthDay = CShort(nthDay + 1)
            End If

        Catch ex As Exception
        End Try


        Return nthDay '
    End Function

    ''' <summary>
    ''' Filled from the config by GetLicenseInfo or UpdateLicenseInfo; empty until one of them has
    ''' run.
    ''' </summary>
    Public Function GetNumLicense() As String
        GetNumLicense = gszLicenseNumber
    End Function

    ''' <summary>
    ''' Builds the license file path from the current LicenseManager.strLicenseFile, so LicenseFile
    ''' must be set before this call for a new name to take effect. Paths with and without a
    ''' trailing backslash give the same result; for example, C:\App yields C:\App\ plus the file
    ''' name. An empty path changes nothing.
    ''' </summary>
    Public Sub SetAppPath(ByVal szAppPath As String)
        If szAppPath <> "" Then
            If Right(szAppPath, 1) <> "\" Then
                strLicenseFilePath = szAppPath + "\" + LicenseManager.strLicenseFile
                LicenseManager.gstrLicenseFileName = (szAppPath + "\") & "License.txt"
            Else
                strLicenseFilePath = szAppPath & LicenseManager.strLicenseFile
                LicenseManager.gstrLicenseFileName = szAppPath & "License.txt"
            End If
            LicenseManager.gszAppPath = szAppPath
        End If
    End Sub

    ''' <summary>
    ''' Every new instance resets the shared LicenseManager defaults, including the file names and
    ''' product code, even if another instance set them earlier.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Init_Variables()
    End Sub

    Private Sub Init_Variables()
        LicenseManager.gbActivateFullVersion = False
        LicenseManager.strPurchaseUrl = "www.vendor.example"
        LicenseManager.strConfigFileName = "Fennodex.cfg"
        LicenseManager.strActInfoFileName = "Actinfo.txt"
        LicenseManager.strLicenseFile = "Fennodex.lic"

        'By default, set doc kit product 
        LicenseManager.iProductCode = ProductInfo.DocKIT

    End Sub

    ''' <summary>
    ''' The getter always returns Nothing; only the setter has an effect, passing the text to the
    ''' license form.
    ''' </summary>
    Public Property EvalMsg() As Object
        Set(ByVal Value As Object)
            frmMain.strContents = Value
        End Set
        Get
            Return Nothing
        End Get
    End Property

    Public Property PurchaseUrl() As Object
        Set(ByVal Value As Object)
            LicenseManager.strPurchaseUrl = Value
        End Set
        Get
            PurchaseUrl = LicenseManager.strPurchaseUrl
        End Get
    End Property

    ''' <summary>
    ''' An empty value is ignored, so the default config file name from Init_Variables stays in
    ''' place.
    ''' </summary>
    Public Property ConfigFile() As Object
        Set(ByVal Value As Object)
            If Value <> "" Then
                LicenseManager.strConfigFileName = Value
            End If
        End Set

        Get
            ConfigFile = LicenseManager.strConfigFileName
        End Get
    End Property

    ''' <summary>
    ''' An empty value is ignored, keeping the previous activation info file name.
    ''' </summary>
    Public Property ActinfoFile() As Object
        Set(ByVal Value As Object)
            If Value <> "" Then
                LicenseManager.strActInfoFileName = Value
            End If
        End Set

        Get
            ActinfoFile = LicenseManager.strActInfoFileName
        End Get
    End Property

    ''' <summary>
    ''' ProductInfo.Exchange makes Evaluation wrap the activation ID in its first and last
    ''' characters.
    ''' </summary>
    Public Property ProductCode() As ProductInfo
        Set(ByVal Value As ProductInfo)
            LicenseManager.iProductCode = Value
        End Set

        Get
            ProductCode = LicenseManager.iProductCode
        End Get
    End Property

    ''' <summary>
    ''' The default file name comes from Init_Variables; SetAppPath reads this value when it builds
    ''' the license file path.
    ''' </summary>
    Public Property LicenseFile() As Object
        Set(ByVal Value As Object)
            If LicenseManager.strLicenseFile <> "" Then
                LicenseManager.strLicenseFile = Value
            End If
        End Set

        Get
            LicenseFile = LicenseManager.strLicenseFile
        End Get
    End Property

    Public WriteOnly Property ProductLongName() As Object
        Set(ByVal Value As Object)
            LicenseManager.gstrProductLongName = Value
        End Set
    End Property

    Public WriteOnly Property ProductShortName() As Object
        Set(ByVal Value As Object)
            LicenseManager.gstrProductShortName = Value
        End Set
    End Property

    ''' <summary>
    ''' Together with ProductLongName, it makes SetProductTitle replace the title. RegisterProduct
    ''' also uses it to reload license info.
    ''' </summary>
    Public WriteOnly Property ProductVersion() As Object
        Set(ByVal Value As Object)
            LicenseManager.gstrProductVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' Get customer name from license file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CustomerName() As String
        Get
            CustomerName = gstrCustomerName
        End Get
    End Property

    Public ReadOnly Property LicenseType() As String
        Get
            LicenseType = strProductLicenseType
        End Get
    End Property

    ''' <summary>
    ''' Use to get display name of the license type
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LicenseDisplayName() As String
        Get
            LicenseDisplayName = gstrLicenseDisplayName
        End Get
    End Property

    ''' <summary>
    ''' Use to provide the license description
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LicenseDescription() As String
        Get
            LicenseDescription = gstrLicenseDescription
        End Get
    End Property

    ''' <summary>
    ''' Return true if it is consulting license and is end date 
    ''' reached.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsEvalPeriodExpired() As Boolean
        Get
            ' Re-reads the period and dates on every access and may run CheckEvaluationDates,
            ' which appends today's date to the license file as a side effect.
            lTotalDate = ReadEvaluationPeriod()
            LicenseManager.gnTotal = lTotalDate
            Dim strineff As Boolean

            ' gbExceed is set by Evaluation's expired branch and cleared only by
            ' UpdateLicenseInfo, so once set, access skips the date check.
            If LicenseManager.gbExceed = False Then

                If CheckEvaluationDates() Then
                    If Not LicenseManager.gbExceed Then
                        strineff = False
                    Else
                        strineff = True
                    End If
                Else
                    strineff = True
                End If
            Else
                strineff = True
            End If

            ' "Multi License" and "Single License" types are exempt from expiry by evaluation
            ' days.
            If strProductLicenseType = "Multi License" Or strProductLicenseType = "Single License" Then
                strineff = False
            End If

            'Checking valid until date reached
            If gstrValidUntilDate <> "" Then
                ' Applied after the volume exemption, so a reached valid-until date marks any
                ' license type as expired.
                If LicenseManager.IsValidUntilReached(gstrValidUntilDate) Then
                    strineff = True
                End If
            End If

            IsEvalPeriodExpired = strineff
        End Get

    End Property

    Public ReadOnly Property TransactionID() As String
        Get
            Return gstrTransactionID
        End Get
    End Property

    Public ReadOnly Property CustomerEmail() As String
        Get
            Return gstrCustomerEmail
        End Get
    End Property

    Public ReadOnly Property PurchasedDate() As String
        Get
            Return gstrPurchasedDate
        End Get
    End Property

    Public ReadOnly Property IsEvalPeriodStarted() As Boolean
        Get
            ' Starts False. The volume-license branch sets the same False, so only a non-empty
            ' valid-from date for which IsValidFromStarted reports True gives True.
            Dim strineff As Boolean

            'For volume license type, do not check valid from date
            If strProductLicenseType = "Multi License" Or strProductLicenseType = "Single License" Then
                strineff = False
            End If

            If gstrValidFromDate <> "" Then
                If LicenseManager.IsValidFromStarted(gstrValidFromDate) Then
                    strineff = True
                End If
            End If

            IsEvalPeriodStarted = strineff
        End Get
    End Property

    Public ReadOnly Property ValidUntilDisplayName() As String
        Get
            ' Falls back to a fixed label and stores it in the field, so later reads return the
            ' same text.
            If gstrValidUntilDisplayName = "" Then
                gstrValidUntilDisplayName = "Valid Until"
            End If
            Return gstrValidUntilDisplayName
        End Get
    End Property

    Public ReadOnly Property ValidUntilDate() As String
        Get
            Return gstrValidUntilDate
        End Get
    End Property

    Public ReadOnly Property ValidFromDisplayName() As String
        Get
            ' Falls back to a fixed label and stores it in the field, like ValidUntilDisplayName.
            If gstrValidFromDisplayName = "" Then
                gstrValidFromDisplayName = "Valid From"
            End If
            Return gstrValidFromDisplayName
        End Get
    End Property

    Public ReadOnly Property ValidFromDate() As String
        Get
            Return gstrValidFromDate
        End Get
    End Property

    ''' <summary>
    ''' Use to get total days left against valid until date
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRemainingLicensedDays() As Short
        ' Returns the days left until the valid-until date plus 1, or 0 once that date has been
        ' reached. CDate uses the current culture and raises an error on an empty or unparsable
        ' date, and nothing here catches it.
        Dim i As Integer = 0
        Dim lNow As Short       ' calculate left days

        i = Date.Compare(Now, CDate(gstrValidUntilDate))

        If (i < 0) Then
            'get left date from today
            LicenseManager.GetDateDiffValues(gstrValidUntilDate, "NOW_FIRST", lNow, 0, 0, 0, 0)

            ' Counts the end day as remaining, so a day difference of 3 returns 4.
            lNow = CShort(lNow + 1)
        Else
            lNow = 0
        End If

        Return lNow
    End Function

    ''' <summary>
    ''' Use to get unit display name
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UnitDisplayName() As String
        Get
            Return gstrUnitDisplayName
        End Get
    End Property

    ''' <summary>
    ''' Use to get total number of units for the license. For actual usage, please refer CurrentNumberOfUsers property
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TotalNumberOfUnits() As String
        Get
            Return gstrTotalNumberOfUnits
        End Get
    End Property

    ''' <summary>
    ''' Use to set the actual number of unit used from product. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public WriteOnly Property CurrentNumberOfUnits() As Object
        Set(ByVal Value As Object)
            ' Stored only in the shared global; this class never reads it back.
            LicenseManager.gstrCurrentNumberOfUnits = Value
        End Set
    End Property


    Public ReadOnly Property LicenseEdition() As String
        Get
            Return gsLicenseEdition
        End Get
    End Property

    ''' <summary>
    ''' Shows the activation form modally and returns the result that form left in
    ''' gcrRegdReturnValue. It then reloads license info, so ProductShortName and ProductVersion
    ''' must be set before calling it.
    ''' </summary>
    Public Function RegisterProduct() As CReturn
        objFormActivate = New ActivationForm
        objFormActivate.ShowDialog()
        objFormActivate.Close()


        RegisterProduct = LicenseManager.gcrRegdReturnValue
        GetLicenseInfo(3, "USE_CONFIG_FILE", LicenseManager.gstrConfigFileName, LicenseManager.gstrProductShortName, LicenseManager.gstrProductVersion)
    End Function

    ''' <summary>
    ''' Reads every license field from the given source in one GET call into locals. Options 1 and 2
    ''' copy a subset back through the ByRef parameters; any other option, such as the 3 used here,
    ''' fills this instance's fields and gnTotal. szActivationID is assigned in both branches.
    ''' </summary>
    Private Function GetLicenseInfo(ByVal iOption As Short, ByVal strReadFromOption As String, ByVal szConfigFileName As String, ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, Optional ByRef szProductName As String = "", Optional ByRef szMajorVersion As String = "", Optional ByRef szMinorVersion As String = "", Optional ByRef szLicenseType As String = "", Optional ByRef iEvalPeriod As Short = 0, Optional ByRef szActivationID As String = "") As Short
        On Error GoTo ErrHandler

        Dim pszFennodexIniFileName As String = ""
        Dim pszAppDataFolder As String = ""
        Dim pszProductName As String = ""
        Dim szSrcProductAppFolder As String = ""
        Dim lVersionMajor As String = ""
        Dim lVersionMinor As String = ""
        Dim pLicenseTypeMicro As String = ""
        Dim sLicenseTypeMicro As String = ""
        Dim ptypeMicroview As String = ""
        Dim lEvalPeriod As Short
        Dim pTransactionIDMicro As String = ""
        Dim vCustomerNameMicro As String = ""
        Dim vCustomerEmailMicro As String = ""
        Dim szLicenseNumMicro As String = ""
        Dim pPurchasedDateMicro As String = ""
        Dim pValidUntilDateMicro As String = ""
        Dim szActivationIDMicro As String = ""
        Dim pValidFromDateMicro As String = ""
        Dim pValidUntilDisplayNameMicro As String = ""
        Dim pValidFromDisplayNameMicro As String = ""
        Dim vUnitDisplayNameMicro As String = ""
        Dim vTotalNumberOfUnitsMicro As String = ""
        Dim vLicTypeEd1 As String = ""
        'READ'

        LicenseManager.GetORPutLicenseInfo(strReadFromOption, "GET", szConfigFileName, szSrcProductName, szSrcProductVersion, _
                                    pszFennodexIniFileName, pszAppDataFolder, pszProductName, szSrcProductAppFolder, lVersionMajor, lVersionMinor, pLicenseTypeMicro, sLicenseTypeMicro, ptypeMicroview, lEvalPeriod, _
                                    pTransactionIDMicro, vCustomerNameMicro, vCustomerEmailMicro, szLicenseNumMicro, pPurchasedDateMicro, pValidUntilDateMicro, szActivationIDMicro, pValidFromDateMicro _
                                    , pValidUntilDisplayNameMicro, pValidFromDisplayNameMicro, vUnitDisplayNameMicro, vTotalNumberOfUnitsMicro, vLicTypeEd1)

        ' Options 1 and 2 leave this instance untouched, and the caller receives only name,
        ' version, type, activation ID and period.
        If iOption = 1 Or iOption = 2 Then
            szProductName = pszProductName
            szMajorVersion = lVersionMajor
            szMinorVersion = lVersionMinor
            szLicenseType = pLicenseTypeMicro
            szActivationID = szActivationIDMicro
            iEvalPeriod = lEvalPeriod
        Else
            gszZalvaVikFilePath = pszFennodexIniFileName
            gszFENNODEXAppDataPath = pszAppDataFolder
            gszFennodexCmnAppDataPath = szSrcProductAppFolder
            strProductLicenseType = pLicenseTypeMicro
            gstrLicenseDisplayName = sLicenseTypeMicro
            gstrLicenseDescription = ptypeMicroview
            ' Overwrites the period that ReadEvaluationPeriod published, so GetTotalPeriod
            ' reflects whichever ran last.
            LicenseManager.gnTotal = lEvalPeriod
            gstrTransactionID = pTransactionIDMicro
            gstrCustomerName = vCustomerNameMicro
            gstrCustomerEmail = vCustomerEmailMicro
            gszLicenseNumber = szLicenseNumMicro
            gstrPurchasedDate = pPurchasedDateMicro
            gstrValidUntilDate = pValidUntilDateMicro
            szActivationID = szActivationIDMicro
            gstrValidFromDate = pValidFromDateMicro
            gstrValidUntilDisplayName = pValidUntilDisplayNameMicro
            gstrValidFromDisplayName = pValidFromDisplayNameMicro
            gstrUnitDisplayName = vUnitDisplayNameMicro
            gstrTotalNumberOfUnits = vTotalNumberOfUnitsMicro
            gsLicenseEdition = vLicTypeEd1
        End If
' The success path also passes through this label; Err.Number is then 0, so execution simply
' reaches End Function.
ErrHandler:
        If Err.Number > 0 Then
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Public counterpart of GetLicenseInfo with the same GET and the same option split. When
    ''' filling instance fields, it also resets the exceeded flag and the date counters, so the next
    ''' check starts from the dates then in the license file.
    ''' </summary>
    Public Sub UpdateLicenseInfo(ByVal iOption As Short, ByVal strReadFromOption As String, ByVal szConfigFileName As String, ByVal szSrcProductName As String, ByVal szSrcProductVersion As String, Optional ByRef szProductName As String = "", Optional ByRef szMajorVersion As String = "", Optional ByRef szMinorVersion As String = "", Optional ByRef szLicenseType As String = "", Optional ByRef iEvalPeriod As Short = 0, Optional ByRef szActivationID As String = "")
        On Error GoTo ErrHandler

        Dim lEvalPeriod As Short
        Dim pszFennodexIniFileName As String = ""
        Dim pszAppDataFolder As String = ""
        Dim pszProductName As String = ""
        Dim szSrcProductAppFolder As String = ""
        Dim lVersionMajor As String = ""
        Dim lVersionMinor As String = ""
        Dim pLicenseTypeMicro As String = ""
        Dim sLicenseTypeMicro As String = ""
        Dim ptypeMicroview As String = ""
        Dim pTransactionIDMicro As String = ""
        Dim vCustomerNameMicro As String = ""
        Dim vCustomerEmailMicro As String = ""
        Dim szLicenseNumMicro As String = ""
        Dim pPurchasedDateMicro As String = ""
        Dim pValidUntilDateMicro As String = ""
        Dim szActivationIDMicro As String = ""
        Dim pValidFromDateMicro As String = ""
        Dim pValidUntilDisplayNameMicro As String = ""
        Dim pValidFromDisplayNameMicro As String = ""
        Dim vUnitDisplayNameMicro As String = ""
        Dim vTotalNumberOfUnitsMicro As String = ""
        Dim vLicTypeEd1 As String = ""

        LicenseManager.GetORPutLicenseInfo(strReadFromOption, "GET", szConfigFileName, szSrcProductName, szSrcProductVersion, _
                                    pszFennodexIniFileName, pszAppDataFolder, pszProductName, szSrcProductAppFolder, lVersionMajor, lVersionMinor, pLicenseTypeMicro, sLicenseTypeMicro, ptypeMicroview, lEvalPeriod, _
                                    pTransactionIDMicro, vCustomerNameMicro, vCustomerEmailMicro, szLicenseNumMicro, pPurchasedDateMicro, pValidUntilDateMicro, szActivationIDMicro, pValidFromDateMicro _
                                    , pValidUntilDisplayNameMicro, pValidFromDisplayNameMicro, vUnitDisplayNameMicro, vTotalNumberOfUnitsMicro, vLicTypeEd1)

        If iOption = 1 Or iOption = 2 Then
            szProductName = pszProductName
            szMajorVersion = lVersionMajor
            szMinorVersion = lVersionMinor
            szLicenseType = pLicenseTypeMicro
            szActivationID = szActivationIDMicro
            iEvalPeriod = lEvalPeriod
        Else
            gszZalvaVikFilePath = pszFennodexIniFileName
            gszFENNODEXAppDataPath = pszAppDataFolder
            gszFennodexCmnAppDataPath = szSrcProductAppFolder
            strProductLicenseType = pLicenseTypeMicro
            gstrLicenseDisplayName = sLicenseTypeMicro
            gstrLicenseDescription = ptypeMicroview
            LicenseManager.gnTotal = lEvalPeriod
            gstrTransactionID = pTransactionIDMicro
            gstrCustomerName = vCustomerNameMicro
            gstrCustomerEmail = vCustomerEmailMicro
            gszLicenseNumber = szLicenseNumMicro
            gstrPurchasedDate = pPurchasedDateMicro
            gstrValidUntilDate = pValidUntilDateMicro
            szActivationID = szActivationIDMicro
            gstrValidFromDate = pValidFromDateMicro
            gstrValidUntilDisplayName = pValidUntilDisplayNameMicro
            gstrValidFromDisplayName = pValidFromDisplayNameMicro
            gstrUnitDisplayName = vUnitDisplayNameMicro
            gstrTotalNumberOfUnits = vTotalNumberOfUnitsMicro
            gsLicenseEdition = vLicTypeEd1

            ' With ilasdat at 0, the next date read shrinks DateStr back to index 1 through ReDim
            ' Preserve.
            LicenseManager.gbExceed = False 'Re-intialize for SSS
            ilasdat = 0
            lStartDate = 0
        End If
ErrHandler:
        If Err.Number > 0 Then
            Exit Sub
        End If
    End Sub


    ''' <summary>
    ''' Trigger the ActivationComplete event to main application
    ''' to do the buy now process. Pass license type for example finesse, vault or altiris
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub OnActivationComplete()
        ' Handlers attached to ActivationComplete by the host run synchronously here.
        RaiseEvent ActivationComplete()
    End Sub

    ' Add the Activation complete handler so that main application can call any method when user successfully activated the product
    Public Event ActivationComplete()


    ''' <summary>
    ''' Passed through unchanged to the About dialog's constructor by the longer ShowAboutDialog
    ''' overload.
    ''' </summary>
    Public Delegate Sub AppDataFolderChangeCallback(ByVal oldAppDataPath As String, ByVal newAppDataPath As String)

    ''' <summary>
    ''' AppCancel is 0, which is also the value an Evaluation result has before anything assigns it.
    ''' </summary>
    Public Enum CReturn As Integer
        AppCancel = 0
        Appeval = 1
        AppFull = 2
        AppNFRLicense = 3
        AppMultiServer = 4
        AppConsultingLicense = 5
    End Enum

    ''' <summary>
    ''' License Activation Callback function.
    ''' </summary>
    ''' <remarks></remarks>
    Public Delegate Sub LicenseActivatedCallback(ByVal activatedLicenseType As CReturn)

    ''' <summary>
    ''' DocKIT is the default set by Init_Variables; Exchange switches on the activation ID wrapping
    ''' in Evaluation.
    ''' </summary>
    Public Enum ProductInfo As Integer
        DocKIT = 0
        Exchange = 1
    End Enum

    ''' <summary>
    ''' Show the custom about dialog form for the products. This method
    ''' display the product logo, product version, credits, roadmap and registration section of the 
    ''' toolbox.exe. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowAboutDialog(ByVal objOwnerForm As Object, ByVal loadAtStartup As Boolean, ByVal productLogo As Object, ByVal programFilesPath As String, ByVal appDataPath As String)
        Dim dlgAboutDialog As ZalvaVik.Dialogs.AboutDialog
        ' Passes this instance to the dialog, and fills the extra settings of the longer overload
        ' with empty strings, False and Nothing.
        dlgAboutDialog = New ZalvaVik.Dialogs.AboutDialog(Me, loadAtStartup, productLogo, programFilesPath, appDataPath, String.Empty, String.Empty, False, Nothing, Nothing)
        ' Modal with the given owner, so the call returns only after the dialog closes.
        dlgAboutDialog.ShowDialog(objOwnerForm)
        dlgAboutDialog = Nothing
    End Sub

    ''' <summary>
    ''' Show the custom about dialog form for the products. This method
    ''' display the product logo, product version, credits, roadmap and registration section of the 
    ''' toolbox.exe. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowAboutDialog(ByVal objOwnerForm As Object, _
                               ByVal loadAtStartup As Boolean, _
                               ByVal productLogo As Object, _
                               ByVal programFilesPath As String, _
                               ByVal appDataPath As String, _
                               ByVal userDataPath As String, _
                               ByVal appDataFolderName As String, _
                               ByVal showAppDataFolderChangeTooltip As Boolean, _
                               ByVal handler As AppDataFolderChangeCallback, _
                               ByVal licenseActivationHandler As LicenseActivatedCallback)

        Dim dlgAboutDialog As ZalvaVik.Dialogs.AboutDialog
        ' Passes this instance and all settings, including both callbacks, to the dialog, which
        ' shows modally with the given owner.
        dlgAboutDialog = New ZalvaVik.Dialogs.AboutDialog(Me, loadAtStartup, productLogo, programFilesPath, appDataPath, userDataPath, appDataFolderName, showAppDataFolderChangeTooltip, handler, licenseActivationHandler)
        dlgAboutDialog.ShowDialog(objOwnerForm)
        dlgAboutDialog = Nothing
    End Sub

End Class
End Namespace
