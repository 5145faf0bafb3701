Imports ZalvaVik

Partial Public Module mGlob

    ''' <summary>
    ''' The domains the evaluation copy may report on (HyperVevn.dat tblEvalInfo), and their count.
    ''' </summary>
    Public gvarAppEvaluationDomainList As Object
    Public giAppEvaluationDomainCount As Short

    ''' <summary>
    ''' Runs the licence evaluation and keeps its answer in gVssEvalType, GB_FullVersion,
    ''' gblnEvalExpired and the licence texts. With blnShowDialog the evaluation shows its licence
    ''' window while the evaluation period lasts.
    ''' </summary>
    Public Sub CheckEval(ByVal blnShowDialog As Boolean)
        Dim vobjevaluation As Fennodex_LicEvaluation
        Dim lflags As Fennodex_LicEvaluation.CReturn
        Try
            vobjevaluation = New Fennodex_LicEvaluation()
            vobjevaluation.SetAppPath(CommonApplicationPath)
            vobjevaluation.ProductLongName = gstrProductLongName
            vobjevaluation.ProductShortName = gstrProductShortName
            vobjevaluation.ProductVersion = VersionNumber
            vobjevaluation.SetCopyrightString(CopyRight)
            vobjevaluation.SetProductTitle(DefaultCaption, False)

            lflags = vobjevaluation.Evaluation(gstrProductShortName, VersionNumber, IIf(blnShowDialog, 0, 1))

            gVssEvalType = lflags
            GB_FullVersion = Not (lflags = Fennodex_LicEvaluation.CReturn.AppCancel Or lflags = Fennodex_LicEvaluation.CReturn.Appeval)
            gblnEvalExpired = vobjevaluation.IsEvalPeriodExpired
            gstrLicenseType = vobjevaluation.LicenseType
            gstrLicenseDisplayName = vobjevaluation.LicenseDisplayName
            gstrLicenseDescription = vobjevaluation.LicenseDescription
            gstrCustomerName = vobjevaluation.CustomerName
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "HyperVManagementSuite-Common-mGlob", "CheckEval")
        End Try
    End Sub

End Module
