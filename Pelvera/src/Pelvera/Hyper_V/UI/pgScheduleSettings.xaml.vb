' Settings page for a task schedule. The schedule-type combo picks which ScheduleInfo group is
' shown and whether the start time and Advanced button are usable, and Loaded fills the numeric
' combos and restores a saved password. The option buttons enable or disable the controls that
' depend on them. m_ScheduleInfo is assigned into the Advanced and Months dialogs, so both work on
' the value this page holds. userPassword must be set before Loaded for the password box to be
' prefilled.
Imports System.Windows
Imports System.Windows.Controls
Imports App.Scheduling.UI

Namespace Pelvera.Hyper_V.UI
Public Class pgScheduleSettings

    ''' <summary>
    ''' Friend so the schedule dialogs in the same assembly can be given this value.
    ''' </summary>
    Friend m_ScheduleInfo As New ScheduleInfo
    Private m_userpassword As String

    Public Property userPassword As String
        Get
            Return m_userpassword
        End Get
        Set(value As String)
            m_userpassword = value
        End Set
    End Property
    ''' <summary>
    ''' Indexes 0 to 3 show groups 0 to 3, and index 6 shows group 4. Indexes 4 and 5 show no group.
    ''' Hidden keeps each group's layout space. For example, index 5 hides all five groups and
    ''' disables the start time and Advanced. An index outside 0 to 6, such as -1, hides every group
    ''' but leaves the enabled states as they were.
    ''' </summary>
    Private Sub cboScheduleTask_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ScheduleTaskCombo.SelectionChanged

        If Me.ScheduleTaskCombo.SelectedIndex = 0 Then
            Me.ScheduleInfo0Group.Visibility = System.Windows.Visibility.Visible
        Else
            Me.ScheduleInfo0Group.Visibility = System.Windows.Visibility.Hidden
        End If

        If Me.ScheduleTaskCombo.SelectedIndex = 1 Then
            Me.ScheduleInfo1Group.Visibility = System.Windows.Visibility.Visible
        Else
            Me.ScheduleInfo1Group.Visibility = System.Windows.Visibility.Hidden
        End If

        If Me.ScheduleTaskCombo.SelectedIndex = 2 Then
            Me.ScheduleInfo2Group.Visibility = System.Windows.Visibility.Visible
        Else
            Me.ScheduleInfo2Group.Visibility = System.Windows.Visibility.Hidden
        End If

        If Me.ScheduleTaskCombo.SelectedIndex = 3 Then
            Me.ScheduleInfo3Group.Visibility = System.Windows.Visibility.Visible
        Else
            Me.ScheduleInfo3Group.Visibility = System.Windows.Visibility.Hidden
        End If

        If Me.ScheduleTaskCombo.SelectedIndex = 6 Then
            Me.ScheduleInfo4Group.Visibility = System.Windows.Visibility.Visible
        Else
            Me.ScheduleInfo4Group.Visibility = System.Windows.Visibility.Hidden
        End If

        Select Case Me.ScheduleTaskCombo.SelectedIndex
            Case 0, 1, 2, 3
                Me.StartTimePicker.Enabled = True
                Me.AdvancedButton.IsEnabled = True
            Case 4, 5, 6
                Me.StartTimePicker.Enabled = False
                Me.AdvancedButton.IsEnabled = False
        End Select


    End Sub

    Private Sub pgScheduleSettings_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        '' populate days for Month tab.
        For i = 1 To 31
            Me.MonthDayCombo.Items.Add(i.ToString)
        Next
        Me.MonthDayCombo.SelectedItem = Me.MonthDayCombo.Items(0)
        ''populate days for Daily tab and weeks for Weekly tab.
        For i = 1 To 999
            Me.DayCombo.Items.Add(i.ToString)
            Me.WeekCombo.Items.Add(i.ToString)
        Next
        Me.DayCombo.SelectedItem = Me.DayCombo.Items(0)
        Me.WeekCombo.SelectedItem = Me.WeekCombo.Items(0)

        '' populate minutes for Idle tab
        For i = 10 To 999
            Me.MinuteCombo.Items.Add(i.ToString)
        Next
        Me.MinuteCombo.SelectedItem = Me.MinuteCombo.Items(0)

        '' populate days for Month tab.
        Me.MonthDayCombo.Items.Clear()
        ' The items are cleared before this loop, so the list ends with exactly 31 entries, "1" to
        ' "31", rather than a second run appended after the first.
        For i = 1 To 31
            Me.MonthDayCombo.Items.Add(i.ToString)
        Next
        Me.MonthDayCombo.SelectedItem = Me.MonthDayCombo.Items(0)

        ' Only a non-blank password is copied in. Setting the box raises PasswordChanged, which
        ' writes the same value back to userPassword.
        If IsNothing(userPassword) = False Then
            If userPassword.Trim <> "" Then
                Me.PasswordBox.Password = userPassword
            End If

        End If

    End Sub

    Private Sub cmdAdvanced_Click(sender As Object, e As RoutedEventArgs) Handles AdvancedButton.Click
        Dim advTaskInfo As New AdvancedScheduleForm
        ' ShowDialog is modal, so any changes the dialog makes through this field are in place
        ' when the handler continues.
        advTaskInfo.m_AdvTaskInfo = m_ScheduleInfo
        advTaskInfo.ShowDialog()
        advTaskInfo = Nothing
    End Sub

    Private Sub cmdMonths_Click(sender As Object, e As RoutedEventArgs) Handles MonthsButton.Click
        Dim advTaskInfo As New MonthSelectionForm
        advTaskInfo.m_TaskMonthsSel = m_ScheduleInfo
        advTaskInfo.ShowDialog()
    End Sub

    Private Sub optThe_Checked(sender As Object, e As RoutedEventArgs) Handles TheOption.Checked
        Me.WeekPatternCombo.IsEnabled = True
        Me.DayPatternCombo.IsEnabled = True
        Me.MonthLabel.IsEnabled = True
    End Sub

    Private Sub optThe_Unchecked(sender As Object, e As RoutedEventArgs) Handles TheOption.Unchecked
        Me.WeekPatternCombo.IsEnabled = False
        Me.DayPatternCombo.IsEnabled = False
        Me.MonthLabel.IsEnabled = False
    End Sub

    Private Sub optDay_Checked(sender As Object, e As RoutedEventArgs) Handles DayOption.Checked
        Me.MonthDayCombo.IsEnabled = True
        Me.MonthDayLabel.IsEnabled = True
    End Sub

    Private Sub optDay_Unchecked(sender As Object, e As RoutedEventArgs) Handles DayOption.Unchecked
        Me.MonthDayCombo.IsEnabled = False
        Me.MonthDayLabel.IsEnabled = False
    End Sub

    Private Sub txtPassword_PasswordChanged(sender As Object, e As RoutedEventArgs) Handles PasswordBox.PasswordChanged
        ' A blank or whitespace-only entry is ignored. Clearing the box therefore keeps the last
        ' non-blank password in userPassword.
        If String.IsNullOrWhiteSpace(Me.PasswordBox.Password) = False Then
            userPassword = Me.PasswordBox.Password.ToString
        End If
    End Sub
End Class
End Namespace
