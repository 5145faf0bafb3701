' A dialog for choosing the months in which a monthly schedule runs, reading and writing the
' selection on a ScheduleInfo object that the caller supplies. The caller sets TaskInfo before the
' form loads. Load fetches the month names and ticks each checkbox whose uppercased name appears
' in the stored string, or ticks all twelve when nothing is stored. OK rebuilds the string from
' the ticked boxes and writes it back into the same object, while Cancel closes without writing.
' OK indexes the name array filled during Load, so Load must have fetched it first.
Option Strict OFF
Option Explicit ON

Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Common

Namespace App.Scheduling.UI
Friend Class MonthSelectionForm

	''' <summary>
	''' The caller's schedule object; OK writes the result into its m_varMonthsSel, so the caller
	''' reads it through its own reference.
	''' </summary>
	Public m_TaskMonthsSel As Pelvera.Hyper_V.UI.ScheduleInfo
    ''' <summary>
    ''' Month names from GetMonthNames, late-bound so it can be indexed under Option Strict Off;
    ''' index i pairs with checkbox chkmonths i.
    ''' </summary>
    Private m_varMonthArray As Object


	''' <summary>
	''' Must be assigned before the form loads, because Load reads m_varMonthsSel from this object
	''' straight away.
	''' </summary>
	Public WriteOnly Property TaskInfo() As Pelvera.Hyper_V.UI.ScheduleInfo
		Set(ByVal value As Pelvera.Hyper_V.UI.ScheduleInfo)
			m_TaskMonthsSel = value
		End Set
	End Property

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click

        Dim varMonthsSel As String
        varMonthsSel = ""

        ' A CheckState of 1 is Checked; each ticked month adds its uppercased name and a
        ' separator, so names X and Y give "X | Y | ".
        If chkmonths0.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(0)) & " | "
        If chkmonths1.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(1)) & " | "
        If chkmonths2.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(2)) & " | "
        If chkmonths3.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(3)) & " | "
        If chkmonths4.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(4)) & " | "
        If chkmonths5.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(5)) & " | "
        If chkmonths6.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(6)) & " | "
        If chkmonths7.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(7)) & " | "
        If chkmonths8.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(8)) & " | "
        If chkmonths9.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(9)) & " | "
        If chkmonths10.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(10)) & " | "
        If chkmonths11.CheckState = 1 Then varMonthsSel = varMonthsSel & UCase(m_varMonthArray(11)) & " | "

        ' An empty string means no box is ticked; the message shows, nothing is written and the
        ' form stays open.
        If Len(varMonthsSel) = 0 Then
            MsgBox("Invalid monthly task. Ensure one or more months are selected.", MsgBoxStyle.Exclamation, GStr_MsgCap)
            Exit Sub
        Else
            ' Drops the trailing three-character " | ", so "X | Y | " (length 8) becomes "X | Y".
            m_TaskMonthsSel.m_varMonthsSel = Strings.Left(varMonthsSel, Len(varMonthsSel) - 3)
        End If
        If Not IsNothing(m_varMonthArray) Then m_varMonthArray = Nothing
        Me.Close()
    End Sub

	Private Sub frmMonths_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

		On Error GoTo ErrHandler

        Dim varSelMonths As String
        Dim intTemp As Short
        Dim intChk As Short

		' A stored selection is matched against the month names; otherwise every month is ticked
		' by default.
		If Not ISEmpty(Trim(m_TaskMonthsSel.m_varMonthsSel)) Then

            m_varMonthArray = Pelvera.Hyper_V.UI.mGlob.GetMonthNames
            If Not IsNothing(m_varMonthArray) Then
                For intTemp = 0 To UBound(m_varMonthArray)
                    varSelMonths = m_TaskMonthsSel.m_varMonthsSel
                    ' InStr returns a position of 1 or more on a match and 0 otherwise; the stored
                    ' text is uppercase because OK writes it that way, so the name is uppercased
                    ' too.
                    intChk = InStr(varSelMonths, UCase(m_varMonthArray(intTemp)))
                    If intChk > 0 Then
                        ' Maps the loop index to its checkbox; indices above 11 match no branch
                        ' and are ignored.
                        If intTemp = 0 Then
                            chkmonths0.CheckState = 1
                        ElseIf intTemp = 1 Then
                            chkmonths1.CheckState = 1
                        ElseIf intTemp = 2 Then
                            chkmonths2.CheckState = 1
                        ElseIf intTemp = 3 Then
                            chkmonths3.CheckState = 1
                        ElseIf intTemp = 4 Then
                            chkmonths4.CheckState = 1
                        ElseIf intTemp = 5 Then
                            chkmonths5.CheckState = 1
                        ElseIf intTemp = 6 Then
                            chkmonths6.CheckState = 1
                        ElseIf intTemp = 7 Then
                            chkmonths7.CheckState = 1
                        ElseIf intTemp = 8 Then
                            chkmonths8.CheckState = 1
                        ElseIf intTemp = 9 Then
                            chkmonths9.CheckState = 1
                        ElseIf intTemp = 10 Then
                            chkmonths10.CheckState = 1
                        ElseIf intTemp = 11 Then
                            chkmonths11.CheckState = 1
                        End If
                    Else
                        ' Unticks months that are not found, so a box's design-time state never
                        ' stands in for the stored selection.
                        If intTemp = 0 Then
                            chkmonths0.CheckState = 0
                        ElseIf intTemp = 1 Then
                            chkmonths1.CheckState = 0
                        ElseIf intTemp = 2 Then
                            chkmonths2.CheckState = 0
                        ElseIf intTemp = 3 Then
                            chkmonths3.CheckState = 0
                        ElseIf intTemp = 4 Then
                            chkmonths4.CheckState = 0
                        ElseIf intTemp = 5 Then
                            chkmonths5.CheckState = 0
                        ElseIf intTemp = 6 Then
                            chkmonths6.CheckState = 0
                        ElseIf intTemp = 7 Then
                            chkmonths7.CheckState = 0
                        ElseIf intTemp = 8 Then
                            chkmonths8.CheckState = 0
                        ElseIf intTemp = 9 Then
                            chkmonths9.CheckState = 0
                        ElseIf intTemp = 10 Then
                            chkmonths10.CheckState = 0
                        ElseIf intTemp = 11 Then
                            chkmonths11.CheckState = 0
                        End If
                    End If
                Next
            End If
		Else
			' The array is still fetched on this path because OK needs it to build the result.
			m_varMonthArray = Pelvera.Hyper_V.UI.mGlob.GetMonthNames
			DefaultCheckState()
		End If

ExitHandler:
        Exit Sub

ErrHandler:
        ' Logs the error and then leaves through ExitHandler, so the form still opens with
        ' whatever state was set before the error.
        WriteToLog(Err.Number, Err.Description, "frmMonths", "Form_Load")
        Resume ExitHandler
  
    End Sub

	''' <summary>
	''' Ticks all twelve months, the starting state used when no selection is stored.
	''' </summary>
	Private Sub DefaultCheckState()

		chkmonths0.CheckState = 1
		chkmonths1.CheckState = 1
		chkmonths2.CheckState = 1
		chkmonths3.CheckState = 1
		chkmonths4.CheckState = 1
		chkmonths5.CheckState = 1
		chkmonths6.CheckState = 1
		chkmonths7.CheckState = 1
		chkmonths8.CheckState = 1
		chkmonths9.CheckState = 1
		chkmonths10.CheckState = 1
		chkmonths11.CheckState = 1
	End Sub
End Class
End Namespace
