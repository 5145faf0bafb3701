Option Explicit On
Option Strict On

Imports System

''' <summary>
''' Dialog that collects a profile name, password and description. The values are exposed only
''' through the public text boxes once DialogResult is OK.
''' </summary>
Public Class frmNewUserProfile
    Public Const MODULE_NAME As String = "HyperVManagementSuite-Main-frmNewUserProfile"
    Public Const DESCRIPTION As String = _
        "Create a new user profile and store it in windows stored usernames and passwords applet."

    Private _IsEdit As Boolean
    ''' <summary>
    ''' When True, OK skips the duplicate-name check so an existing profile can be saved again.
    ''' </summary>
    Property IsEdit() As Boolean
        Get
            Return _IsEdit
        End Get

        Set(ByVal Value As Boolean)
            _IsEdit = Value
        End Set
    End Property

    ' by default the properties are Public
    Private Sub OK_Button_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs) Handles OK_Button.Click

        Dim ex As Exception
        Try
            ' ValidateInput shows its own tip when it fails. The dialog then stays open with no
            ' DialogResult set.
            If (ValidateInput = True) Then

                If (IsValidProfileName(txtUserName.Text.Trim().ToString, "\")) = True Then
                    If (IsEdit = True) Then
                        Me.DialogResult = System.Windows.Forms.DialogResult.OK
                        Me.Close()
                    Else
                        ' Only new profiles are checked for duplicates. When IsEdit is True, an
                        ' existing name is accepted.
                        If (ProfileManagment.IsProfileExists(txtUserName.Text.Trim().ToString) = False) Then
                            Me.DialogResult = System.Windows.Forms.DialogResult.OK
                            Me.Close()
                        Else
                            MessageBox.Show("'" + txtUserName.Text.Trim().ToString + "' " + Space(1) + "already exists.", "New Profile", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Exit Sub
                        End If
                    End If
                Else
                    ShowTip(Me.ToolTip1, "Please retype your user name in one of the following formats:" & vbCrLf + _
                            " domain\username or workgroup\username or computername\username)", Me.txtUserName, "Stored User Names and Passwords", ToolTipIcon.Info)
                    Exit Sub
                End If

            End If
        Catch ex
            ' An exception is only logged. The dialog stays open and DialogResult is not set to
            ' OK.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "OK_Button_Click")
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, _
         ByVal e As System.EventArgs) Handles Cancel_Button.Click

        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Function ValidateInput() As Boolean
        ' Any exception below leaves the result False.
        ValidateInput = False

        Try
            If (String.IsNullOrEmpty(txtUserName.Text.Trim().ToString) = False) Then
                If (String.IsNullOrEmpty(txtPassword.Text.Trim().ToString) = False) Then
                    If (String.IsNullOrEmpty(txtxConfirmPassword.Text.Trim().ToString) = False) Then
                        ' Emptiness is tested after trimming, but this compare uses the raw text
                        ' and is case-sensitive, so "abc " and "abc" do not match.
                        If (String.Equals(txtPassword.Text.ToString(), txtxConfirmPassword.Text.ToString())) Then
                            ValidateInput = True
                        Else
                            ShowTip(Me.ToolTip1, "Password and confirm password must be same.", Me.txtPassword, mVariables.GStr_MsgCap, ToolTipIcon.Info)
                            Exit Function
                        End If
                    Else
                        ShowTip(Me.ToolTip1, "Enter password." _
                                    , Me.txtxConfirmPassword, mVariables.GStr_MsgCap, ToolTipIcon.Info)
                        Exit Function
                    End If
                Else
                    ShowTip(Me.ToolTip1, "Enter password." _
                                , Me.txtPassword, mVariables.GStr_MsgCap, ToolTipIcon.Info)
                    Exit Function
                End If
            Else
                ShowTip(Me.ToolTip1, "Please retype your user name in one of the following formats:" & vbCrLf + _
                        " domain\username or workgroup\username or computername\username)", Me.txtUserName, "Stored User Names and Passwords", ToolTipIcon.Info)
                Exit Function

            End If
            Exit Function
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "ValidateInput")
        End Try
    End Function

    ' To check the given string is a valid qualified name
    Function IsValidProfileName(ByVal strAccountName As String, ByVal itemtocheck As String) As Boolean
        Try
            IsValidProfileName = False

            Dim newString As String

            Dim strLeft, strRight As String

            ' make sure there aren't leading/trailing blank characters
            newString = Trim(strAccountName)

            Dim i As Short

            ' IndexOf gives -1 when there is no delimiter, so i > 0 also rejects a missing or
            ' leading one. A delimiter past index 32767 overflows CShort, and the catch below
            ' turns that into False.
            i = CShort(newString.IndexOf(itemtocheck))

            ' if we didn't find a delimeter, it's not a valid name
            '   (Also if we found it - no "Labels" can be 0-length)
            ' don't allow leading or trailing blanks in delimeted names
            If Not (String.IsNullOrEmpty(newString)) AndAlso i > 0 AndAlso i <> newString.Length - 1 Then
                ' break up the string and validate each component separately
                strLeft = newString.Substring(0, i)
                strRight = newString.Substring(i + 1)

                If (strLeft.EndsWith(Space(1)) = False AndAlso strRight.StartsWith(Space(1)) = False) Then
                    ' From here on strRight holds the whole rejoined name, not the right half.
                    strRight = Trim(strLeft) & itemtocheck & Trim(strRight)

                    ' if there is more than one delimeter, it's not a valid qualified name
                    ' the part after the delimeter cannot be a single period

                    If strRight.IndexOf(itemtocheck) = (strRight.LastIndexOf(itemtocheck)) AndAlso _
                             Not (strRight.Substring(strRight.IndexOf(itemtocheck) + 1) = ".") AndAlso _
                                 Me.HasInvalidProfileNameChars(strRight) = False Then

                        ' the parts before and after the delimeter must differ
                        If Mid(strRight, 1, InStr(1, strRight, itemtocheck, CompareMethod.Binary) - 1) _
                        <> _
                        Mid(strRight, InStrRev(strRight, itemtocheck, -1, CompareMethod.Binary) + 1) Then
                            ' Reached only when the halves differ under a case-sensitive compare,
                            ' so "pc\pc" is rejected but "PC\pc" is accepted.
                            IsValidProfileName = True
                        End If
                    End If
                End If
            End If
            Exit Function

        Catch ex As Exception

            ' Any exception, including the CShort overflow, makes the name invalid.
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "IsValidProfileName")
            IsValidProfileName = False
        Finally
        End Try


    End Function

    ' to validate the given string if it consists of any valid usercharacters like space
    Function HasInvalidProfileNameChars(ByVal strAccountName As String) As Boolean

        Try
            HasInvalidProfileNameChars = False

            If strAccountName.IndexOfAny("/""[]:|<>+=;,?*".ToCharArray) = -1 Then
                ' "/" is an invalid character except when used in specifying an OU
                '  if "/" were allowed more complicated logic would be required
                ' double quote is invalid anywhere in the path except in OU specifiers
                ' "?" & "*" are invalid specifying an LDAPDisplayName
                ' test to see if there are unauthorized characters
                HasInvalidProfileNameChars = False
            Else
                HasInvalidProfileNameChars = True
            End If

        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, MODULE_NAME, "HasInvalidProfileNameChars")
        Finally
        End Try
    End Function

End Class
