Imports System.Windows.Forms
Imports Xunit
Imports ZalvaVik
Imports Hyper_V_Suite_Common

Public Class ActivationTests
    Private appPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "hvslic" & Guid.NewGuid.ToString("N"))
    Private objEval As Fennodex_LicEvaluation

    ' The licence object as 008 sets it up, over an application folder that holds no licence files.
    Public Sub New()
        IO.Directory.CreateDirectory(appPath)
        objEval = New Fennodex_LicEvaluation
        objEval.SetAppPath(appPath)
        objEval.ProductLongName = "Hyper-V Management Suite"
        objEval.ProductShortName = "HyperVManagementSuite"
        objEval.ProductVersion = "1.0"
    End Sub

    ' Runs a call that opens modal forms, acting as a user: onForm may handle the topmost form;
    ' any other form (the message boxes) is noted by its caption and closed.
    Friend Shared Function AsUser(ByVal call_ As Action, Optional ByVal onForm As Func(Of Form, Boolean) = Nothing) As List(Of String)
        Dim captions As New List(Of String)
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               If Application.OpenForms.Count = 0 Then Return
                               Dim f As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                               If onForm IsNot Nothing AndAlso onForm(f) Then Return
                               captions.Add(f.Text)
                               f.Close()
                           End Sub
        t.Start()
        Try
            call_()
        Finally
            t.Dispose()
        End Try
        Return captions
    End Function

    ' Without a licence the suite's own check, CheckEval as the programs call it, says so, keeps the
    ' expired state and writes no licence file.
    <Fact>
    Public Sub EvaluationWithoutLicenceCancelsAndSaysSo()
        mGlob.CommonApplicationPath = appPath
        Try
            Assert.Equal({"Hyper-V Management Suite"}, AsUser(Sub() CheckEval(False)))
        Finally
            mGlob.CommonApplicationPath = ""
        End Try
        Assert.Equal(VSSEvalType.VSSEvalTypeExpired, gVssEvalType)
        Assert.False(GB_FullVersion)
        Assert.Equal("", gstrLicenseType)
        Assert.False(IO.File.Exists(IO.Path.Combine(appPath, "Fennodex.cfg")))
    End Sub

    <Fact>
    Public Sub ActivationRefusesKeyThatDoesNotFit()
        Dim result As Fennodex_LicEvaluation.CReturn
        Dim typeKey = Function(f As Form) As Boolean
                          Dim key As Control() = f.Controls.Find("txtFirst", False)
                          If key.Length = 0 Then Return False
                          If key(0).Text = "" Then
                              key(0).Text = "NOT-A-LICENSE-KEY"
                              f.BeginInvoke(New MethodInvoker(AddressOf DirectCast(f.Controls("cmdOk"), Button).PerformClick))
                          End If
                          Return True
                      End Function
        Assert.Equal({"Hyper-V Management Suite"}, AsUser(Sub() result = objEval.RegisterProduct(), typeKey))
        Assert.Equal(Fennodex_LicEvaluation.CReturn.AppCancel, result)
        Assert.False(IO.File.Exists(IO.Path.Combine(appPath, "Fennodex.cfg")))
    End Sub
End Class
