Imports Hyper_V_Suite_Common

''' <summary>
''' Lists the errors of the last data collection: tblError of the Access file mstr_DbName, or the
''' SQL Server table mstr_ErrorTableName.
''' </summary>
Friend Class frmshowerror

    ''' <summary>
    ''' On Access this holds the database file path placed after Data Source; on SQL Server it is
    ''' passed to OpenDBConnectionEx instead.
    ''' </summary>
    Public mstr_DbName As String
    Public mstr_ErrorTableName As String

    Private Sub frmshowerror_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        On Error GoTo ErrLabel
        Dim lCon As Object = Nothing
        Dim Lrs As Object = Nothing
        If BackEndDatabase = mGlob.DatabaseOption.MDB Then
            lCon = CreateObject("ADODB.Connection")
            lCon.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mstr_DbName)
            Lrs = lCon.Execute("Select * from tblError order by src")
        Else
            mGlob.OpenDBConnectionEx(lCon, mstr_DbName)
            ' The table name is wrapped in brackets here, so it is set without them; on both back
            ' ends the rows come sorted by source.
            Lrs = lCon.Execute("Select * from [" & mstr_ErrorTableName & "] order by src")
        End If
        Do While Not Lrs.EOF
            ' The four values become the item text and its subitems in this order, so they fill
            ' the list view's columns from left to right.
            lvwErrors.Items.Add(New ListViewItem(New String() {Nvl(Lrs("Src").Value, ""), Nvl(Lrs("ErrorItemName").Value, ""), _
                                                               Nvl(Lrs("ErrorNumber").Value, ""), Nvl(Lrs("ErrorMessage").Value, "")}))
            Lrs.MoveNext()
        Loop
        Lrs.Close()
        lCon.Close()
        Exit Sub
ErrLabel:
        ' Any error is logged here, and the list keeps whatever rows were added before it.
        mGlob.WriteToLog(Err.Number, Err.Description, "frmshowerror", "frmshowerror_Load")
    End Sub

End Class
