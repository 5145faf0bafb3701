Imports Hyper_V_Suite_Common
Imports Hyper_V_Suite_Common.mGlob
Imports Hyper_V_Suite_Reporter_Analyzer
Imports Pelvera.Hyper_V.UI.mGlob

Namespace App.Scheduling.UI

    ''' ----------------------------------------------------------------------------------------------------
    ''' Class	: FilterForm
    ''' 
    ''' Purpose: Form Used to apply a Filter condition.
    ''' ----------------------------------------------------------------------------------------------------

    Partial Friend Class FilterForm
        '*****************************************************************************************
        'Member Variables
        '*****************************************************************************************
        Dim MStrWhere As String 'DEFAULT QUERY OF THE RESOURCE (USED BY LoadValuesOfFields)
        Dim mstrResource As String 'RESOURCE NAME
        Dim mstrDomain As String 'DOMAIN NAME
        Dim mstrHost As String 'HOSTNAME 
        Dim mstrTab As String 'TABNAME
        ''' <summary>
        ''' For Access these are created in FilterForm_Activated and shared by LoadValuesOfFields
        ''' and SaveConditions. LoadConditions and LoadAllFields use their own.
        ''' </summary>
        Dim mobjConnection As Object = Nothing 'ADO CONNECTION OBJECT
        Dim mobjRecordSet As Object = Nothing 'ADO RECORDSET OBJECT
        ''' <summary>
        ''' Set in FilterForm_Activated and cleared only in FilterForm_Load, so Activated loads once
        ''' per showing.
        ''' </summary>
        Dim m_bLoad As Boolean 'LOAD & UNLOAD
        Public Const MODULE_NAME As String = "Hyper-V-Main-frmFilter"

        Private mstrSelectedDom As String
        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	: SelectedDom
        ''' 
        ''' Purpose	: Property to set the selected domain
        ''' Inputs	: mstrSelectedDom
        ''' Outputs	: 
        ''' ----------------------------------------------------------------------------------------------------
        Public Property SelectedDom() As String

            Get
                Return mstrSelectedDom
            End Get
            Set(ByVal Value As String)
                mstrSelectedDom = Value
            End Set

        End Property

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	:cbField_SelectedIndexChanged()
        ''' 
        ''' Purpose	: Load Link Field values
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub cbField_SelectedIndexChanged( _
               ByVal eventSender As System.Object, _
               ByVal eventArgs As System.EventArgs) _
               Handles cbField.SelectedIndexChanged
            'LOAD LINK FIELD VALUES FOR SELECTED VALUES
            Cursor.Current = Cursors.WaitCursor
            ' Repaints the form before the queries below run on the UI thread.
            Refresh()
            ' LoadValuesOfFields must run before LoadOperators, because the comparison operators
            ' are offered only when cbValues holds at least one value.
            LoadValuesOfFields(cbField.Text)
            LoadOperators()
            cbOperator.SelectedIndex = 0
            Cursor.Current = Cursors.Default
        End Sub

        ''' <summary>
        ''' While focus is in any of the three combos, Enter presses cbnAdd0. The keyboard therefore
        ''' adds with AND, or as the first condition, never with OR; leaving a combo restores OK.
        ''' </summary>
        Private Sub cbField_Enter( _
            ByVal eventSender As System.Object, _
            ByVal eventArgs As System.EventArgs) _
            Handles cbField.Enter
            'ASSIGN DEFAULT "ADD" BUTTON 
            Me.AcceptButton = cbnAdd0
        End Sub

        Private Sub cbField_Leave( _
            ByVal eventSender As System.Object, _
            ByVal eventArgs As System.EventArgs) _
            Handles cbField.Leave
            'ASSIGN DEFAULT "OK" BUTTON 
            Me.AcceptButton = OkButton
        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	:cbnAdd_Click()
        ''' 
        ''' Purpose	: Add Condition to filter listbox
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub cbnAdd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbnAdd0.Click, cbnAdd1.Click

            Dim iIndex As Short
            Dim strPreposition As String
            Dim strCondition As String

            ' The clicked button is told apart by TabIndex alone: cbnAdd0 has 6 and cbnAdd1 has 7.
            ' Changing the tab order changes which button joins with AND and which with OR.
            iIndex = eventSender.TabIndex
            If iIndex = 6 Then
                cbnAdd0.Text = "AND to Filter"
            End If
            ' Enabled after every add, so OR is available from the second condition onwards.
            cbnAdd1.Enabled = True 'ENSURE ENABLED (MAY BE INVISIBLE MODE)
            strPreposition = "" 'PREPOSITION CAN BE EMPTY, AND/OR
            ' Only the first condition has no preposition. Every later one starts with a
            ' 4-character prefix, "AND " or "OR  " padded with two spaces. CmdClick, IsValid and
            ' LoadCommand all expect the condition proper to start at character 5, e.g. "AND
            ' [Size] > 10" or "OR  [Size] > 10".
            If lbConditions.Items.Count Then
                'IN CASE OF SAME PREPOSITION IN THE LIST
                strPreposition = CStr(IIf(iIndex = 6, "AND ", "OR  ")) '6=AND ~ POSITION 1=OR
            End If

            'INITIAL CONDITION STRING PREPOSITION FIELD OPERATOR
            strCondition = strPreposition & cbField.Text & " " & cbOperator.Text & " "

            'PREPARE STRING FOR LIST

            If InStr(cbOperator.Text, "Null") = 0 Then
                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    ' ItemData holds the ADO field type code that LoadAllFields stored for this
                    ' entry. Under Access, type 202 goes through Quotes, type 7 is wrapped in "#"
                    ' and any other type is appended as typed.
                    Select Case Microsoft.VisualBasic.Compatibility.VB6.Support.GetItemData(cbField, cbField.SelectedIndex)
                        Case 202
                            strCondition += Quotes(cbValues.Text) 'CONVERT ADDITIONAL DOUBLE QUOTE
                        Case 7
                            strCondition += "#" & cbValues.Text & "#"
                        Case Else
                            strCondition += cbValues.Text
                    End Select
                ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                    ' Under SQL Server every type except 7 goes through Quotes, including the Case
                    ' Else branch.
                    Select Case Microsoft.VisualBasic.Compatibility.VB6.Support.GetItemData(cbField, cbField.SelectedIndex)
                        Case 200
                            strCondition += Quotes(cbValues.Text) 'CONVERT ADDITIONAL DOUBLE QUOTE
                        Case 7
                            strCondition += "#" & cbValues.Text & "#"
                        Case Else
                            strCondition += Quotes(cbValues.Text) 'CONVERT ADDITIONAL DOUBLE QUOTE
                    End Select
                End If
            End If

            'ADD AND MOVE TO LISTBOX
            lbConditions.Items.Add(strCondition)
            ' Selecting the new item raises SelectedIndexChanged, which runs LoadCommand and
            ' points the bracket commands at it.
            lbConditions.SelectedIndex = lbConditions.Items.Count - 1
        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	:cbnCancel_Click()
        ''' 
        ''' Purpose	: Close without saving filter condition definition to tblFilter
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub cbnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbnCancel.Click
            Me.Close()
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	:OkButton_Click()
        ''' 
        ''' Purpose	: validate and save filter contents to [tblfilter]
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub OkButton_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles OkButton.Click
            'CONDITIONS VALIDATION
            If IsValid() Then
                'SAVE CONDITIONS TO DB 
                SaveConditions()
                System.Windows.Forms.Application.DoEvents()
                Me.Close()
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
            End If
        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	:cbOperator_SelectedIndexChanged()
        ''' 
        ''' Purpose	: Used to hide the value field if the operator is [is null]/[is not null]
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub cbOperator_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbOperator.SelectedIndexChanged
            ' InStr compares case-sensitively by default. "Null" is found in both "Is Null" and
            ' "Is Not Null", so one test covers both operators that take no value. The same test
            ' in cbnAdd_Click leaves the value off such conditions.
            If InStr(cbOperator.Text, "Null") = 0 Then
                'ENABLE VALUES AREA
                cbValues.Visible = True
            Else
                'DISABLE VALUE AREA
                cbValues.Visible = False

            End If
            LblValues.Visible = cbValues.Visible

        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	: cbOperator_Enter()
        ''' 
        ''' Purpose	: Set Default Add Button
        ''' Inputs	: sender,e
        ''' Outputs	: 
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub cbOperator_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbOperator.Enter
            'SET DEFAULT CONTROL IF COMBO HAVE FOCUS
            Me.AcceptButton = cbnAdd0
        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	: cbOperator_Leave()
        ''' 
        ''' Purpose	: Set Default Ok Button
        ''' Inputs	: sender,e
        ''' Outputs	: 
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub cbOperator_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbOperator.Leave
            'SET DEFAULT CONTROL IF COMBO OPERATOR LOSES FOCUS
            Me.AcceptButton = OkButton
        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	: cbValues_Enter()
        ''' 
        ''' Purpose	: Set Default Add Button
        ''' Inputs	: sender,e
        ''' Outputs	: 
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub cbValues_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbValues.Enter
            'SET DEFAULT CONTROL IF COMBO HAVE FOCUS
            Me.AcceptButton = cbnAdd0
        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	: cbValues_Leave()
        ''' 
        ''' Purpose	: Set Default OK Button
        ''' Inputs	: sender,e
        ''' Outputs	: 
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub cbValues_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbValues.Leave
            'SET DEFAULT CONTROL IF COMBO LOSES FOCUS
            Me.AcceptButton = OkButton
        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	:FilterForm_Activated()
        ''' 
        ''' Purpose	:  Load all fields to combofield and the saved filter conditions of the current tab
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub FilterForm_Activated(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Activated
            'CHECK FLAG : "Defer FrmLoad" if REQUERY IS ENABLE
            If m_bLoad = True Then Exit Sub

            ' Activated fires every time the dialog regains focus. The flag is set before loading
            ' and is reset only in FilterForm_Load, so later activations return at once and do not
            ' reload the lists over unsaved edits.
            m_bLoad = True 'LOAD IS TURNED ON

            'EMPTY COMBOFIELD & COMBOVALUE AND OPERATOR
            cbField.Items.Clear()
            cbValues.Items.Clear()
            cbOperator.Items.Clear()
            Me.Refresh()
            ' LockWindowUpdate stops redraw while the combos fill. Only one window can be locked
            ' at a time, so each lock here is paired with LockWindowUpdate(0).
            Hyper_V_Suite_Common.mGlob.LockWindowUpdate(Me.Handle.ToInt32())


            'CREATE COMMON OBJECT VARIABLES
            If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                ' For Access the form-level ADO objects are created here and reused by
                ' LoadValuesOfFields and SaveConditions. They must exist before
                ' cbField.SelectedIndex is set below, because that raises
                ' cbField_SelectedIndexChanged, which queries through them.
                mobjConnection = CreateObject("ADODB.Connection")
                mobjRecordSet = CreateObject("ADODB.Recordset")
            End If

            LoadAllFields()

            'INITIAL MOVE TO FIRST ITEM IN COMBOFIELD
            If cbField.Items.Count > 0 Then
                cbField.SelectedIndex = 0
            End If

            ' Unlocking and refreshing between the two loads lets the field list paint before the
            ' saved conditions are read.
            Hyper_V_Suite_Common.mGlob.LockWindowUpdate(0)
            Me.Refresh()
            Hyper_V_Suite_Common.mGlob.LockWindowUpdate(Me.Handle.ToInt32())
            'LOAD SAVED FILTER CONDITIONS
            LoadConditions()

            'INITIAL MOVE TO FIRST ITEM IN COMBOFIELD

            If cbField.Items.Count > 0 Then
                cbField.SelectedIndex = 0
            End If

            'LOAD COMMAND AND MENU BUTTON
            LoadCommand()
            Hyper_V_Suite_Common.mGlob.LockWindowUpdate(0)


        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	:FilterForm_Load()
        ''' 
        ''' Purpose	: Initialize global variable
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub FilterForm_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Load

            Dim DisplayTabInternalName As String

            Hyper_V_Suite_Common.mGlob.LockWindowUpdate(Me.Handle.ToInt32())

            m_bLoad = False 'TURN FLAG OFF
            Dim obj As DataHandler

            obj = GObj_DataHandler

            Dim objGen As Object

            objGen = CreateObjectForHyperVManager(obj.GStr_Resource)

            ' The domain is written into the shared data handler before DefaultQuery runs, so the
            ' default query is built for the selected domain.
            GObj_DataHandler.GStr_Domain = Me.SelectedDom
            objGen.GObj_DataHandler = GObj_DataHandler
            ' MStrWhere holds the resource's default query. It supplies both the field list and
            ' the FROM part of the distinct-value query.
            MStrWhere = objGen.DefaultQuery()
            objGen = Nothing
            mstrResource = obj.GStr_Resource 'RESOURCE NAME e.g: HYPER-V
            mstrDomain = obj.GStr_Domain 'DOMAIN NAME
            mstrHost = obj.GStr_Host 'HOST NAME
            mstrTab = obj.GStr_Tab 'TAB NAME 
            DisplayTabInternalName = GetDisplayTabNameFromInternalTabName(mstrTab)
            Me.Text = "Filter - " & DisplayTabInternalName

            obj = Nothing
            Hyper_V_Suite_Common.mGlob.LockWindowUpdate(0)

        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	:FilterForm_FormClosed()
        ''' 
        ''' Purpose	: To Release the ADO objects held by the form.
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub FilterForm_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
            ' Only the form's references are dropped; the connections are closed by the methods
            ' that opened them.
            mobjConnection = Nothing
            mobjRecordSet = Nothing
        End Sub

        '**************************************************************************************
        ' Procedure       :lbConditions_SelectedIndexChanged
        ' Parameters      :sender, e
        ' Description     :refresh the command buttons for the selected condition
        ' Return type     :none
        '**************************************************************************************

        Private Sub lbConditions_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles lbConditions.SelectedIndexChanged
            ' LOAD COMMAND AND MENU BUTTON
            LoadCommand()

        End Sub

        '**************************************************************************************
        'EVENTS FOR FILTER CONTROLS
        '**************************************************************************************

        Private Sub lbConditions_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles lbConditions.KeyDown
            Dim KeyCode As Short = eventArgs.KeyCode
            ' KeyData divided by &H10000 leaves only the modifier bits: Shift gives 1, Ctrl 2 and
            ' Alt 4. Only Ctrl alone gives 2, so Ctrl+Shift+Del (3) falls through to a single
            ' delete.
            Dim Shift As Short = eventArgs.KeyData \ &H10000
            'DONT ALLOW FOR ERROR
            On Error GoTo MyError
            'DELETE A SELECTED KEY
            If KeyCode = 46 Then
                'CTRL + DEL KEY 
                If Shift = 2 Then
                    'PERFORM CLEAR (DELETE ALL CONDITION)
                    CmdClick(Toolbar1.Items("clear"), New EventArgs())
                Else
                    'PERFORM DELETE CONDITION OPERATION (LAST INSERTED)
                    CmdClick(Toolbar1.Items("delete"), New EventArgs())
                End If
            End If

' Any error jumps here and ends the handler without a message.
MyError:

        End Sub


        Private Sub lbConditions_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles lbConditions.KeyPress
            Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
            On Error GoTo MyError
            'KEY DOWN WILL NOT DETECT ALL ASCII KEYS SO, THIS EVENT PROCEDURE IS USED TO VERIFY
            'THE KEY ASCII VALUE GENERATED
            Select Case Chr(KeyAscii)
                ' Matching is on the typed character, not the key. "9" and "0" add brackets, "("
                ' and ")" remove them. The tooltips give the removals as Shift+9 and Shift+0,
                ' which holds only where those keys produce the brackets.
                Case "9"c 'OPEN BRACKET WITH PREPOSITION
                    CmdClick(Toolbar1.Items("open"), New EventArgs())
                Case "0"c 'CLOSE BRACKET WITH PREPOSITION
                    CmdClick(Toolbar1.Items("closeex"), New EventArgs())
                Case "("c ' REMOVE OPEN BRACKET
                    CmdClick(Toolbar1.Items("delopen"), New EventArgs())
                Case ")"c ' REMOVE CLOSE BRACKET
                    CmdClick(Toolbar1.Items("delclose"), New EventArgs())
            End Select
MyError:
            ' KeyChar is written back unchanged, and Handled is set only for a zero character, so
            ' the typed key still reaches the list box.
            eventArgs.KeyChar = Chr(KeyAscii)
            If KeyAscii = 0 Then
                eventArgs.Handled = True
            End If
        End Sub

        '**************************************************************************************
        '''' START FILTER COMMAND SECTION
        '**************************************************************************************

        Private Sub CmdClick(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles OpenItem.Click, closeex.Click, delopen.Click, delclose.Click, delete.Click, clear.Click

            ' EVENT FOR TOOLBAR BUTTONS
            Dim bracket As ToolStripItem = CType(eventSender, ToolStripItem)
            ' SELECTED CONDITION
            Dim ItemIndex As Short
            Dim ItemCondition As String

            ItemIndex = lbConditions.SelectedIndex

            ' With nothing selected, the bracket commands act on the first condition. This is the
            ' same item LoadCommand inspects when SelectedIndex is -1. An index past the end
            ' yields empty text.
            If ItemIndex = -1 Then ItemIndex = 0

            'GET CONDITION VALUE
            If ItemIndex < lbConditions.Items.Count Then
                ItemCondition = lbConditions.GetItemText(lbConditions.Items(ItemIndex))
            Else
                ItemCondition = ""
            End If

            ' Cases match the ToolStripItem Name, not the field name. OpenItem is named "open", so
            ' Toolbar1.Items("open") and Case "open" both refer to it.
            Select Case bracket.Name
                Case "open"
                    'IF PREPOSITION AND NOT INSERT AT PREPOSITION OF CONDITION
                    If ItemIndex = 0 Then
                        ItemCondition = "(" & ItemCondition
                    Else
                        ' The bracket goes in after the 4-character prefix, e.g. "AND [Size] > 10"
                        ' becomes "AND ([Size] > 10". The first item has no prefix and gets the
                        ' bracket at position 1.
                        ItemCondition = Strings.Left(ItemCondition, 4) & "(" & Mid(ItemCondition, 5)
                    End If
                    'APPLY CHANGES TO LISTBOX
                    Microsoft.VisualBasic.Compatibility.VB6.Support.SetItemString(lbConditions, ItemIndex, ItemCondition)
                Case "closeex"
                    'ADD ONE CLOSE BRACKET TO ACTIVE ITEMS
                    Microsoft.VisualBasic.Compatibility.VB6.Support.SetItemString(lbConditions, ItemIndex, ItemCondition & ")")
                Case "delopen"
                    'REMOVE PREPOSITION BRACKET
                    If ItemIndex = 0 Then
                        'IF FIRST ITEM IN THE LISTBOX
                        If Strings.Left(ItemCondition, 1) = "(" Then ItemCondition = Mid(ItemCondition, 2)
                    Else
                        'IF OTHER THAN FIRST ITEMS
                        If Mid(ItemCondition, 5, 1) = "(" Then ItemCondition = Strings.Left(ItemCondition, 4) & Mid(ItemCondition, 6)
                    End If
                    'APPLY CHANGES TO LISTBOX
                    Microsoft.VisualBasic.Compatibility.VB6.Support.SetItemString(lbConditions, ItemIndex, ItemCondition)
                Case "delclose"
                    'REMOVE LAST CLOSING BRACKET
                    If Strings.Right(ItemCondition, 1) = ")" Then
                        Microsoft.VisualBasic.Compatibility.VB6.Support.SetItemString(lbConditions, ItemIndex, Strings.Left(ItemCondition, Len(ItemCondition) - 1))
                    End If
                Case "delete"
                    'DELETE THE LAST CONDITION FROM THE LISTBOX
                    lbConditions.Items.RemoveAt(lbConditions.Items.Count - 1)
                    lbConditions.Refresh()
                Case "clear"
                    'REMOVE ALL CONDITIONS FROM THE LISTBOX
                    lbConditions.Items.Clear()
                    lbConditions.Refresh()
            End Select
            ' LOAD COMMAND AND MENU BUTTON
            LoadCommand()

        End Sub

        Function IsValid() As Boolean 'TEST VALIDITY OF BRACKETS
            Dim brcLeft As Short
            Dim brcRight As Short
            Dim eCond As String

            ' Only leading "(" and trailing ")" of each condition are counted, and only the two
            ' totals are compared, not their order across conditions. Example: "([A] = 1" followed
            ' by "AND [B] = 2)" gives 1 and 1 and passes.
            For I As Short = 0 To lbConditions.Items.Count - 1
                eCond = Microsoft.VisualBasic.Compatibility.VB6.Support.GetItemString(lbConditions, I)

                ' Any nonzero index counts as True, so every item but the first loses its
                ' 4-character preposition before counting.
                If I Then
                    'IF NOT FIRST ITEM ELIMINATE PREPOSITION (FIRST ITEM NO PREPOSITION)
                    eCond = Mid(eCond, 5)
                End If
                'DETECT OPENINGS
                While Strings.Left(eCond, 1) = "("
                    brcLeft = brcLeft + 1 'RAISE OPENINGS COUNTER
                    eCond = Mid(eCond, 2) ' REMOVE CURRENT CHARACTER AND REPEAT LOOP
                End While
                'DETECT CLOSINGS
                While Strings.Right(eCond, 1) = ")"
                    brcRight = brcRight + 1 'RAISE CLOSINGS COUNTER
                    eCond = Strings.Left(eCond, Len(eCond) - 1) 'REMOVE LAST CHARACTER AND REPEAT CHECK
                End While

            Next I

            ' Unbalanced brackets show a message and return False, so OkButton_Click neither saves
            ' nor closes.
            If Not brcLeft = brcRight Then
                'VALIDATE OPENING \ CLOSING BRACKETS
                MsgBox("Missing brackets'()' in the expression", MsgBoxStyle.Exclamation, "HyperVManagementSuite - Error")
                IsValid = False
            Else
                IsValid = True
            End If

        End Function

        '**************************************************************************************
        ' Procedure       :LoadConditions
        ' Parameters      :none
        ' Description     :LoadConditions
        ' Return type     :none
        '**************************************************************************************


        Private Sub LoadConditions()

            Dim bOpen As Boolean
            Dim strSQL As String
            ' These locals hide the form-level mobjConnection and mobjRecordSet. Loading saved
            ' conditions therefore neither uses nor disturbs the objects shared by
            ' LoadValuesOfFields and SaveConditions.
            Dim mobjConnection As Object = Nothing
            Dim mobjRecordSet As Object = Nothing
            bOpen = False
            Dim bFoundRecord As Boolean = False
            Dim strTableName As String = String.Empty

            'OPEN ADO CONNECTION
            Try

                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    mobjConnection = CreateObject("ADODB.Connection")
                    mobjRecordSet = CreateObject("ADODB.RecordSet")
                    bOpen = OpenConnection(mobjConnection, GObj_DataHandler.DbName("Filter"))
                ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                    strTableName = GObj_DataHandler.GetTableResName("Filter")
                    bOpen = OpenDBConnectionEx(mobjConnection, GObj_DataHandler.SingleSQLDbName("Filter"))
                End If

                ' In the query built next, strTableName stays empty for Access. An empty domain or
                ' host drops that test, so conditions from every domain or host are read. "Order
                ' By Sno" restores the order SaveConditions wrote.
                If bOpen Then
                    'IF OPEN
                    'CREATE SIMPLE RECORDSET
                    strSQL = "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableName & "tblFilter] Where RLevel=" & Quotes(mstrResource) & " And STab=" & Quotes(mstrTab)
                    'ALL DOMAIN
                    strSQL = strSQL & IIf(Len(mstrDomain) = 0, "", " And [Domain Name]=" & Quotes(mstrDomain))
                    'CURRENT DOMAIN
                    strSQL = strSQL & IIf(Len(mstrHost) = 0, "", " And [Host Name]=" & Quotes(mstrHost)) & " Order By Sno"
                    If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        bFoundRecord = OpenRecordSet(mobjRecordSet, strSQL, mobjConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                    ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                        bFoundRecord = OpenRecordsetEx(mobjConnection, mobjRecordSet, strSQL)
                    End If
                    If bFoundRecord Then
                        ' The list is cleared only when a recordset opens; otherwise it keeps what
                        ' it held.
                        lbConditions.Items.Clear()
                        'LOAD CONDITIONS
                        While Not mobjRecordSet.EOF

                            lbConditions.Items.Add(mobjRecordSet.Fields("Conditions").Value)

                            mobjRecordSet.MoveNext()

                        End While

                    End If
                    If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        CloseRecordset(mobjRecordSet, True)
                    Else
                        CloseRecordsetEx(mobjRecordSet)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    CloseConnection(mobjConnection)
                Else
                    CloseDBConnectionEx(mobjConnection)
                End If
            Catch objError As Exception
                WriteToLog(Err.Number, Err.Number, MODULE_NAME, "LoadConditions")
            Finally

                If Not mobjConnection Is Nothing Then
                    mobjConnection = Nothing
                End If
                If Not mobjRecordSet Is Nothing Then
                    mobjRecordSet = Nothing
                End If
            End Try


        End Sub

        '**************************************************************************************
        ' Procedure       :LoadAllFields
        ' Parameters      :none
        ' Description     :LoadAllFields
        ' Return type     :none
        '**************************************************************************************


        Private Sub LoadAllFields()

            Dim bOpen As Boolean
            Dim objConnection As Object = Nothing
            Dim objRecordSet As Object = Nothing
            bOpen = False
            Dim bFoundRecord As Boolean = False

            'OPEN ADO CONNECTION
            Try
                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    objConnection = CreateObject("ADODB.Connection")
                    objRecordSet = CreateObject("ADODB.RecordSet")
                    bOpen = OpenConnection(objConnection, GObj_DataHandler.DbName("."))
                ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                    bOpen = OpenDBConnectionEx(objConnection, GObj_DataHandler.SingleSQLDbName("."))
                End If

                If bOpen Then
                    'IF OPEN
                    'CREATE SIMPLE RECORDSET
                    If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        bFoundRecord = OpenRecordSet(objRecordSet, Me.MStrWhere, objConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                    ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                        bFoundRecord = OpenRecordsetEx(objConnection, objRecordSet, Me.MStrWhere)
                    End If


                    If bFoundRecord Then
                        'IF THERE IS RECORD
                        'LOAD FIELDS
                        cbField.Items.Clear()
                        ' Fields come from the columns of the default query, not from the table.
                        ' Each entry is shown as "[Name]", and its ADO type code is stored in
                        ' ItemData at the same index for cbnAdd_Click to read back. Type 203 on
                        ' Access and 201 on SQL Server are not offered.
                        For I As Short = 0 To CShort(objRecordSet.Fields.Count - 1)

                            If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                                'DONT LOAD BLOB FIELDS
                                If objRecordSet.Fields(I).Type <> 203 Then
                                    cbField.Items.Add("[" & objRecordSet.Fields(I).Name & "]")

                                    Microsoft.VisualBasic.Compatibility.VB6.Support.SetItemData(cbField, _
                                        cbField.Items.Count - 1, objRecordSet.Fields(I).Type)
                                End If

                            ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                                If objRecordSet.Fields(I).Type <> 201 Then
                                    cbField.Items.Add("[" & objRecordSet.Fields(I).Name & "]")

                                    Microsoft.VisualBasic.Compatibility.VB6.Support.SetItemData(cbField, _
                                        cbField.Items.Count - 1, objRecordSet.Fields(I).Type)
                                End If

                            End If

                        Next I
                    End If
                    If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                        CloseRecordset(objRecordSet, True)
                    Else
                        CloseRecordsetEx(objRecordSet)
                    End If

                End If
                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    CloseConnection(objConnection)
                Else
                    CloseDBConnectionEx(objConnection)
                End If
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, MODULE_NAME, "LoadFields")
            End Try


        End Sub

        '**************************************************************************************
        ' Procedure       :LoadOperators
        ' Parameters      :none
        ' Description     :Load Operators based on field selected aka condition="!" etc "'
        ' Return type     :none
        '**************************************************************************************


        Private Sub LoadOperators()

            With cbOperator
                .Items.Clear()
                ' A field with no non-null values gets only "Is Null" and "Is Not Null", because
                ' LoadValuesOfFields skips nulls. Setting SelectedIndex to 0 below raises
                ' cbOperator_SelectedIndexChanged, which shows the value combo for "=" and hides
                ' it for "Is Null".
                If cbValues.Items.Count Then
                    'LOAD PRE DEFINED ADDITIONAL OPERATIONS
                    .Items.Add("=")
                    .Items.Add(">")
                    .Items.Add(">=")
                    .Items.Add("<")
                    .Items.Add("<=")
                    .Items.Add("<>")
                End If

                'DEFAULT OPERATORS
                .Items.Add("Is Null")
                .Items.Add("Is Not Null")
                'DEFAULT MOVE
                .SelectedIndex = 0
            End With
        End Sub

        '**************************************************************************************
        ' Procedure       :LoadValuesOfFields
        ' Parameters      :Value of values
        ' Description     :Fill combovalues on ado recordset
        ' Return type     :none
        '**************************************************************************************


        Private Sub LoadValuesOfFields(ByVal Value As String)

            'GET LIST OF UNIQUE(DISTINCT) AND SEQUENTIAL VALUES

            Dim iLen As Short
            Dim iFrom As Short
            Dim strSQL As String
            Dim mStrFields As String

            Try
                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    ' Uses the form-level connection, which for Access is created in
                    ' FilterForm_Activated, and closes it again at the end. Errors are logged, and
                    ' the combo keeps its previous contents if the failure comes before it is
                    ' cleared.
                    OpenConnection(mobjConnection, GObj_DataHandler.DbName("."))
                ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                    OpenDBConnectionEx(mobjConnection, GObj_DataHandler.SingleSQLDbName("."))
                End If

                'REMOVE EXTERNAL BRACE
                iFrom = InStr(MStrWhere, Replace(Replace(Value, "[", ""), "]", ""))
                iLen = InStrRev(Replace(MStrWhere, "[", " "), ".", iFrom)
                If iLen Then
                    'NORMALLY IT LOOKS FOR tablename.fieldname within the middle of select statement
                    iFrom = InStrRev(MStrWhere, ",", iLen)
                    If iFrom Then
                        'IF FOUND LOOK FOR PREVIOUS COMMA (MULTIPLE FIELD VALUES AVAILABLE)
                        Value = Mid(MStrWhere, iFrom + 1, iLen - iFrom - 1) & "." & Value
                    Else
                        'IF TABLE.FIELDNAME AT FIRST FIELD BEFORE FROM (ONLY ONE FIELD)
                        Value = Replace(Strings.Left(MStrWhere, iLen - 1), "Select", "") & "." & Value
                    End If
                End If

                ' The distinct-value query reuses the default query's text from its first "from"
                ' onwards, found case-insensitively through LCase. The "Order By" tail is cut next
                ' because SELECT DISTINCT cannot order by a column it does not select. That InStr
                ' is case-sensitive, so only that exact casing is removed.
                strSQL = "Select Distinct " & Value & Mid(MStrWhere, InStr(LCase(MStrWhere), "from")) 'SELECT ALL FIELDS AND REPLACE UNIQUE FIELD
                'TYPE (WITHOUT ORDER BY CLAUSE)
                If InStr(strSQL, "Order By") > 0 Then _
                    strSQL = Strings.Left(strSQL, InStr(strSQL, "Order By") - 1)

                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    OpenRecordSet(mobjRecordSet, strSQL, mobjConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                    OpenRecordsetEx(mobjConnection, mobjRecordSet, strSQL)
                End If


                cbValues.Items.Clear()

                While Not mobjRecordSet.EOF
                    ' Null values are skipped. A field whose values are all Null therefore leaves
                    ' cbValues empty, and LoadOperators then offers only the null tests.
                    If Not IsDBNull(mobjRecordSet.Fields(0).Value) Then
                        mStrFields = mobjRecordSet.Fields(0).Value
                        cbValues.Items.Add(mStrFields)
                        mStrFields = String.Empty
                    End If

                    mobjRecordSet.MoveNext()
                End While

                If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                    CloseRecordset(mobjRecordSet, False)
                Else
                    CloseRecordsetEx(mobjRecordSet)
                End If
                mobjConnection.Close()

                'INITIAL MOVE TO FIRST ITEM
                If cbValues.Items.Count Then cbValues.SelectedIndex = 0
            Catch ex As Exception
                WriteToLog(Err.Number, Err.Description, "FILTER OPERATION", "Filter Load values Returned Error")
            End Try
        End Sub


        '******************************************************************
        'WHAT      :  LOADCOMMAND()
        'WHY       :  ENABLE OR DISABLE THE TOOLBAR ITEMS BASED ON THE
        '             LIST CONTENT
        'INPUT     :  NIL
        'OUTPUT    :  ENABLE OR DISABLE
        '******************************************************************

        Private Sub LoadCommand()

            Dim sCaption As String

            'IF CONDITIONS IN THE CONDITIONS LIST
            If lbConditions.Items.Count > 0 Then

                'ENABLE AND BUTTON
                cbnAdd0.Text = "&AND to Filter"

                'ENABLE OR BUTTON
                cbnAdd1.Enabled = True

            Else

                ' OR stays unavailable until a first condition exists, since the first condition
                ' takes no preposition.
                cbnAdd1.Enabled = False 'ENSURE DISABLED (MAY BE INVISIBLE AT THE TIME OF FORM CREATION)

                'SET BUTTON CAPTION
                cbnAdd0.Text = "&Add to Filter"

            End If

            Toolbar1.Items("clear").Enabled = lbConditions.Items.Count > 0 'TOOLBAR CLEAR (REMOVE ALL)

            'TOOLBAR DELETE (REMOVE 1)
            Toolbar1.Items("delete").Enabled = lbConditions.Items.Count > 0
            'TOOLBAR OPEN
            Toolbar1.Items("open").Enabled = lbConditions.Items.Count > 0
            'TOOLBAR CLOSEEX
            Toolbar1.Items("closeex").Enabled = lbConditions.Items.Count > 0

            ' These two are settled here because sCaption below needs at least one item.
            If lbConditions.Items.Count = 0 Then
                'DISABLE UNUSED TOOLBAR ITEMS
                Toolbar1.Items("delclose").Enabled = False
                Toolbar1.Items("delopen").Enabled = False
                Exit Sub
            End If

            ' With nothing selected the first condition is inspected, matching CmdClick, which
            ' then acts on item 0.
            sCaption = IIf(lbConditions.SelectedIndex = -1, Microsoft.VisualBasic.Compatibility.VB6.Support.GetItemString(lbConditions, 0), Microsoft.VisualBasic.Compatibility.VB6.Support.GetItemString(lbConditions, lbConditions.SelectedIndex))

            ' SelectedIndex -1 and 0 both mean the first item, which has no preposition, so its
            ' bracket sits at position 1. Later items carry it at position 5.
            If lbConditions.SelectedIndex <= 0 Then
                'ENABLE IF FIRST ITEM IS SELECTED
                Toolbar1.Items("delopen").Enabled = Strings.Left(sCaption, 1) = "(" 'CHECK ITEM WITH PREPOSITION
            Else
                'ENABLE IF OTHER THAN FIRST ITEM IS SELECTED
                Toolbar1.Items("delopen").Enabled = Mid(sCaption, 5, 1) = "(" 'CHECK ITEM WITH PREPOSITION
            End If

            'ENABLE CLOSE ENTRY REMOVE BUTTON IF CLOSE PARENTHESIS FOUND
            Toolbar1.Items("delclose").Enabled = Strings.Right(sCaption, 1) = ")"

        End Sub

        '**************************************************************************************
        ' Procedure       :SaveConditions
        ' Parameters      :
        ' Description     :Save filter every time in tblFilter
        ' Return type     :
        '**************************************************************************************


        Private Sub SaveConditions()

            Dim I As Short 'LOOP
            Dim strTableName As String = String.Empty
            Dim bOpen As Boolean

            ' Unlike LoadConditions, the domain test is always present here, and for Access the
            ' table name has no prefix. The dynamic, pessimistic cursor lets the recordset delete
            ' and add rows.
            If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                OpenConnection(mobjConnection, GObj_DataHandler.DbName("Filter"))

                bOpen = OpenRecordSet(mobjRecordSet, "Select * from tblFilter Where RLevel=" & Quotes(mstrResource) & " And STab=" & Quotes(mstrTab) & " And [Domain Name]=" & Quotes(mstrDomain) & IIf(Len(mstrHost) = 0, "", " And [Host Name]=" & Quotes(mstrHost)) & " Order By Sno", mobjConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenDynamic, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockPessimistic, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
            ElseIf ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.SQL Then
                If OpenDBConnectionEx(mobjConnection, GObj_DataHandler.SingleSQLDbName("Filter")) Then
                    strTableName = GObj_DataHandler.GetTableResName("Filter")
                    bOpen = OpenRecordsetEx(mobjConnection, mobjRecordSet, "Select * from [" & ADConnectionManager.GetSQLTablesName() & strTableName & "tblFilter] Where RLevel=" & Quotes(mstrResource) & " And STab=" & Quotes(mstrTab) & " And [Domain Name]=" & Quotes(mstrDomain) & IIf(Len(mstrHost) = 0, "", " And [Host Name]=" & Quotes(mstrHost)) & " Order By Sno")
                End If
            End If
            If Not bOpen Then
                ' Nothing is saved when the filter database or its table cannot be opened.
                If Not mobjConnection Is Nothing AndAlso mobjConnection.State = 1 Then mobjConnection.Close()
                Exit Sub
            End If
            'FILTER WILL BE SAVED AS RESOURCE BASED
            'ONE ROW WILL BE UPDATED FOR EACH ITEM IN CONDITIONS LIST

            'CLEAR CONDITION FOR CURRENT DOMAIN BEFORE INSERT
            While Not mobjRecordSet.EOF

                ' Each delete is followed by a requery so that EOF reflects the rows still
                ' matching. The loop ends when none are left.
                mobjRecordSet.Delete()
                mobjRecordSet.requery()
            End While

            'SAVE ALL CONDITION TO [tblFilter]
            For I = 0 To lbConditions.Items.Count - 1

                ' Rows are written in list order with Sno 1 to n, e.g. three conditions get 1, 2
                ' and 3, which LoadConditions sorts on. An empty list leaves no rows, so saving an
                ' empty filter removes the stored one.
                mobjRecordSet.AddNew()
                mobjRecordSet("RLevel") = mstrResource
                mobjRecordSet("Domain Name") = mstrDomain
                mobjRecordSet("Host Name") = mstrHost
                mobjRecordSet("STab") = mstrTab
                'stored as ordered
                mobjRecordSet("Sno") = I + 1
                'READ FROM CONDITIONS LIST
                mobjRecordSet("Conditions") = Microsoft.VisualBasic.Compatibility.VB6.Support.GetItemString(lbConditions, I)
                mobjRecordSet.Update()

            Next I
            If ADConnectionManager.BackEndDatabase = Hyper_V_Suite_Common.mGlob.DatabaseOption.MDB Then
                CloseRecordset(mobjRecordSet, False)
            Else
                CloseRecordsetEx(mobjRecordSet)
            End If

            mobjConnection.Close()

        End Sub

        ''' ----------------------------------------------------------------------------------------------------
        ''' Procedure	:Toolbar1_MouseMove()
        ''' 
        ''' Purpose	: Shows the last condition in the tooltip of the delete button,
        '''             since the delete operation removes the last condition.
        ''' Inputs	: sender,e
        ''' Outputs	: 
        ''' ----------------------------------------------------------------------------------------------------

        Private Sub Toolbar1_MouseMove( _
        ByVal eventSender As System.Object, _
        ByVal eventArgs As System.Windows.Forms.MouseEventArgs) _
        Handles Toolbar1.MouseMove

            Dim Button As Short = eventArgs.Button \ &H100000
            Dim Shift As Short = System.Windows.Forms.Control.ModifierKeys \ &H10000
            Dim x As Single = eventArgs.X
            Dim y As Single = eventArgs.Y

            ' Delete is enabled only when the list is non-empty, so Count - 1 is a valid index.
            If Toolbar1.Items("delete").Enabled Then
                Toolbar1.Items("delete").ToolTipText = "Delete : " & _
                    Microsoft.VisualBasic.Compatibility.VB6.Support.GetItemString( _
                        lbConditions, lbConditions.Items.Count - 1)
            Else
                Toolbar1.Items("delete").ToolTipText = "Delete Condition       [Keyboard : Del]"
            End If


        End Sub

        '**************************************************************************************
        ' Procedure       :LoadAllFields_Original
        ' Parameters      :none
        ' Description     :load values into fields RECORDS MUST BE LOADED BEFORE CONNECTION CLOSES
        ' Return type     :none
        '**************************************************************************************


        Private Sub LoadAllFields_Original()

            Dim I As Short
            'OPEN ADO CONNECTION
            Try
                OpenConnection(mobjConnection, GObj_DataHandler.DbName("."))
                OpenRecordSet(mobjRecordSet, Me.MStrWhere, mobjConnection, Hyper_V_Suite_Common.mGlob.CursorTypeEnum.adOpenForwardOnly, Hyper_V_Suite_Common.mGlob.LockTypeEnum.adLockReadOnly, Hyper_V_Suite_Common.mGlob.CursorLocationEnum.adUseClient)
                cbField.Items.Clear()

                For I = 0 To CShort(mobjRecordSet.Fields.Count - 1)
                    'DONT LOAD BLOB FIELDS
                    If mobjRecordSet.Fields(I).Type <> 203 Then
                        cbField.Items.Add("[" & mobjRecordSet.Fields(I).Name & "]")
                        Microsoft.VisualBasic.Compatibility.VB6.Support.SetItemData(cbField, cbField.Items.Count - 1, mobjRecordSet.Fields(I).Type)
                    End If
                Next I
                'CLOSE RESOURCES
                CloseRecordset(mobjRecordSet, False)
                mobjConnection.Close()

            Catch ex As Exception
                WriteToLog(Err.Number, Err.Number, MODULE_NAME, "LoadFields_orgianl")

            End Try
        End Sub

    End Class
End Namespace
