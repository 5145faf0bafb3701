' Drives a WPF page for choosing the back-end database and, for SQL Server, the authentication
' mode, user name and password. Choosing a database option enables the SQL controls and, when the
' saved back end is SQL, preselects the saved auth mode and user name. The auth handler then
' enables the user-name and password fields only for SQL authentication. Picking a user with a
' stored profile loads that profile's password. The public userPassword property holds the
' password: non-blank edits update it, and it is written back into the box each time the page
' loads.
Imports System.Windows
Imports System.Windows.Controls
Imports Hyper_V_Suite_Common
Namespace Pelvera.Hyper_V.UI
Public Class pgSQLCredentials
    ''' <summary>
    ''' Keeps the password outside the PasswordBox, whose Password cannot be data-bound. Within this
    ''' class only the user-name handler sets it to empty.
    ''' </summary>
    Public Property userPassword As String
    Private Sub optSqlAuth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SqlAuthOption.Checked, _
                                                                                                           WindowsAuthOption.Checked
        Try
            ' Enabled only when SQL database and SQL authentication are both checked. For example,
            ' SQL database with Windows auth gives False from SqlAuthOption; with no SQL database
            ' the field takes SqlDatabaseOption's own unchecked value.
            UserNameComboBox.IsEnabled = IIf(SqlDatabaseOption.IsChecked, SqlAuthOption.IsChecked, SqlDatabaseOption.IsChecked)
            PasswordInput.IsEnabled = IIf(SqlDatabaseOption.IsChecked, SqlAuthOption.IsChecked, SqlDatabaseOption.IsChecked)
            UserNameLabel.IsEnabled = IIf(SqlDatabaseOption.IsChecked, SqlAuthOption.IsChecked, SqlDatabaseOption.IsChecked)
            PasswordLabel.IsEnabled = IIf(SqlDatabaseOption.IsChecked, SqlAuthOption.IsChecked, SqlDatabaseOption.IsChecked)
        Catch ex As Exception
            WriteToLog(Err().Number, Err().Description, "pgSQLCredentials", "optSqlAuth_CheckedChanged")
        End Try
    End Sub

    Private Sub optMDBDatabase_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MdbDatabaseOption.Checked, SqlDatabaseOption.Checked
        Try
            ' Checked handlers can fire while the XAML is still loading, before this field is
            ' assigned, so nothing runs until it exists.
            If Not IsNothing(SqlDatabaseOption) Then
                GetConfigOptions()
                SqlAuthOption.IsEnabled = SqlDatabaseOption.IsChecked
                ServerNameTextBox.IsEnabled = SqlDatabaseOption.IsChecked
                WindowsAuthOption.IsEnabled = SqlDatabaseOption.IsChecked
                DatabaseOptionGroup.IsEnabled = SqlDatabaseOption.IsChecked
                ' SQL auth may already be checked and so raise no Checked event, so the credential
                ' fields are refreshed here for the new database choice.
                If SqlAuthOption.IsChecked Then
                    optSqlAuth_CheckedChanged(sender, e)
                End If
                If ADConnectionManager.BackEndDatabase = DatabaseOption.SQL Then
                    If ADConnectionManager.CurrentAuthMode Then
                        SqlAuthOption.IsChecked = True
                        UserNameComboBox.Text = ADConnectionManager.SQLServerUserName
                    Else
                        WindowsAuthOption.IsChecked = True
                    End If
                    ' Called explicitly because setting IsChecked on an option that is already
                    ' checked raises no Checked event, which would leave the fields in their old
                    ' state.
                    optSqlAuth_CheckedChanged(sender, e)
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err().Number, Err().Description, "pgSQLCredentials", "optMDBDatabase_CheckedChanged")
        End Try
    End Sub

    Private Sub cboSQLUserName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UserNameComboBox.SelectionChanged
        Try
            If Not String.IsNullOrEmpty(UserNameComboBox.SelectedValue) Then
                If ProfileManagment.IsProfileExists(UserNameComboBox.SelectedValue) Then
                    PasswordInput.Password = String.Empty
                    PasswordInput.Password = ProfileManagment.GetPasswordForProfile(UserNameComboBox.SelectedValue)
                    userPassword = ProfileManagment.GetPasswordForProfile(UserNameComboBox.SelectedValue)
                Else
                    ' Cleared directly as well, since the PasswordChanged handler ignores blank
                    ' input.
                    PasswordInput.Password = String.Empty
                    userPassword = String.Empty
                End If
            End If
        Catch ex As Exception
            WriteToLog(Err().Number, Err().Description, "pgSQLCredentials", "cboSQLUserName_SelectedIndexChanged")
        End Try
    End Sub

    Private Sub OptMultipleDB_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MultipleDatabaseOption.Checked, MultipleDatabaseOption.Unchecked
        Try
            ' Unchecked is handled too, so clearing the option sets the shared setting back to
            ' SingleDB.
            If MultipleDatabaseOption.IsChecked Then
                ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.MultipleDB
            Else
                ADConnectionManager.SQLDatabaseCreation = Hyper_V_Suite_Common.mGlob.SQLDatabaseCreation.SingleDB
            End If
        Catch ex As Exception
            WriteToLog(Err().Number, Err().Description, "pgSQLCredentials", "OptMultipleDB_CheckedChanged")
        End Try
    End Sub

    Private Sub txtSQLPassword_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles PasswordInput.PasswordChanged
        ' Blank or whitespace edits leave userPassword unchanged, so clearing the box alone does
        ' not forget the password.
        If Not String.IsNullOrWhiteSpace(PasswordInput.Password) Then
            userPassword = PasswordInput.Password
        End If
    End Sub

    Private Sub pgsqlcredentials_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Restores the kept password into the box on load. Nothing or a whitespace-only value
        ' leaves the box as it is.
        If Not IsNothing(userPassword) AndAlso userPassword.Trim <> "" Then
            PasswordInput.Password = userPassword
        End If
    End Sub
End Class
End Namespace
