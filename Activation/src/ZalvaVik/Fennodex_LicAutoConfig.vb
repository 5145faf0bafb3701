Imports Activation

Namespace ZalvaVik
Public Class Fennodex_LicAutoConfig

    ''' <summary>
    ''' Name of the routine last reached by an error label (ConvertAlphabetToNumeric or
    ''' GeneratePassword set it; ConfigureMechine, GetIDFromCFG and IsItFirstTime clear it), which
    ''' ConfigErr appends to its message as " in &lt;name&gt;" and then keeps with that prefix.
    ''' </summary>
    Private tlmcnsl As String


    Sub New()

    End Sub
    ''' <summary>
    ''' Reads the product's config entry and turns it into a status code: 4 when no licence type is
    ''' stored, 5 when the stored company value is empty or differs from szProductName, 6 when the
    ''' stored MaxUsers value is empty or differs from the major version, 2 for "Multi
    ''' License"/"Single License" or a WORKINGSTATE flag, 0 for YESTRUE and 1 for NOFALSE; any
    ''' runtime error also yields 0.
    ''' </summary>
    Public Function CheckState(ByVal szProductName As String, ByVal szVersion As String) As Int16

        ' Runs before On Error, so a failure while rebuilding the file paths reaches the caller
        ' instead of becoming code 0. Passing the current gszAppPath just re-derives both file
        ' names from it.
        SetAppPath(LicenseManager.gszAppPath)

        On Error GoTo ShallIReturn

        Dim sPassword As String = ""
        Dim sLicenseType As String, MaxUsers As String
        Dim sCompany As String = ""
        MaxUsers = ""
        sLicenseType = ""
        Dim MyVersion As Object

        ' Argument positions matter: slot 7 returns the FIRSTTIME flag that ConfigureMechine and
        ' IsItFirstTime update, slot 8 the company, slot 10 the MaxUsers value and slot 12 the
        ' licence type.
        Call LicenseManager.GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", _
        LicenseManager.gstrConfigFileName, szProductName, szVersion, "", _
        sPassword, sCompany, "", MaxUsers, "", _
        sLicenseType, "", "", 0, "", "", "", "", "", "", "", "", "", "", "", "", "")

        If sLicenseType <> "" Then
            If sCompany <> "" Then
                If szProductName = sCompany Then
                    If MaxUsers <> "" Then
                        ' Only the part before the first dot is compared, so for szVersion "3.1.0"
                        ' the stored MaxUsers value must be "3".
                        MyVersion = Split(szVersion, ".")
                        If UBound(MyVersion) >= 0 Then
                            If MyVersion(0) = MaxUsers Then
                                ' The licence type is tested before the flag, so a multi- or
                                ' single-licence entry returns 2 whatever FIRSTTIME holds.
                                If sLicenseType = "Multi License" Or sLicenseType = "Single License" Then
                                    CheckState = 2
                                    GoTo ShallIReturn
                                End If
                                ' The flag is compared in lower case; a value matching none of the
                                ' three tests falls through to the label with CheckState still at
                                ' its default of 0.
                                If LCase(sPassword) = "yestrue" Then
                                    CheckState = 0
                                    GoTo ShallIReturn
                                End If
                                If LCase(sPassword) = "nofalse" Then
                                    CheckState = 1
                                    GoTo ShallIReturn
                                End If
                                If LCase(sPassword) = "workingstate" Then
                                    CheckState = 2
                                    GoTo ShallIReturn
                                End If
                            Else
                                CheckState = 6
                                GoTo ShallIReturn
                            End If
                        End If
                    Else
                        CheckState = 6
                        GoTo ShallIReturn
                    End If
                Else
                    CheckState = 5
                    GoTo ShallIReturn
                End If
            Else
                CheckState = 5
                GoTo ShallIReturn
            End If
        Else
            CheckState = 4
            GoTo ShallIReturn
        End If

ShallIReturn:
        If Err.Number > 0 Then
            Return 0
        Else
            Return CheckState
        End If
    End Function

    '===================================================================
    '===================================================================

    Public Function ConfigureMechine(ByVal szProductName As String, _
                                     ByVal szVersion As String) _
                                     As Boolean
        ' Writes the computer name into the config entry and then moves the flag from YESTRUE to
        ' NOFALSE; returns True on success, or shows a critical message and returns False.
        On Error GoTo LetMeOut

        'The comp name
        Dim sCompName As String = Environ("COMPUTERNAME")

        ' The computer name goes into argument slot 22, the same slot GetIDFromCFG later reads the
        ' machine ID from.
        Call LicenseManager.GetORPutLicenseInfo("USE_CONFIG_FILE", "PUT", _
            LicenseManager.gstrConfigFileName, szProductName, szVersion, "", _
            "", "", "", "", "", "", "", _
            "", 0, "", "", "", "", "", "", _
            sCompName, "", "", "", "", "", "")

        'now call the getput thingamajig from the function above to "Update"...
        'the entry saying that the software hasn't been used yet... "NOFALSE"
        Call LicenseManager.GetORPutLicenseInfo("USE_CONFIG_FILE", "UPDATE", _
        LicenseManager.gstrConfigFileName, szProductName, szVersion, "FIRSTTIME=YESTRUE", _
        "FIRSTTIME=NOFALSE", "", "", "", "", "", _
        "", "", 0, "", "", "", "", "", _
        "", "", "", "", "", "", "", "")
' Reached on success as well as on error; clearing tlmcnsl means the failure message carries no "
' in <routine>" suffix.
LetMeOut:
        'Exit the function and nothing more...
        tlmcnsl = ""
        If Err.Number > 0 Then
            ConfigErr("System has not been configured properly", "CM", MsgBoxStyle.Critical)
            Return False
        End If

        ConfigureMechine = True

    End Function
    ''' <summary>
    ''' Builds a digit string by mapping each letter, case-insensitively, to one digit; characters
    ''' outside the table are skipped, so the result can be shorter than the input. For example
    ''' "Cab" gives c→0, a→1, b→4, i.e. "014". Returns "" on error.
    ''' </summary>
    Private Function ConvertAlphabetToNumeric(ByVal sbpasswd As String) As Object
        Dim iLoop As Int16
        Dim iTempMum As String = ""

        On Error GoTo GoOutOnError

        For iLoop = 1 To Len(sbpasswd)
            Select Case LCase(Mid(sbpasswd, iLoop, 1))
                Case "m", "c", "y"
                    iTempMum = iTempMum & "0"
                Case "a", "f", "u"
                    iTempMum = iTempMum & "1"
                Case "n", "g", "t"
                    iTempMum = iTempMum & "2"
                Case "i", "d", "q"
                    iTempMum = iTempMum & "3"
                Case "v", "b", "o"
                    iTempMum = iTempMum & "4"
                Case "s", "z", "l"
                    iTempMum = iTempMum & "5"
                Case "r", "j"
                    iTempMum = iTempMum & "6"
                Case "e", "w"
                    iTempMum = iTempMum & "7"
                Case "h", "x"
                    iTempMum = iTempMum & "8"
                Case "k", "p"
                    iTempMum = iTempMum & "9"
            End Select
        Next iLoop

        ConvertAlphabetToNumeric = iTempMum

GoOutOnError:
        ' Set on every exit path, not only after an error.
        tlmcnsl = "ConvertAlphabetToNumeric"
        If Err.Number > 0 Then
            Return ""
        End If

        Return ConvertAlphabetToNumeric

    End Function
    ''' <summary>
    ''' Derives the expected activation password from a machine ID. Characters 1, 3, 5, 7 and 9 are
    ''' taken (Mid yields "" past the end, so short IDs give fewer), turned into digits, each digit
    ''' into a letter, and each upper-cased letter into its decimal character code. Finally the last
    ''' character is moved to the front and the original first and last are dropped. For digits
    ''' "014": letters "vgm", codes "867177", result "7" &amp; "6717" = "76717".
    ''' </summary>
    Private Function GeneratePassword(ByVal sActivePassword As String) As String
        Dim iCounter As Int16
        Dim sTempPasswd As String
        Dim nBufferNum As String = ""
        Dim sSecondPasswd As String
        Dim sBuffer As Object

        nBufferNum = Mid(sActivePassword, 1, 1) & Mid(sActivePassword, 3, 1) & Mid(sActivePassword, 5, 1) & Mid(sActivePassword, 7, 1) & Mid(sActivePassword, 9, 1)
        ' Runs before On Error is set. This is safe in practice because ConvertAlphabetToNumeric
        ' traps its own errors and returns "" on failure.
        sBuffer = ConvertAlphabetToNumeric(nBufferNum)

        On Error GoTo GeneratePasswordErr

        sTempPasswd = ""
        sSecondPasswd = ""
        For iCounter = 1 To Len(CStr(sBuffer))
            ' sBuffer holds only digits, so each CShort yields a value from 0 to 9 and one of the
            ' cases always matches.
            Select Case CShort(Mid(CStr(sBuffer), iCounter, 1))
                Case 0
                    sTempPasswd = sTempPasswd & "v"
                Case 1
                    sTempPasswd = sTempPasswd & "g"
                Case 2
                    sTempPasswd = sTempPasswd & "o"
                Case 3
                    sTempPasswd = sTempPasswd & "u"
                Case 4
                    sTempPasswd = sTempPasswd & "m"
                Case 5
                    sTempPasswd = sTempPasswd & "a"
                Case 6
                    sTempPasswd = sTempPasswd & "n"
                Case 7
                    sTempPasswd = sTempPasswd & "s"
                Case 8
                    sTempPasswd = sTempPasswd & "r"
                Case 9
                    sTempPasswd = sTempPasswd & "i"
            End Select
        Next iCounter

        For iCounter = 1 To Len(sTempPasswd)
            sSecondPasswd = sSecondPasswd & Asc(UCase(Mid(sTempPasswd, iCounter, 1)))
        Next iCounter

        ' If sSecondPasswd has fewer than two characters, the length passed to Mid is negative and
        ' raises an error, so an empty or letter-free ID makes the function return "".
        sSecondPasswd = Right(sSecondPasswd, 1) & Mid(sSecondPasswd, 2, Len(sSecondPasswd) - 2)

        'the generated password
        GeneratePassword = sSecondPasswd

GeneratePasswordErr:
        tlmcnsl = "GeneratePassword"
        If Err.Number > 0 Then
            GeneratePassword = ""
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Returns the machine ID stored in argument slot 22 of the product's config entry (the slot
    ''' ConfigureMechine fills with the computer name), or "" on error.
    ''' </summary>
    Public Function GetIDFromCFG(ByVal szProductName As String, ByVal szVersion As String) As String
        On Error GoTo LetMeOut

        'The comp name
        Dim sCompName As String = ""
        GetIDFromCFG = ""

        Call LicenseManager.GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", LicenseManager.gstrConfigFileName, szProductName, _
                                  szVersion, "", "", "", "", "", "", "", "", "", _
                                  0, "", "", "", "", "", "", _
                                  GetIDFromCFG, "", "", "", "", "", "")

LetMeOut:
        tlmcnsl = ""
        If Err.Number > 0 Then
            GetIDFromCFG = ""
            Exit Function
        End If

    End Function

    'auxiliary function
    Private Function ConfigErr(ByVal ErrMsg As String, Optional ByRef szother As String = "", Optional ByRef bstyle As MsgBoxStyle = MsgBoxStyle.OkOnly) As Int16

        ' Mutates the field itself, so calling ConfigErr twice without clearing tlmcnsl repeats
        ' the " in " prefix.
        If Len(tlmcnsl) > 0 Then
            tlmcnsl = " in " & tlmcnsl
        End If

        ' Shows ErrMsg plus the routine suffix, using szother as the box title and bstyle as the
        ' style where given, and returns the button result as Int16.
        If IsNothing(bstyle) And IsNothing(szother) Then
            ConfigErr = MsgBox(ErrMsg & tlmcnsl)
        ElseIf IsNothing(bstyle) And Not IsNothing(szother) Then
            ConfigErr = MsgBox(ErrMsg & tlmcnsl, , szother)
        ElseIf Not IsNothing(bstyle) And IsNothing(szother) Then
            ConfigErr = MsgBox(ErrMsg & tlmcnsl, bstyle)
        Else
            ConfigErr = MsgBox(ErrMsg & tlmcnsl, bstyle, szother)
        End If

    End Function
    ''' <summary>
    ''' Shared setup for every other method here: it fixes the global config and activation-info
    ''' file paths that all the GET/PUT/UPDATE calls use. An empty path leaves the previous paths
    ''' untouched. Exactly one backslash is placed between folder and file name, so "C:\App" and
    ''' "C:\App\" both give "C:\App\" followed by the file name.
    ''' </summary>
    Public Sub SetAppPath(ByVal szAppPath As String)

        If szAppPath = "" Then Exit Sub
        If Right(szAppPath, 1) <> "\" Then
            LicenseManager.gstrConfigFileName = szAppPath & "\" & LicenseManager.strConfigFileName
            LicenseManager.gstrActivateInfoFileName = szAppPath & "\" & LicenseManager.strActInfoFileName
        Else
            LicenseManager.gstrConfigFileName = szAppPath & LicenseManager.strConfigFileName
            LicenseManager.gstrActivateInfoFileName = szAppPath & LicenseManager.strActInfoFileName
        End If
        LicenseManager.gszAppPath = szAppPath

    End Sub
    ''' <summary>
    ''' Drives activation from the stored FIRSTTIME flag. YESTRUE first records the machine via
    ''' ConfigureMechine, and both YESTRUE and NOFALSE then show the activation form. A password
    ''' matching GeneratePassword of the stored ID sets the flag to WORKINGSTATE and returns False.
    ''' WORKINGSTATE returns False at once. A rejection, a wrong password, a missing config file or
    ''' any error returns True.
    ''' </summary>
    Public Function IsItFirstTime(ByVal szProductName As String, ByVal szVersion As String, ByVal szPath As String) As Boolean
        Dim iResult As Int32
        SetAppPath(szPath)
        On Error GoTo a_msg_err_line_once

        Dim frmActivate As New ActivationForm
        Dim szCompCode As String, MyFirstTime As String
        ' Pre-sized 255-character buffer that receives the flag from slot 7 of the config entry.
        Dim sErrNo As String = Space(255)

        If System.IO.File.Exists(LicenseManager.gstrConfigFileName) = True Then
            Call LicenseManager.GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", LicenseManager.gstrConfigFileName, szProductName, szVersion, "", _
                                      sErrNo, "", "", "", "", "", "", "", 0, "", "", "", "", "", _
                                      "", "", "", "", "", "", "", "")
        Else
            'Critical error: the lic file was not found
            Error 100
        End If

        If iResult > 0 Then
            MyFirstTime = LicenseManager.Deentinf(1, Left(sErrNo, iResult))
        Else
            'Critical error: the pas file was not found
            Error 100
        End If

        If LCase(MyFirstTime) = "yestrue" Then
            ConfigureMechine(szProductName, szVersion)
            IsItFirstTime = True 'yes it is
            If LicenseManager.iProductCode = Fennodex_LicEvaluation.ProductInfo.Exchange Then
                szCompCode = GetIDFromCFG(szProductName, szVersion)
                ' For the Exchange product the displayed ID has its first and last characters
                ' doubled, e.g. "AB12" is shown as "AAB122"; the password is still checked against
                ' the undoubled ID.
                frmActivate.lblPID.Text = (Left(szCompCode, 1) & szCompCode & Right(szCompCode, 1))
            Else
                frmActivate.lblPID.Text = GetIDFromCFG(szProductName, szVersion)
            End If
            frmActivate.ShowDialog()

            ' bPasswordOk and szPassword are set by the activation form after ShowDialog returns;
            ' if bPasswordOk is False the user rejected the dialog.
            If LicenseManager.bPasswordOk = True Then
                If GeneratePassword(GetIDFromCFG(szProductName, szVersion)) = LicenseManager.szPassword Then
                    'change the flag stating that it has been already registered
                    Call LicenseManager.GetORPutLicenseInfo("USE_CONFIG_FILE", "UPDATE", LicenseManager.gstrConfigFileName, szProductName, _
                                              szVersion, "FIRSTTIME=YESTRUE", "FIRSTTIME=WORKINGSTATE", "", "", _
                                              "", "", "", "", "", 0, "", "", "", "", "", "", "", "", "", _
                                              "", "", "", "")
                    IsItFirstTime = False
                Else
                    tlmcnsl = ""
                    ' tlmcnsl is cleared first so the warning shows only "Invalid Password",
                    ' without a routine suffix.
                    Call ConfigErr("Invalid Password", "Warning", MsgBoxStyle.Critical)
                    IsItFirstTime = True
                End If
            Else 'reject clicked..
                IsItFirstTime = True
            End If

        ElseIf LCase(MyFirstTime) = "nofalse" Then
            If LicenseManager.iProductCode = Fennodex_LicEvaluation.ProductInfo.Exchange Then
                szCompCode = GetIDFromCFG(szProductName, szVersion)
                frmActivate.lblPID.Text = (Left(szCompCode, 1) & szCompCode & Right(szCompCode, 1))
            Else
                frmActivate.lblPID.Text = GetIDFromCFG(szProductName, szVersion)
            End If

            frmActivate.ShowDialog()
            If LicenseManager.bPasswordOk = True Then
                If GeneratePassword(GetIDFromCFG(szProductName, szVersion)) = LicenseManager.szPassword Then
                    'change the flag stating that it has been already registered
                    Call LicenseManager.GetORPutLicenseInfo("USE_CONFIG_FILE", "UPDATE", LicenseManager.gstrConfigFileName, szProductName, _
                                              szVersion, "FIRSTTIME=NOFALSE", "FIRSTTIME=WORKINGSTATE", "", "", _
                                              "", "", "", "", "", 0, "", "", "", "", "", "", "", "", "", _
                                              "", "", "", "")
                    IsItFirstTime = False
                Else
                    tlmcnsl = ""
                    Call ConfigErr("Invalid Password", "Warning", MsgBoxStyle.Critical)
                    IsItFirstTime = True
                End If
            Else 'reject clicked..
                IsItFirstTime = True
            End If

        ElseIf LCase(MyFirstTime) = "workingstate" Then
            ' A flag matching none of the three branches leaves IsItFirstTime at its default of
            ' False.
            IsItFirstTime = False 'NO NOT FIRST TIME NOW
        End If

a_msg_err_line_once:
        ' Reached on every path, so the form reference is released whether or not activation
        ' succeeded.
        frmActivate = Nothing

        If Err.Number > 0 Then
            Return True
        Else
            Return IsItFirstTime
        End If
    End Function
End Class
End Namespace
