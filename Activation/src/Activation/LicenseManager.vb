Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.VisualBasic.Compatibility
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Environment
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.Text
Imports System.Net.Dns
Imports System.Net.NetworkInformation
Imports System.Windows.Forms

Namespace Activation
Module LicenseManager

    Public gbOkFlag, gbActivateFullVersion, gbDateFlag As Boolean
    Public gnStart, gnTotal As Short
    Public gbExceed As Boolean
    Public gstrLicenseFileName As String
    ''' <summary>
    ''' Application folder exactly as passed to SetAppPath_common, which changes it only for a
    ''' non-empty path. MakeUnRegnToReg_common always appends a backslash and strLicenseFile to it.
    ''' </summary>
    Public gszAppPath As String
    Public gszActivationID As String
    ''' <summary>
    ''' Full path that SetAppPath_common builds from the application folder and strActInfoFileName;
    ''' it is left unchanged when that routine gets an empty folder.
    ''' </summary>
    Public gstrActivateInfoFileName As String
    ''' <summary>
    ''' Full path of the installed config file, built by SetAppPath_common. GetIDFromCFG_common and
    ''' ActivateProduct_common read it, and MakeUnRegnToReg_common overwrites it, so
    ''' SetAppPath_common must run before any of them or they work with an empty path.
    ''' </summary>
    Public gstrConfigFileName As String
    Public bPasswordOk As Boolean
    Public szPassword As String

    Public strPurchaseUrl As String

    'The values below (for the following 3 fields) should match the name of the file provided with the product and not that of file created by the license manager.
    Public strConfigFileName As String
    ''' <summary>
    ''' Bare file name joined onto the application folder by SetAppPath_common to form
    ''' gstrActivateInfoFileName.
    ''' </summary>
    Public strActInfoFileName As String
    ''' <summary>
    ''' Bare file name of the limit record that MakeUnRegnToReg_common writes when its limit flag is
    ''' 1; it is joined to gszAppPath with a backslash.
    ''' </summary>
    Public strLicenseFile As String

    'These are passed as parameters to license setup routines
    Public iProductCode As ZalvaVik.Fennodex_LicEvaluation.ProductInfo
    ''' <summary>
    ''' Used as the caption or title of every message box shown by this module, so it should be set
    ''' before activation runs.
    ''' </summary>
    Public gstrProductLongName As String
    Public gstrProductShortName As String
    Public gstrProductVersion As String
    ''' <summary>
    ''' ActivateProduct_common sets this to its LicenseMode result, cast to CReturn, on both of its
    ''' return paths. That includes the early return taken when the valid-from date lies in the
    ''' future.
    ''' </summary>
    Public gcrRegdReturnValue As ZalvaVik.Fennodex_LicEvaluation.CReturn
    ''' <summary>
    ''' Appended directly to the license folder path with no separator added. The folder text (or
    ''' this name) must therefore supply the backslash, for example "C:\Keys\" plus "app.lic".
    ''' </summary>
    Public gstrProductDestConfigFileName As String
    Public gstrProductLicenseType As String
    Public gstrCurrentNumberOfUnits As String
    Public gstrCopyright As String
    ''' <summary>
    ''' Invoked by ActivateProduct_common with the final mode whenever product name and major
    ''' version match. It is skipped when it is Nothing.
    ''' </summary>
    Public gobjLicenseActivationHandler As ZalvaVik.Fennodex_LicEvaluation.LicenseActivatedCallback

    ''' <summary>
    ''' Results of GetEvalFlag_common and ActivateProduct_common. AppCancel (0) is also what callers
    ''' get when a license type string matches no case, because the function result then keeps its
    ''' default.
    ''' </summary>
    Public Enum LicenseMode As Integer
        AppCancel = 0
        Appeval = 1
        AppFull = 2
        AppNFRLicense = 3
        AppMultiServer = 4
        AppConsultingLicense = 5
    End Enum

    ''' <summary>
    ''' Laid out field by field as 32-bit integers and passed ByRef to SHBrowseForFolder.
    ''' ActivateDlg sets only the owner window and flags, so the other fields stay zero.
    ''' </summary>
    Private Structure BrowseInfo
        Public hWndOwner As Integer
        Public pIDLRoot As Integer
        Public pszDisplayName As Integer
        Public lpszTitle As Integer
        Public ulFlags As Integer
        Public lpfnCallback As Integer
        Public lParam As Integer
        Public iImage As Integer
    End Structure

    ''' <summary>
    ''' Selector for GetDiffNameFormatForComputer. Only ComputerNameNetBIOS and
    ''' ComputerNameDnsFullyQualified produce a name there; every other member yields an empty
    ''' string.
    ''' </summary>
    Public Enum ComputerNameFormat As Integer
        ComputerNameNetBIOS = 0
        ComputerNameDnsHostname = 1
        ComputerNameDnsDomain = 2
        ComputerNameDnsFullyQualified = 3
        ComputerNamePhysicalNetBIOS = 4
        ComputerNamePhysicalDnsHostname = 5
        ComputerNamePhysicalDnsDomain = 6
        ComputerNamePhysicalDnsFullyQualified = 7
        ComputerNameMax = 8
    End Enum

    ''' <summary>
    ''' The file routines below use the literal file number 1 throughout, so only one file can be
    ''' open through them at a time. Each routine closes number 1 before reopening it.
    ''' </summary>
    Private Const DefaultFileNumber As Short = 1

    Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hwnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    Private Declare Sub CoTaskMemFree Lib "ole32.dll" (ByVal pv As Integer)
    Private Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpBrowseInfo As BrowseInfo) As Integer
    ''' <summary>
    ''' Fills the caller-supplied string buffer with the folder path for a shell item ID list.
    ''' ActivateDlg sizes that buffer to MaxPath characters first.
    ''' </summary>
    Private Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidl As Integer, ByVal pszPath As String) As Integer
    ''' <summary>
    ''' Writes a locale string plus a terminating null into the supplied buffer of cchData
    ''' characters. Callers then strip it with LPSTRToVBString.
    ''' </summary>
    Private Declare Function GetLocaleInfoA Lib "kernel32" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String, ByVal cchData As Integer) As Integer

    ''' <summary>
    ''' Buffer length in characters for the folder path returned by SHGetPathFromIDList.
    ''' </summary>
    Private MaxPath As Short = 260
    ''' <summary>
    ''' Field separator inside every decrypted license record. Records are split on it when read and
    ''' joined with it when written, so values must not contain this character.
    ''' </summary>
    Public LICENSEINFO_SEPARATOR As String = "|"
    ''' <summary>
    ''' Passed to GetLocaleInfoA as the LCType that fetches the user's date separator. LocaleSTime
    ''' fetches the time separator, and LocaleUserDefault selects the user's locale.
    ''' </summary>
    Private LocaleSDate As Short = 29
    Private LocaleSTime As Short = 30
    Private LocaleUserDefault As Short = 1024

    ''' <summary>
    ''' Shows the shell folder picker owned by hWindow and returns the chosen folder path, or ""
    ''' when the user cancels.
    ''' </summary>
    Public Function ActivateDlg(ByRef hWindow As Integer) As String
        Dim nIStart As Short
        Dim hNewIDL As Integer
        Dim szFolder As String = ""
        Dim tBrowse As BrowseInfo

        tBrowse.hWndOwner = hWindow
        tBrowse.ulFlags = 1
        hNewIDL = SHBrowseForFolder(tBrowse)
        ' A zero item ID list means the dialog was cancelled, and szFolder then stays "".
        If hNewIDL Then
            ' Pre-fills MaxPath null characters so the API has room to write the path and the end
            ' of the path can be found afterwards.
            szFolder = New String(Chr(0), MaxPath)
            SHGetPathFromIDList(hNewIDL, szFolder)
            ' The ID list is released only after the path has been extracted from it.
            CoTaskMemFree(hNewIDL)
            ' Cuts at the first null. For example, "C:\Keys" followed by nulls gives nIStart 8, so
            ' Left keeps 7 characters, "C:\Keys". A buffer with no null is returned whole.
            nIStart = InStr(szFolder, Chr(0))
            If nIStart Then szFolder = Microsoft.VisualBasic.Left(szFolder, nIStart - 1)
        End If
        ActivateDlg = szFolder
    End Function

    ''' <summary>
    ''' Encrypts or decrypts a whole license record with a TripleDesCipher built from the key and IV
    ''' strings returned by GetHomeServer. Any nonzero iMode decrypts and 0 encrypts; callers pass 1
    ''' when reading files and 0 when writing them. Because key and IV never vary, any text written
    ''' through this function can be read back by it.
    ''' </summary>
    Public Function Deentinf(ByVal iMode As Integer, ByVal strInputVal As String) As String
        Dim strKey As String = ""
        Dim strsr As String = ""
        GetHomeServer(strKey, strsr)
        Dim codeKey() As Byte
        Dim ASCEnc As New System.Text.UTF8Encoding
        ' UTF-8 turns each ASCII character into one byte, so the byte length equals the character
        ' length of the key text; the cipher receives whatever length results.
        codeKey = ASCEnc.GetBytes(strKey)
        Dim IVEnc() As Byte
        Dim objIVEnc As New System.Text.UTF8Encoding
        IVEnc = objIVEnc.GetBytes(strsr)


        Dim objDE As New TripleDesCipher(codeKey, IVEnc)
        Dim strDestEnt As String
        If iMode Then
            strDestEnt = objDE.Decrypt(strInputVal)
        Else
            strDestEnt = objDE.Encrypt(strInputVal)
        End If
        objDE = Nothing

        Deentinf = strDestEnt

    End Function

    ''' <summary>
    ''' Returns the fixed key text and IV text through its ByRef parameters. Each call yields the
    ''' same pair, which is what lets Deentinf reverse its own output.
    ''' </summary>
    Public Sub GetHomeServer(ByRef keysr As String, ByRef insr As String)
        keysr = "KEY_PLACEHOLDER_24_BYTES"
        insr = "IV_8BYTE"
    End Sub

    ''' <summary>
    ''' Reads or rewrites a license record. strReadFromOption selects the source:
    ''' "USE_CONFIG_PASSWORD" treats szConfigFileName as encrypted text, while "USE_LICENSE_FILE"
    ''' and "USE_CONFIG_FILE" read the file at that path. strGetORPutOption selects the action:
    ''' "GET" copies parsed fields into the ByRef outputs, while "PUT" and "UPDATE" rewrite the file
    ''' with an extra segment or a replaced one. Results travel only through ByRef parameters; the
    ''' Short return value is never assigned and stays 0.
    ''' </summary>
    Public Function GetORPutLicenseInfo(ByVal strReadFromOption As String, ByVal strGetORPutOption As String, _
                                        ByVal szConfigFileName As String, ByVal szSrcProductName As String, _
                                        ByVal szSrcProductVersion As String, ByRef strIOOriginal As String, _
                                        ByRef strIOFirstTime As String, ByRef strIOProductName As String, _
                                        ByRef strIOProductVersion As String, ByRef strIOProductMajorVersion As String, _
                                        ByRef strIOProductMinorVersion As String, ByRef strIOLicenseType As String, _
                                        ByRef strIOLicenseDispName As String, ByRef strIOLicenseDesc As String, _
                                        ByRef iIOEvalPeriod As Short, ByRef strIOTransactionID As String, _
                                        ByRef strIOCustomerName As String, ByRef strIOCustomerEmail As String, _
                                        ByRef strIONumLicense As String, _
                                        ByRef strIOPurchasedOn As String, ByRef strIOValidUntil As String, _
                                        ByRef strIOActivationID As String, ByRef strIOValidFrom As String, _
                                        ByRef strIOValidUntilDisplayName As String, ByRef strIOValidFromDisplayName As String, _
                                        ByRef strIOUnitDisplayName As String, ByRef strIONumberOfUnits As String, _
                                        ByRef strIOLicenseEdition As String) As Short

        ' Any runtime error jumps to getErr and leaves the function. The ByRef outputs are
        ' assigned only near the end, so after an error the caller keeps its own values.
        On Error GoTo getErr

        Dim strOriginal, strFirstTime, strLine, strProductName, strProductVersion As String
        Dim strProductMajorVer, strProductMinorVer, strLicenseType, strNumLicense, strPurchasedOn As String
        Dim strActivationID, strValidFrom, strValidUntil, strValidUntilDisp, strValidFromDisp As String
        Dim strUnitDispName, strNumberOfUnits, strLicenseEdition As String

        Dim strEncLicenseKey As String
        Dim strLineEntered As String
        Dim dbg_strLicenseProductVer As String
        Dim dbg_strLicenseProdReg As String

        Dim lIterator As Short
        Dim iEvalPeriod As Short
        Dim strLicenseDispName, strLicenseDesc, strTransactionID As String
        Dim strCustomerName, strCustomerEmail As String


        Dim dbg_strLicenseKey As String
        Dim strLicenseKey As String

        Dim arrSplittedString As Object
        Dim lLowerBound, lUpperBound As Short

        dbg_strLicenseKey = ""
        dbg_strLicenseProductVer = ""
        dbg_strLicenseProdReg = ""

        strOriginal = ""
        strFirstTime = ""

        strProductName = ""
        strProductVersion = ""
        strProductMajorVer = ""
        strProductMinorVer = ""
        strLicenseType = ""
        iEvalPeriod = Nothing
        strLicenseDispName = ""
        strLicenseDesc = ""
        strTransactionID = ""
        strCustomerName = ""
        strCustomerEmail = ""
        strNumLicense = ""
        strPurchasedOn = ""
        strValidUntil = ""
        strActivationID = ""
        strValidFrom = ""
        strValidUntilDisp = ""
        strValidFromDisp = ""
        strUnitDispName = ""
        strNumberOfUnits = ""
        strLicenseEdition = ""

        strEncLicenseKey = ""
        strLineEntered = ""
        strLicenseKey = ""


        ' In this mode the parameter holds the encrypted key text itself, not a path. It is
        ' decrypted directly and no file is opened.
        If strReadFromOption = "USE_CONFIG_PASSWORD" Then
            strEncLicenseKey = Deentinf(1, szConfigFileName)

            arrSplittedString = Split(strEncLicenseKey, LICENSEINFO_SEPARATOR)

            lLowerBound = LBound(arrSplittedString)
            lUpperBound = UBound(arrSplittedString)




            ' Each tag is tested with its own If rather than ElseIf, and empty values are not
            ' skipped, so a later segment carrying the same tag overwrites an earlier one. Values
            ' here are not trimmed.
            For lIterator = lLowerBound To lUpperBound
                strLine = ""
                strLine = arrSplittedString(lIterator)

                If strLine <> "" Then

                    ' The value is taken from just after the tag's length. For "LICENSETYPE=Single
                    ' License", Mid from 13 gives "Single License". This assumes the tag opens the
                    ' segment.
                    If InStr(strLine, "PRODUCTNAME=") Then
                        strProductName = Mid$(strLine, Len("PRODUCTNAME=") + 1)
                    End If
                    If InStr(strLine, "PRODUCTMAJORVERSION=") Then
                        strProductMajorVer = Mid$(strLine, Len("PRODUCTMAJORVERSION=") + 1)
                    End If
                    If InStr(strLine, "PRODUCTMINORVERSION=") Then
                        strProductMinorVer = Mid$(strLine, Len("PRODUCTMINORVERSION=") + 1)
                    End If
                    If InStr(strLine, "LICENSETYPE=") Then
                        strLicenseType = Mid$(strLine, Len("LICENSETYPE=") + 1)
                    End If
                    If InStr(strLine, "EVALUATIONPERIOD=") Then
                        ' A non-numeric period raises a conversion error. That error jumps to
                        ' getErr, so no output is assigned at all.
                        iEvalPeriod = CType(Mid$(strLine, Len("EVALUATIONPERIOD=") + 1), Short)
                    End If
                    If InStr(strLine, "ACTIVATIONID=") Then
                        strActivationID = Mid$(strLine, Len("ACTIVATIONID=") + 1)
                    End If
                    ' Substring at "VALIDFROM=".Length (10, zero-based) is the same cut as Mid
                    ' from position 11.
                    If strLine.Contains("VALIDFROM=") Then
                        strValidFrom = strLine.Substring("VALIDFROM=".Length)
                    End If
                End If
            Next lIterator
        Else
            ' A missing license file is created empty by opening it for Append. The read loop then
            ' ends at once and an empty string is decrypted.
            If strReadFromOption = "USE_LICENSE_FILE" Then
                If Not File.Exists(szConfigFileName) Then
                    FileOpen(1, szConfigFileName, OpenMode.Append)
                Else
                    FileOpen(1, szConfigFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
                End If
            Else
                ' For any other option, such as "USE_CONFIG_FILE", a missing file ends the
                ' function immediately, and the caller's output variables stay as they were.
                If Not File.Exists(szConfigFileName) Then
                    Exit Function
                End If
                FileOpen(1, szConfigFileName, OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
            End If
            ' Lines are concatenated with no break between them. This matches the writer below,
            ' which emits the whole encrypted record with a single PrintLine.
            While Not EOF(1)
                strLineEntered = LineInput(1)
                strEncLicenseKey = strEncLicenseKey & strLineEntered
                strLineEntered = ""
            End While
            FileClose(1)


            ' The decrypted record is a list of TAG=value segments separated by
            ' LICENSEINFO_SEPARATOR.
            strLicenseKey = Deentinf(1, strEncLicenseKey)

            ' Only GET parses the record. PUT and UPDATE keep strLicenseKey as the decrypted text
            ' they will modify and write back.
            If strGetORPutOption = "GET" Then
                arrSplittedString = Split(strLicenseKey, LICENSEINFO_SEPARATOR)

                lLowerBound = LBound(arrSplittedString)
                lUpperBound = UBound(arrSplittedString)
                ' The ElseIf chain lets each segment feed at most one field, chosen by the first
                ' tag in the chain that InStr finds anywhere in it. ORIGINAL, FIRSTTIME and
                ' PRODUCTNAME keep their first non-empty value; the other fields keep their last
                ' non-empty value. No segment feeds strProductVersion or strTransactionID, so GET
                ' always returns them empty.
                For lIterator = lLowerBound To lUpperBound
                    strLine = arrSplittedString(lIterator)

                    If InStr(strLine, "ORIGINAL=") Then
                        strLine = Mid$(strLine, 11, Len(strLine) - 10)
                        If (strLine <> "") And (strOriginal = "") Then
                            strOriginal = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "FIRSTTIME=")) Then
                        strLine = Mid$(strLine, 11, Len(strLine) - 10)
                        If (strLine <> "") And (strFirstTime = "") Then
                            strFirstTime = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "PRODUCTNAME=")) Then
                        strLine = Mid$(strLine, 13, Len(strLine) - 12)
                        If (strLine <> "") And (strProductName = "") Then
                            strProductName = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "PRODUCTMAJORVERSION=")) Then
                        ' Start 21 skips the 20-character tag "PRODUCTMAJORVERSION=". The length
                        ' argument Len - 20 takes the rest of the segment.
                        strLine = Mid$(strLine, 21, Len(strLine) - 20)
                        If (strLine <> "") Then
                            strProductMajorVer = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "PRODUCTMINORVERSION=")) Then
                        strLine = Mid$(strLine, 21, Len(strLine) - 20)
                        If (strLine <> "") Then
                            strProductMinorVer = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "LICENSETYPE=")) Then
                        strLine = Mid$(strLine, 13, Len(strLine) - 12)
                        If (strLine <> "") Then
                            strLicenseType = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "LICENSEDISPNAME=")) Then
                        strLine = Mid$(strLine, 17, Len(strLine) - 16)
                        If (strLine <> "") Then
                            strLicenseDispName = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "LICENSEDESC=")) Then
                        strLine = Mid$(strLine, 13, Len(strLine) - 12)
                        If (strLine <> "") Then
                            strLicenseDesc = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "EVALUATIONPERIOD=")) Then
                        strLine = Mid$(strLine, 18, Len(strLine) - 17)
                        If (strLine <> "") Then
                            ' A non-numeric period raises a conversion error here, which exits
                            ' through getErr before any output is assigned.
                            iEvalPeriod = CType(Trim$(strLine), Short)
                        End If
                    ElseIf (InStr(strLine, "CUSTOMERNAME=")) Then
                        strLine = Mid$(strLine, 14, Len(strLine) - 13)
                        If (strLine <> "") Then
                            strCustomerName = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "CUSTOMEREMAIL=")) Then
                        strLine = Mid$(strLine, 15, Len(strLine) - 14)
                        If (strLine <> "") Then
                            strCustomerEmail = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "NUMLICENSE=")) Then
                        strLine = Mid$(strLine, 12, Len(strLine) - 11)
                        If (strLine <> "") Then
                            strNumLicense = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "PURCHASEDON=")) Then
                        strLine = Mid$(strLine, 13, Len(strLine) - 12)
                        If (strLine <> "") Then
                            strPurchasedOn = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "VALIDUNTIL=")) Then
                        strLine = Mid$(strLine, 12, Len(strLine) - 11)
                        If (strLine <> "") Then
                            strValidUntil = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "ACTIVATIONID=")) Then
                        strLine = Mid$(strLine, 14, Len(strLine) - 13)
                        If (strLine <> "") Then
                            strActivationID = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "VALIDFROM=")) Then
                        strLine = Mid$(strLine, 11, Len(strLine) - 10)
                        If (strLine <> "") Then
                            strValidFrom = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "VALIDUNTILDISPLAYNAME=")) Then
                        strLine = Mid$(strLine, 23, Len(strLine) - 22)
                        If (strLine <> "") Then
                            strValidUntilDisp = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "VALIDFROMDISPLAYNAME=")) Then
                        strLine = Mid$(strLine, 22, Len(strLine) - 21)
                        If (strLine <> "") Then
                            strValidFromDisp = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "UNITDISPLAYNAME=")) Then
                        strLine = Mid$(strLine, 17, Len(strLine) - 16)
                        If (strLine <> "") Then
                            strUnitDispName = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "NUMUNITS=")) Then
                        ' Worked case: "NUMUNITS=250" has length 12, so Mid(…, 10, 3) returns
                        ' "250", which Trim leaves unchanged.
                        strLine = Mid$(strLine, 10, Len(strLine) - 9)
                        If (strLine <> "") Then
                            strNumberOfUnits = Trim$(strLine)
                        End If
                    ElseIf (InStr(strLine, "LICENSEEDITION=")) Then
                        strLine = Mid$(strLine, 16, Len(strLine) - 15)
                        If (strLine <> "") Then
                            strLicenseEdition = Trim$(strLine)
                        End If
                    End If
                    ' Cleared so the next pass starts with an empty segment.
                    strLine = ""
                Next lIterator
            End If
        End If

        'Assign the values to the output variables passed to this function
        If strGetORPutOption = "GET" Then
            ' Outputs are copied only for GET. Under PUT and UPDATE the ByRef parameters act as
            ' inputs and stay unchanged.
            strIOOriginal = strOriginal
            strIOFirstTime = strFirstTime
            strIOProductName = strProductName
            strIOProductVersion = strProductVersion
            strIOProductMajorVersion = strProductMajorVer
            strIOProductMinorVersion = strProductMinorVer
            strIOLicenseType = strLicenseType
            strIOLicenseDispName = strLicenseDispName
            strIOLicenseDesc = strLicenseDesc
            iIOEvalPeriod = iEvalPeriod
            strIOTransactionID = strTransactionID
            strIOCustomerName = strCustomerName
            strIOCustomerEmail = strCustomerEmail
            strIONumLicense = strNumLicense
            strIOPurchasedOn = strPurchasedOn
            strIOValidUntil = strValidUntil
            strIOActivationID = strActivationID
            strIOValidFrom = strValidFrom
            strIOValidUntilDisplayName = strValidUntilDisp
            strIOValidFromDisplayName = strValidFromDisp
            strIOUnitDisplayName = strUnitDispName
            strIONumberOfUnits = strNumberOfUnits
            strIOLicenseEdition = strLicenseEdition

        ElseIf (strGetORPutOption = "PUT") Or (strGetORPutOption = "UPDATE") Then
            ' File 1 is closed first so the number is free to reopen. Output mode then truncates
            ' the file, so the whole record is rewritten, not appended.
            FileClose(1)

            FileOpen(1, szConfigFileName, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)

            If strReadFromOption = "USE_CONFIG_FILE" Then
                If strGetORPutOption = "PUT" Then
                    ' PUT adds szSrcProductName verbatim as its own segment, followed by an
                    ' ACTIVATIONID segment taken from the strIOActivationID value passed in.
                    strLicenseKey = strLicenseKey & LICENSEINFO_SEPARATOR & szSrcProductName
                    strLicenseKey = strLicenseKey & LICENSEINFO_SEPARATOR & "ACTIVATIONID=" & strIOActivationID
                ElseIf strGetORPutOption = "UPDATE" Then
                    ' Replace with Start 1 and the default count swaps every occurrence of
                    ' strIOOriginal in the record for strIOFirstTime.
                    strLicenseKey = Replace(strLicenseKey, strIOOriginal, strIOFirstTime, 1)
                End If
            ElseIf strReadFromOption = "USE_LICENSE_FILE" Then
                ' For a license file the strIOOriginal text passed in is appended as a new
                ' segment.
                strLicenseKey = strLicenseKey & LICENSEINFO_SEPARATOR & strIOOriginal
            End If


            ' The record is re-encrypted as one string and written on one line, which the read
            ' loop above expects.
            PrintLine(1, Deentinf(0, strLicenseKey))

            FileClose(1)

        End If
' Normal completion also falls through to this label. Err.Number is then 0, so both paths simply
' reach End Function.
getErr:
        If (Err.Number > 0) Then
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Reports whether an expiry date of the form M/D/Y has passed. An empty date means no expiry
    ''' and returns False.
    ''' </summary>
    Public Function IsValidUntilReached(ByVal strValidUntilDate As String) As Boolean
        Dim strTakeDiffFrom As String
        Dim iDateDiff, iMonthDiff, iYearDiff As Short
        Dim ihrDIff, imindiff As Integer

        If strValidUntilDate = "" Then
            IsValidUntilReached = False
            Exit Function
        End If

        strTakeDiffFrom = "NOW_FIRST"

        ' "NOW_FIRST" measures from today to the expiry date, so a date in the past gives negative
        ' counts.
        GetDateDiffValues(strValidUntilDate, strTakeDiffFrom, iDateDiff, iMonthDiff, iYearDiff, ihrDIff, imindiff)

        ' Any negative count means the date lies before today. If the date was yesterday the day
        ' count is -1, giving True; on the expiry day itself all counts are 0, giving False, so
        ' the last day still counts as valid. A date that fails to parse leaves all counts 0 and
        ' also returns False.
        If ((iYearDiff < 0) Or (iMonthDiff < 0) Or (iDateDiff < 0)) Then
            IsValidUntilReached = True
        Else
            IsValidUntilReached = False
        End If

    End Function

    ''' <summary>
    ''' Reports whether a start date of the form M/D/Y has arrived. An empty date returns False.
    ''' </summary>
    Public Function IsValidFromStarted(ByVal strValidFromDate As String) As Boolean
        Dim strTakeDiffFrom As String
        Dim iDateDiff, iMonthDiff, iYearDiff As Short
        Dim ihrDIff, imindiff As Integer

        If strValidFromDate = "" Then
            IsValidFromStarted = False
            Exit Function
        End If

        ' "NOW_LAST" measures from the start date to today, so a start date still in the future
        ' gives negative counts.
        strTakeDiffFrom = "NOW_LAST"

        GetDateDiffValues(strValidFromDate, strTakeDiffFrom, iDateDiff, iMonthDiff, iYearDiff, ihrDIff, imindiff)

        ' If the start date is tomorrow the day count is -1, giving False; on the start date
        ' itself the counts are 0, giving True.
        If ((iYearDiff < 0) Or (iMonthDiff < 0) Or (iDateDiff < 0)) Then
            IsValidFromStarted = False
        Else
            IsValidFromStarted = True
        End If

    End Function

    ''' <summary>
    ''' Converts a date written month first as "M/D/Y" (optionally followed by " H:MM") into a
    ''' string that can be parsed under the user's locale. It then returns the calendar differences
    ''' between that date and now through the ByRef parameters. It returns False only for empty
    ''' input.
    ''' </summary>
    Public Function GetDateDiffValues(ByVal strInputDate As String, ByVal strDiffOrder As String, ByRef lDateDiff As Short, ByRef lMonthDiff As Short, _
                                      ByRef lYearDiff As Short, ByRef lHourDiff As Integer, ByRef lMinuteDiff As Integer) As Boolean

        ' Each failing statement, such as a missing part, an unparseable date or a day count too
        ' large for a Short, is skipped. The affected output keeps the caller's value, and the
        ' function still returns True.
        On Error Resume Next

        Dim iLenBuf2 As Integer
        Dim iBufMaxLen1 As Integer
        Dim szBuf2 As New VB6.FixedLengthString(10)
        Dim szBuf1 As New VB6.FixedLengthString(10)

        If strInputDate = "" Then
            Exit Function
        End If

        iBufMaxLen1 = 10
        iLenBuf2 = 10

        Dim sz_M As String
        Dim sz_D As String
        Dim strConvertedDate As String

        Dim aryShflDatenTime As Object
        Dim aryShflDate As Object
        Dim aryShflTime As Object

        ' The user's date separator goes into szBuf1 and the time separator into szBuf2, each
        ' buffer holding 10 characters.
        GetLocaleInfoA(LocaleUserDefault, LocaleSDate, szBuf1.Value, iBufMaxLen1)
        GetLocaleInfoA(LocaleUserDefault, LocaleSTime, szBuf2.Value, iLenBuf2)

        ' sz_D and sz_M hold the text before the first null, or "" when none is found. In that
        ' case the parts are joined with nothing between them.
        sz_D = LPSTRToVBString(szBuf1.Value)
        sz_M = LPSTRToVBString(szBuf2.Value)

        'Get the date in US format and convert it to Current Culture format
        aryShflDatenTime = Split(strInputDate, " ")

        ' The first space-separated part is split on "/" into month, day and year.
        aryShflDate = Split(aryShflDatenTime(0), "/")

        ' A time part is used only when the input contains a space. Only its hour and minute
        ' pieces are kept.
        If UBound(aryShflDatenTime) > 0 Then
            aryShflTime = Split(aryShflDatenTime(1), ":")
            ' The month number becomes its English month name so the string is read unambiguously.
            ' For input 3/15/<year> and a user separator ".", the result is "March.15.<year>".
            strConvertedDate = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat. _
            GetMonthName(aryShflDate(0)) & sz_D & aryShflDate(1) & sz_D & aryShflDate(2) & " " & aryShflTime(0) & sz_M & aryShflTime(1)
        Else
            strConvertedDate = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat. _
            GetMonthName(aryShflDate(0)) & sz_D & aryShflDate(1) & sz_D & aryShflDate(2)
        End If

        ' Day, month and year counts compare dates only, while hour and minute counts use the full
        ' timestamps. Month and year counts count calendar boundaries crossed, so two dates one
        ' day apart across a month end give a month count of 1.
        If strDiffOrder = "NOW_FIRST" Then
            lDateDiff = DateDiff(DateInterval.Day, Now.Date, CType(strConvertedDate, Date).Date)
            lMonthDiff = DateDiff(DateInterval.Month, Now.Date, CType(strConvertedDate, Date).Date)
            lYearDiff = DateDiff(DateInterval.Year, Now.Date, CType(strConvertedDate, Date).Date)
            lHourDiff = DateDiff(DateInterval.Hour, Now, CType(strConvertedDate, Date))
            lMinuteDiff = DateDiff(DateInterval.Minute, Now, CType(strConvertedDate, Date))

        Else
            ' The operands are swapped here, so positive counts mean the input date lies in the
            ' past.
            lDateDiff = DateDiff(DateInterval.Day, CType(strConvertedDate, Date).Date, Now.Date)
            lMonthDiff = DateDiff(DateInterval.Month, CType(strConvertedDate, Date).Date, Now.Date)
            lYearDiff = DateDiff(DateInterval.Year, CType(strConvertedDate, Date).Date, Now.Date)
            lHourDiff = DateDiff(DateInterval.Hour, CType(strConvertedDate, Date), Now)
            lMinuteDiff = DateDiff(DateInterval.Minute, CType(strConvertedDate, Date), Now)
        End If

        GetDateDiffValues = True
    End Function

    ''' <summary>
    ''' Returns the text before the first null character. For "/" followed by a null and leftover
    ''' characters it returns "/"; text with no null at all returns "".
    ''' </summary>
    Public Function LPSTRToVBString(ByVal s As String) As String
        Dim lNullPos As Integer
        lNullPos = InStr(s, Chr(0))
        If lNullPos > 0 Then
            LPSTRToVBString = Left$(s, lNullPos - 1)
        Else
            LPSTRToVBString = ""
        End If
    End Function

    ''' <summary>
    ''' Returns the ACTIVATIONID value recorded in the installed config file at gstrConfigFileName.
    ''' It returns "" when the file is missing, the record has no such tag, or an error occurs.
    ''' </summary>
    Public Function GetIDFromCFG_common(ByVal szProductName As String, ByVal szVersion As String) As String
        On Error GoTo uErr

        'this function will read the activation ID from the config file

        Dim l_strOriginal, l_strFirstTime, l_strProductName, l_strProductVersion As String
        Dim l_strProductMajorVer, l_strProductMinorVer, l_strLicenseType, l_strNumLicense, l_strPurchasedOn As String
        Dim l_strValidFrom, strValidUntil, l_strValidUntilDisp, l_strValidFromDisp As String
        Dim l_strUnitDispName, l_strNumberOfUnits, l_strLicenseEdition As String

        Dim l_strLicenseDispName, l_strLicenseDesc, l_strTransactionID As String
        Dim l_strCustomerName, l_strCustomerEmail As String
        Dim l_iEvalPeriod As Short

        GetIDFromCFG_common = ""
        l_strOriginal = ""
        l_strFirstTime = ""

        l_strProductName = ""
        l_strProductVersion = ""
        l_strProductMajorVer = ""
        l_strProductMinorVer = ""
        l_strLicenseType = ""
        l_iEvalPeriod = Nothing
        l_strLicenseDispName = ""
        l_strLicenseDesc = ""
        l_strTransactionID = ""
        l_strCustomerName = ""
        l_strCustomerEmail = ""
        l_strNumLicense = ""
        l_strPurchasedOn = ""
        strValidUntil = ""
        l_strValidFrom = ""
        l_strValidUntilDisp = ""
        l_strValidFromDisp = ""
        l_strUnitDispName = ""
        l_strNumberOfUnits = ""
        l_strLicenseEdition = ""

        ' The function's own result variable is passed as the strIOActivationID output, so the
        ' parsed activation ID becomes the return value. A missing file leaves it at the "" set
        ' above.
        GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, _
                            szProductName, szVersion, l_strOriginal, _
                            l_strFirstTime, l_strProductName, l_strProductVersion, _
                            l_strProductMajorVer, l_strProductMinorVer, l_strLicenseType, _
                            l_strLicenseDispName, l_strLicenseDesc, l_iEvalPeriod, l_strTransactionID, _
                            l_strCustomerName, l_strCustomerEmail, l_strNumLicense, _
                            l_strPurchasedOn, strValidUntil, GetIDFromCFG_common, _
                            l_strValidFrom, l_strValidUntilDisp, _
                            l_strValidFromDisp, l_strUnitDispName, l_strNumberOfUnits, _
                            l_strLicenseEdition)
' Normal completion also reaches this label; Err.Number is then 0 and the activation ID already
' assigned is returned.
uErr:
        If (Err.Number > 0) Then
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Builds the full config and activate-info paths from the application folder, inserting a
    ''' backslash only when the folder lacks one. For example, "C:\App" and "C:\App\" both give
    ''' "C:\App\" followed by the file name. An empty folder leaves all three globals unchanged.
    ''' </summary>
    Public Sub SetAppPath_common(ByVal szAppPath As String)
        If Not szAppPath = "" Then
            If Not Microsoft.VisualBasic.Right$(szAppPath, 1) = "\" Then
                gstrConfigFileName = szAppPath & "\" & strConfigFileName
                gstrActivateInfoFileName = szAppPath & "\" & strActInfoFileName
            Else
                gstrConfigFileName = szAppPath & strConfigFileName
                gstrActivateInfoFileName = szAppPath & strActInfoFileName
            End If
            gszAppPath = szAppPath
        End If
    End Sub

    ''' <summary>
    ''' Activates the product from a user-supplied license, given either as a folder holding the
    ''' license file or, with "USE_CONFIG_PASSWORD", as encrypted text. It compares that license
    ''' with the installed config file on product name, major version and, for paid types, the bound
    ''' machine. On success it installs the license through MakeUnRegnToReg_common. It shows one
    ''' result message, sets retVal to 1 only on success, and returns the resulting LicenseMode.
    ''' </summary>
    Public Function ActivateProduct_common(ByVal szProductName As String, ByVal szVersion As String, _
    ByVal strReadFromOption As String, ByVal strLicenseFilePath As String, ByRef retVal As Integer) As LicenseMode

        Dim l_lValue As LicenseMode
        Dim l_iEvalPeriod As Short
        Dim l_iDisplayMessage As Short
        Dim l_lLicenseExceededValue As Short
        Dim l_verifyflg As Boolean
        Dim licenseAuthorised As Boolean

        Dim l_strFromCfg_ProductName As String = ""
        Dim l_strFromCfg_MajorVer As String = ""
        Dim l_strFromCfg_MinorVer As String = ""
        Dim l_strFromCfg_LicenseType As String = ""
        Dim l_strActivationID As String = ""

        Dim l_strProductName As String = ""
        Dim l_strProductMajorVer As String = ""
        Dim l_strProductMinorVer As String = ""
        Dim l_strLicenseType As String = ""
        Dim l_strLicActivationID As String = ""

        Dim l_strCfgIDChars As String = ""
        Dim l_strLicIDChars As String = ""
        Dim l_strUnused As String = ""
        Dim l_iUnusedEvalPeriod As Short
        Dim Details As String = ""
        Dim strValidFrom As String = ""

        Dim strLicFilePath As String = ""

        ' No separator is inserted here, so strLicenseFilePath must end with one.
        strLicFilePath = strLicenseFilePath & gstrProductDestConfigFileName

        ' Clears any error left over from earlier code so the description check below reports only
        ' new errors.
        Err.Clear()

        If strReadFromOption = "USE_CONFIG_PASSWORD" Then
            l_verifyflg = True
        Else
            ' If the license file is missing, the user is warned and verification is skipped.
            ' l_iDisplayMessage then stays 0 and l_lValue stays AppCancel, and beDisp_common shows
            ' its case-0 message.
            If Not System.IO.File.Exists(strLicFilePath) Then
                Details = "Ensure the given path is valid and contains the license file."
                If (Err.Description <> "") Then
                    Details = Err.Description & Chr(13) & Chr(10) & Details
                End If
                MsgBox(Details, MsgBoxStyle.Exclamation, gstrProductLongName & " - ActivateProduct_common")
                l_verifyflg = False
            Else
                l_verifyflg = True
            End If
        End If

        If l_verifyflg = True Then

            'Get ACTIVATION ID from config file
            GetORPutLicenseInfo("USE_CONFIG_FILE", "GET", gstrConfigFileName, _
                                szProductName, szVersion, l_strUnused, _
                                l_strUnused, l_strFromCfg_ProductName, _
                                l_strUnused, l_strFromCfg_MajorVer, l_strFromCfg_MinorVer, _
                                l_strFromCfg_LicenseType, l_strUnused, l_strUnused, l_iUnusedEvalPeriod, _
                                l_strUnused, l_strUnused, l_strUnused, _
                                l_strUnused, l_strUnused, l_strUnused, _
                                l_strActivationID, l_strUnused, _
                                l_strUnused, l_strUnused, _
                                l_strUnused, l_strUnused, l_strUnused)

            'Get the product details from the license file specified by the user in the Activate screen
            GetORPutLicenseInfo(strReadFromOption, "GET", strLicFilePath, szProductName, _
                                szVersion, l_strUnused, _
                                l_strUnused, l_strProductName, _
                                l_strUnused, l_strProductMajorVer, l_strProductMinorVer, _
                                l_strLicenseType, l_strUnused, l_strUnused, l_iEvalPeriod, _
                                l_strUnused, l_strUnused, l_strUnused, _
                                l_strUnused, l_strUnused, l_strUnused, _
                                l_strLicActivationID, strValidFrom, _
                                l_strUnused, l_strUnused, _
                                l_strUnused, l_strUnused, l_strUnused)

            '//Get the activation flags
            l_lValue = GetEvalFlag_common(l_strFromCfg_LicenseType, LicenseMode.Appeval)

            ' An empty type means the supplied license could not be decrypted or parsed, and it is
            ' reported as a product mismatch (code 2).
            If l_strLicenseType = "" Then
                l_iDisplayMessage = 2
            Else
                If (l_strLicenseType = "Single License" Or l_strLicenseType = "NFR License" Or _
                   l_strLicenseType = "Consulting License") Then
                    'Get first 5 alternate chars
                    If l_strActivationID <> "" Then
                        ' Takes characters 1, 3, 5, 7 and 9; for example "ABCDEFGHIJ" gives
                        ' "ACEGI". Mid returns "" past the end, so "ABC" gives "AC".
                        l_strCfgIDChars = Mid(l_strActivationID, 1, 1) & Mid(l_strActivationID, 3, 1) & Mid(l_strActivationID, 5, 1) & Mid(l_strActivationID, 7, 1) & Mid(l_strActivationID, 9, 1)
                    End If
                    If l_strLicActivationID <> "" Then
                        l_strLicIDChars = Mid(l_strLicActivationID, 1, 1) & Mid(l_strLicActivationID, 3, 1) & Mid(l_strLicActivationID, 5, 1) & Mid(l_strLicActivationID, 7, 1) & Mid(l_strLicActivationID, 9, 1)
                    End If
                End If

                ' The product name must match exactly, including case, and so must the major
                ' version. The minor versions are read but never compared.
                If (l_strProductName = l_strFromCfg_ProductName) Then
                    If (l_strProductMajorVer = l_strFromCfg_MajorVer) Then
                        Dim objComputerName As String = ""

                        ' Starts as authorised. Only the three paid types are then checked against
                        ' the machine; "Evaluation Copy" and any other type pass without that
                        ' check.
                        licenseAuthorised = True
                        If (l_strLicenseType = "Single License") Or (l_strLicenseType = "NFR License") Or (l_strLicenseType = "Consulting License") Then 'indicates it not being a trial version
                            ' NFR and Consulting licenses set the limit flag, so
                            ' MakeUnRegnToReg_common also writes the limit record. A Single
                            ' License leaves the flag at 0.
                            If (l_strLicenseType <> "Single License") Then
                                l_lLicenseExceededValue = 1
                            End If
                            'compare the computer name from the license file with the current computer name
                            If (l_strLicActivationID = "") Or (l_strLicActivationID.ToLower = l_strActivationID.ToLower) Then
                                licenseAuthorised = True
                            Else
                                licenseAuthorised = False
                                objComputerName = CStr(GetDiffNameFormatForComputer(ComputerNameFormat.ComputerNameNetBIOS))
                                If l_strLicActivationID.ToLower = objComputerName.ToLower Then
                                    licenseAuthorised = True
                                Else
                                    objComputerName = CStr(GetDiffNameFormatForComputer(ComputerNameFormat.ComputerNameDnsFullyQualified))
                                    If l_strLicActivationID.ToLower = objComputerName.ToLower Then
                                        licenseAuthorised = True
                                    Else
                                        licenseAuthorised = False
                                    End If
                                End If
                            End If

                            If licenseAuthorised Then
                                ' Only authorised paid licenses with a valid-from date are checked
                                ' against today's date.
                                If Not String.IsNullOrEmpty(strValidFrom) Then
                                    Dim vframedt, dtToday As Date
                                    vframedt = CDate(GetDateinCurrentCultureFormat(strValidFrom))
                                    dtToday = Date.Now
                                    ' A start date after today stops activation at once. That
                                    ' return skips the file copy, the callback and the closing
                                    ' message, and reports the mode of the installed type.
                                    If dtToday.Date < vframedt.Date Then
                                        licenseAuthorised = False
                                        MessageBox.Show("You can activate this product on or after " & GetDateToDisplay(strValidFrom) & " only.", gstrProductLongName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                        gcrRegdReturnValue = CType(l_lValue, ZalvaVik.Fennodex_LicEvaluation.CReturn)
                                        Return l_lValue
                                    End If
                                End If
                            End If

                        ElseIf (l_strLicenseType = "Evaluation Copy") Then
                            ' An evaluation license also sets the limit flag, so the limit record
                            ' is written with its evaluation period.
                            l_lLicenseExceededValue = 1
                        End If

                        If (licenseAuthorised) Then
                            ' Installation happens before the success message and before retVal is
                            ' set. If it throws, there is no error handler here, so the caller
                            ' receives the exception.
                            MakeUnRegnToReg_common(l_lLicenseExceededValue, strReadFromOption, strLicenseFilePath, l_strProductName, l_iEvalPeriod)
                            l_iDisplayMessage = 1
                            retVal = 1
                            ' On success the mode comes from the newly supplied license type, not
                            ' the installed one.
                            l_lValue = GetEvalFlag_common(l_strLicenseType, LicenseMode.Appeval)
                        Else
                            ' Machine mismatch: code 4 is shown and the mode stays that of the
                            ' installed license.
                            l_iDisplayMessage = 4
                            l_lValue = GetEvalFlag_common(l_strFromCfg_LicenseType, LicenseMode.Appeval)
                        End If
                        ' The callback receives the same mode this function returns. It runs after
                        ' the authorisation decision whether that decision succeeded or failed,
                        ' but not after a name or version mismatch.
                        If Not gobjLicenseActivationHandler Is Nothing Then
                            'call callback function registered with the dll 
                            gobjLicenseActivationHandler.Invoke(CType(l_lValue, ZalvaVik.Fennodex_LicEvaluation.CReturn))
                        End If
                        ' Reset only at the end of this block; nothing below reads it.
                        licenseAuthorised = False
                    Else
                        l_iDisplayMessage = 3
                    End If
                Else
                    l_iDisplayMessage = 2
                End If
            End If
        End If
        ' Shows exactly one result message for codes 0 to 4, except on the early valid-from return
        ' above.
        beDisp_common(l_iDisplayMessage)
        gcrRegdReturnValue = CType(l_lValue, ZalvaVik.Fennodex_LicEvaluation.CReturn)
        ActivateProduct_common = l_lValue
    End Function

    ''' <summary>
    ''' Maps a license type string, matched exactly and with case, to a LicenseMode. "Evaluation
    ''' Copy" keeps appflag when it is AppFull or Appeval and gives AppCancel otherwise, so
    ''' ("Evaluation Copy", Appeval) returns Appeval. Any unmatched string returns the default 0,
    ''' AppCancel.
    ''' </summary>
    Public Function GetEvalFlag_common(ByVal strInputLicenseType As String, ByVal appflag As LicenseMode) As LicenseMode
        Select Case strInputLicenseType
            Case "Multi License"
                GetEvalFlag_common = LicenseMode.AppMultiServer
            Case "Single License"
                GetEvalFlag_common = LicenseMode.AppFull
            Case "NFR License"
                GetEvalFlag_common = LicenseMode.AppNFRLicense
            Case "Evaluation Copy"
                If appflag = LicenseMode.AppFull Then
                    GetEvalFlag_common = LicenseMode.AppFull
                ElseIf appflag = LicenseMode.Appeval Then
                    GetEvalFlag_common = LicenseMode.Appeval
                Else
                    GetEvalFlag_common = LicenseMode.AppCancel
                End If

            Case "Consulting License"
                GetEvalFlag_common = LicenseMode.AppConsultingLicense
        End Select

    End Function

    ''' <summary>
    ''' Installs an accepted license. In password mode the encrypted text itself becomes the config
    ''' file, where a later "USE_CONFIG_FILE" read can decrypt it; otherwise the license file is
    ''' copied over the config file. When iIsLicenseLimitExceeded is 1 it also writes an encrypted
    ''' limit record to gszAppPath.
    ''' </summary>
    Private Sub MakeUnRegnToReg_common(ByVal iIsLicenseLimitExceeded As Short, ByVal strReadFromOption As String, _
     ByVal strLicenseFilePath As String, ByVal Optional strLicenseName As String = "", _
     ByVal Optional iEvalPeriod As Short = 0)

        Dim strActiveLicenseFileName As String = ""


        If strReadFromOption = "USE_CONFIG_PASSWORD" Then
            ' File 1 is closed before reopening so the number is free. Output mode truncates the
            ' config file before the text is written.
            FileClose(1)
            FileOpen(1, gstrConfigFileName, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)
            PrintLine(1, strLicenseFilePath)
        Else
            'Copy the license file into the application folder
            FileCopy(strLicenseFilePath & gstrProductDestConfigFileName, gstrConfigFileName)
        End If
        ' Closes the password-mode file; after FileCopy nothing is open on number 1, so the call
        ' just finds nothing to close.
        FileClose(1)

        If (iIsLicenseLimitExceeded = 1) Then
            strActiveLicenseFileName = gszAppPath & "\" & strLicenseFile
            FileClose(1)
            FileOpen(1, strActiveLicenseFileName, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)
            Dim strLine As String = ""
            ' The record starts with a separator and uses bracketed tags, unlike the TAG=value
            ' segments parsed by GetORPutLicenseInfo. With a period of 30 and name "X" it begins
            ' "|[EVALUATIONPERIOD]=[30]|[PRODUCTNAME]=[X]".
            strLine = strLine & LICENSEINFO_SEPARATOR & "[EVALUATIONPERIOD]=[" & CStr(iEvalPeriod) & "]"
            strLine = strLine & LICENSEINFO_SEPARATOR & "[PRODUCTNAME]=[" & strLicenseName & "]"
            strLine = strLine & LICENSEINFO_SEPARATOR & "[ALWAYSRUN]=[NO]"
            strLine = strLine & LICENSEINFO_SEPARATOR & "[CUSTOMERNAME]=[]"
            strLine = strLine & LICENSEINFO_SEPARATOR & "[ORIGINAL]=[NO]"
            ' The whole record is encrypted with mode 0 and written as a single line, which
            ' replaces any earlier limit record.
            PrintLine(1, Deentinf(0, strLine))
            FileClose(1)
        End If

    End Sub

    ''' <summary>
    ''' Shows the message for a result code set by ActivateProduct_common: 0 already activated, 1
    ''' success, 2 product mismatch, 3 version mismatch, 4 machine mismatch. Any other value shows
    ''' "Unknown.".
    ''' </summary>
    Private Sub beDisp_common(ByVal enLE As Short)
        Select Case enLE
            Case 0
                MsgBox("The product is already activated.", MsgBoxStyle.Information, gstrProductLongName)

            Case 1
                MsgBox("Activated successfully.", MsgBoxStyle.Information, gstrProductLongName)

            Case 2
                MsgBox("The current product and license key mismatch." & Chr(13) & Chr(10) & "Contact technical support at support@vendor.example " & Chr(13) & Chr(10) & "with the product name and version to receive the correct license key.", MsgBoxStyle.Critical, gstrProductLongName)

            Case 3
                MsgBox("The current product version and license key version mismatch." & Chr(13) & Chr(10) & "Contact technical support at support@vendor.example " & Chr(13) & Chr(10) & "with product name and version to receive the correct license key.", MsgBoxStyle.Critical, gstrProductLongName)

            Case 4
                MsgBox("The computer name and license key information mismatch." & Chr(13) & Chr(10) & "Contact technical support at support@vendor.example " & Chr(13) & Chr(10) & "with the computer name to receive the latest license key.", MsgBoxStyle.Critical, gstrProductLongName)

            Case Else
                MsgBox("Unknown.", MsgBoxStyle.Exclamation, gstrProductLongName)
        End Select

    End Sub

    ''' <summary>
    ''' Builds the evaluation-limit description and usage-status text for a product short name,
    ''' returning them with the name stripped of version suffixes through the three ByRef
    ''' parameters. Totals, unit name and period are ByVal, so defaults filled in here only shape
    ''' the text. The String result is never assigned and comes back as Nothing.
    ''' </summary>
    Public Function GetProductCommonInfo(ByVal strInputProductShortName As String, ByVal strInputProductLongName As String, ByVal strInputCurrentNumberOfUnits As String, ByVal strOutputTotalNumberOfUnits As String, ByVal strOutputUnitDisplayName As String, ByVal iOutputEvalPeriod As Short, ByRef strShortNamewithoutsuffix As String, ByRef strAddlLicenseDescription As String, ByRef strCurrentItemStatusDescription As String) As String
        Select Case strInputProductShortName
            ' Names in one Case share a base short name. An empty total and unit here give
            ' "...exports and e-mails only the first 10 records.".
            Case "ARK", "ARKWE"
                strShortNamewithoutsuffix = "ARKWE"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "10"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""

            Case "ARKAD"
                strShortNamewithoutsuffix = "ARKAD"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "10"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""

            Case "ARKES"
                strShortNamewithoutsuffix = "ARKES"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "100"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""

            ' This case sets the description to the short name itself and uses no unit text.
            Case "ARKIIS", "ARKIIS7"
                strShortNamewithoutsuffix = "ARKIIS"
                strAddlLicenseDescription = "ARKIIS"
                strCurrentItemStatusDescription = ""

            Case "ARKSP", "ARKSP2003", "ARKSP2007", "ARKSP2010"
                strShortNamewithoutsuffix = "ARKSP"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "10"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""

            Case "DocKIT", "DocKIT2003", "DocKIT2007", "DocKIT2010"
                strShortNamewithoutsuffix = "DocKIT"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "1.5"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "GB data"
                End If
                ' With a total of "1.5", unit "GB data" and a period of 15, the text reads
                ' "...maximum of 1.5 GB data during the 15-day trial period...".
                strAddlLicenseDescription = " You can migrate up to a maximum of " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & " during the " & CType(iOutputEvalPeriod, String) & "-day trial period (whichever limit comes first)."
                ' The status text reports current usage against the total. For a current value of
                ' 0.4 it reads "You have imported 0.4 of 1.5 GB data in the 15-day evaluation
                ' period.".
                strCurrentItemStatusDescription = "You have imported " & strInputCurrentNumberOfUnits & " of " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & " in the " & CType(iOutputEvalPeriod, String) & "-day evaluation period."

            Case "XPlica", "XPlica2003", "XPlica2007", "XPlica2010"
                strShortNamewithoutsuffix = "XPlica"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "1.5"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "GB data"
                End If
                strAddlLicenseDescription = " You can migrate up to a maximum of " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & " during the " & CType(iOutputEvalPeriod, String) & "-day trial period (whichever limit comes first)."
                strCurrentItemStatusDescription = ""

            Case "SPListX", "SPListX2010"
                strShortNamewithoutsuffix = "SPListX"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "1.5"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "GB data"
                End If
                strAddlLicenseDescription = " You can export up to a maximum of " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & " during the " & CType(iOutputEvalPeriod, String) & "-day trial period (whichever limit comes first)."
                strCurrentItemStatusDescription = ""

            Case "SPListM", "SPListM2010"
                strShortNamewithoutsuffix = "SPListM"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "2000"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "items"
                End If
                strAddlLicenseDescription = "You can import & manage metadata only " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & " in SharePoint lists during the " & CType(iOutputEvalPeriod, String) & "-day evaluation period (whichever limit comes first)."
                strCurrentItemStatusDescription = ""

            Case "FSMetaX"
                strShortNamewithoutsuffix = "FSMetaX"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "2000"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "documents"
                End If
                strAddlLicenseDescription = "You can extract metadata for only " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & " from file system during the " & CType(iOutputEvalPeriod, String) & "-day evaluation period (whichever limit comes first)."
                strCurrentItemStatusDescription = "You have extracted " & strInputCurrentNumberOfUnits & " of " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & " in the " & CType(iOutputEvalPeriod, String) & "-day evaluation period."

            Case "ADChangeTracker"
                strShortNamewithoutsuffix = "ADChangeTracker"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "100"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & " and retain only the last 15 sets of changes in its change history database."
                strCurrentItemStatusDescription = ""

            Case "NTFSSecurityAuditor"
                strShortNamewithoutsuffix = "NTFSSecurityAuditor"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "10"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""

            Case "ExchangeLogReporter"
                strShortNamewithoutsuffix = "Exchange Message Log Reporter"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "100"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""

            ' This description is fixed text; the unit parameters play no part in it.
            Case "NTFSSecurityManager"
                strShortNamewithoutsuffix = "NTFSSecurityManager"
                strAddlLicenseDescription = " This evaluation version allows you to: (a) Grant and Revoke Permissions " & _
                "for up to a maximum of 5 shared folder(s)/file(s) (b) Copy Permissions for up to a maximum of 10 times during " & _
                "the Evaluation period (c) Modify Permissions for up to a maximum of 25 changes in the Access Control " & _
                "List of shared folder(s)/file(s) during every run of the product (d) Apply and Revoke CAP for up to a " & _
                "maximum of 5 shared folder(s)/file(s)."
                strCurrentItemStatusDescription = ""

            Case "EDC"
                strShortNamewithoutsuffix = "EDC"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "1"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "records"
                End If
                ' The unit defaults are filled in, but this description uses only the evaluation
                ' period.
                strAddlLicenseDescription = "  You can use the software to integrate data from external sources into a single Site collection during the " & CType(iOutputEvalPeriod, String) & "-day trial period."
                strCurrentItemStatusDescription = ""

            Case "HyperVManagementSuite"
                strShortNamewithoutsuffix = "HyperVManagementSuite"
                If strOutputTotalNumberOfUnits = "" Then
                    strOutputTotalNumberOfUnits = "10"
                End If
                If strOutputUnitDisplayName = "" Then
                    strOutputUnitDisplayName = "records"
                End If
                strAddlLicenseDescription = " This evaluation version exports and e-mails only the first " & strOutputTotalNumberOfUnits & " " & strOutputUnitDisplayName & "."
                strCurrentItemStatusDescription = ""

            ' Unknown names are returned unchanged with an empty description. The status text is
            ' not assigned, so the caller's value survives.
            Case Else
                strShortNamewithoutsuffix = strInputProductShortName
                strAddlLicenseDescription = ""

        End Select
    End Function

    ''' <summary>
    ''' Returns the machine name in the requested form as an Object holding a String. Every format
    ''' other than NetBIOS and fully qualified returns "".
    ''' </summary>
    Public Function GetDiffNameFormatForComputer(ByVal index As ComputerNameFormat) As Object
        Dim l_compName As String = ""
        Select Case index
            Case ComputerNameFormat.ComputerNameNetBIOS
                l_compName = Environment.MachineName
            Case ComputerNameFormat.ComputerNameDnsHostname

            Case ComputerNameFormat.ComputerNameDnsDomain

            Case ComputerNameFormat.ComputerNameDnsFullyQualified
                Dim domainname As String
                domainname = IPGlobalProperties.GetIPGlobalProperties.DomainName

                Dim strMachineName As String
                strMachineName = GetHostName()

                ' Appends the domain only when the host name does not already contain it. Host
                ' "pc7" in domain "example.org" gives "pc7.example.org". An empty domain is
                ' contained in any string, so the bare host name is returned.
                If Not strMachineName.Contains(domainname) Then
                    l_compName = strMachineName & "." & domainname
                Else
                    l_compName = strMachineName
                End If
            Case ComputerNameFormat.ComputerNamePhysicalNetBIOS

            Case ComputerNameFormat.ComputerNamePhysicalDnsHostname

            Case ComputerNameFormat.ComputerNamePhysicalDnsDomain

            Case ComputerNameFormat.ComputerNamePhysicalDnsFullyQualified

            Case ComputerNameFormat.ComputerNameMax

            Case Else
        End Select

        Return l_compName
    End Function

    ''' <summary>
    ''' Rebuilds a month-first "M/D/Y[ H:MM]" date as English month name, day and year joined by the
    ''' user's date separator, for CDate to parse under the current culture. Null or empty input
    ''' returns Nothing. A non-numeric month raises an exception to the caller, since this function
    ''' has no error handler.
    ''' </summary>
    Public Function GetDateinCurrentCultureFormat(ByVal strInputDate As String) As String
        Dim iLenBuf2 As Integer
        Dim iBufMaxLen1 As Integer
        Dim szBuf2 As New VB6.FixedLengthString(10)
        Dim szBuf1 As New VB6.FixedLengthString(10)

        Dim strConvertedDate As String

        If Not String.IsNullOrEmpty(strInputDate) Then
            iBufMaxLen1 = 10
            iLenBuf2 = 10

            Dim sz_M As String
            Dim sz_D As String

            GetLocaleInfoA(LocaleUserDefault, LocaleSDate, szBuf1.Value, iBufMaxLen1)
            GetLocaleInfoA(LocaleUserDefault, LocaleSTime, szBuf2.Value, iLenBuf2)

            ' sz_D is the date separator and sz_M the time separator; each is "" when no null is
            ' found in its buffer.
            sz_D = LPSTRToVBString(szBuf1.Value)
            sz_M = LPSTRToVBString(szBuf2.Value)

            sz_D = LPSTRToVBString(szBuf1.Value)
            sz_M = LPSTRToVBString(szBuf2.Value)

            'Get the date in US format and convert it to Current Culture format
            Dim arrDateSplit() As String = strInputDate.Split(" "c)

            Dim arrMonSplit() As String = arrDateSplit(0).Split("/"c)
            ' A time part is joined with the time separator; only its hour and minute pieces are
            ' used.
            If arrDateSplit.GetUpperBound(0) > 0 Then
                Dim arrTimeSplit() As String = (arrDateSplit(1).Split(":"c))
                strConvertedDate = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat. _
                GetMonthName(CType(arrMonSplit(0), Integer)) & sz_D & arrMonSplit(1) & sz_D & arrMonSplit(2) & " " & arrTimeSplit(0) & sz_M & arrTimeSplit(1)
            Else
                strConvertedDate = System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat. _
                GetMonthName(CType(arrMonSplit(0), Integer)) & sz_D & arrMonSplit(1) & sz_D & arrMonSplit(2)
            End If
        End If

        Return strConvertedDate
    End Function

    ''' <summary>
    ''' Formats a month-first "M/D/Y" date for messages as month name, day and year separated by
    ''' spaces, dropping any time part. For 3/15/&lt;year&gt; it gives "March 15 &lt;year&gt;". Null
    ''' or empty input returns Nothing.
    ''' </summary>
    Public Function GetDateToDisplay(ByVal strInputDate As String) As String
        Dim szBuf2 As New VB6.FixedLengthString(10)
        Dim szBuf1 As New VB6.FixedLengthString(10)

        If Not String.IsNullOrEmpty(strInputDate) Then
            'Get the date in US format and convert it to display format
            Dim arrDateSplit() As String = strInputDate.Split(" "c)

            Dim arrMonSplit() As String = arrDateSplit(0).Split("/"c)

            Return (System.Globalization.CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(CType(arrMonSplit(0), Integer)) & " " & arrMonSplit(1) & " " & arrMonSplit(2))
        End If
    End Function
End Module
End Namespace
