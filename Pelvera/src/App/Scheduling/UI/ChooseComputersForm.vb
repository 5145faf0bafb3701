' Lets the user tick domains or servers in an enterprise tree and hands the picks back to the
' calling form. Before the form loads, the caller sets GStr_SrcFrmName, and where needed the task
' name, domain list or domain name, which decides how Load fills tvwEnterprise and which entries
' start ticked. The tvSel tree acts as a keyed set of current picks. Load seeds it, node clicks or
' Space/Enter add and remove keys, and lazy expansion re-ticks newly loaded nodes from it. On OK,
' when the source is frmSelectHosts, the picks are written into the ListBox passed to the
' constructor.
Imports Pelvera.Hyper_V.UI
Imports Hyper_V_Suite_Common

Namespace App.Scheduling.UI
Partial Class ChooseComputersForm

    Public gstrTaskName As String
    Public GStr_SrcFrmName, GStr_DomLst As String
    Public GStrDomainName As String
    Public GBUnloadNow As Boolean
    ''' <summary>
    ''' Set by arrow keys so that the next NodeMouseClick is ignored once; cleared by Space/Enter or
    ''' by any other key.
    ''' </summary>
    Private mBKeyPress As Boolean

    ''' <summary>
    ''' Replaced by the constructor argument, so the caller's own ListBox object is the one filled
    ''' on OK.
    ''' </summary>
    Dim mLstHosts As New ListBox
    ''' <summary>
    ''' Counts ticked servers only when the source is frmComparison0, and is capped at mcintMaxEP.
    ''' </summary>
    Private mIntNumberOfEPS As Short
    Private Const mcintMaxEP As Short = 5

    Public Sub New(ByVal objLIstView As ListBox)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Load reads the existing host names from this list, and cbnOK_Click clears and refills
        ' it.
        mLstHosts = objLIstView
    End Sub

#Region "Form Eventss"

    Private Sub cbnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)

        Close()

    End Sub

    Private Sub cbnOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cbnOK.Click
        Dim intCount1 As Integer
        Dim objListBox As Object = Nothing

        ' Any runtime error in this handler skips to the next statement instead of stopping, so a
        ' failure can leave the list partly filled.
        On Error Resume Next

        Select Case GStr_SrcFrmName
            Case "frmSelectHosts"
                If GStr_SrcFrmName = "frmSelectHosts" Then
                    objListBox = mLstHosts

                End If

                With objListBox
                    .Items.Clear()
                    For intCount1 = 0 To tvSel.Nodes.Count - 1

                        ' Keeps the text after the first backslash. For example, key "DCORP\HOST1"
                        ' gives "HOST1". A key with no backslash makes InStr return 0, so the
                        ' whole key, "D" prefix included, is added.
                        .Items.Add(Mid(tvSel.Nodes.Item(intCount1).Name, InStr(tvSel.Nodes.Item(intCount1).Name, "\") + 1))

                    Next intCount1

                End With

        End Select

        Close()

    End Sub
    Private Sub frmChooseDomains_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim arrDomSel() As String
        Dim intCount As Short
        Dim objListBox As Object = Nothing

        On Error Resume Next

        Select Case GStr_SrcFrmName
            Case "frmSchedule"
                ' Fills the tree with domains only, and every domain node starts with the
                ' unchecked image.
                FillTreeWithDomains(tvwEnterprise, False, img16, True, "uncheckednew")
                Me.Text = "Select Domains/Servers for " & Quotes(gstrTaskName)

                If GStr_DomLst <> "" Then
                    ' GStr_DomLst is comma-separated. Only entries without a backslash, which are
                    ' domains, get the "checkednew" image here. The domain nodes sit under the
                    ' Enterprise root, so the whole tree is searched.
                    arrDomSel = Split(GStr_DomLst, ",")
                    For intCount = 0 To UBound(arrDomSel)
                        ' Keys in tvSel are "D" plus the entry, matching the keys of the tree
                        ' nodes so that Find and removal can locate them.
                        tvSel.Nodes.Add("D" & arrDomSel(intCount), "")
                        If InStr(arrDomSel(intCount), "\") = 0 Then
                            ' Passing True searches every level, because domain nodes are not
                            ' roots.
                            For Each tvwFound As System.Windows.Forms.TreeNode In tvwEnterprise.Nodes.Find("D" & arrDomSel(intCount), True)
                                tvwFound.ImageKey = "checkednew"
                            Next

                        End If
                    Next intCount

                End If

                Erase arrDomSel

            Case "frmSelectHosts"
                tvwEnterprise.ShowRootLines = True
                tvwEnterprise.ShowLines = True
                tvwEnterprise.ShowPlusMinus = True
                ' Loads the servers of GStrDomainName directly, unlike the frmSchedule case, which
                ' loads domains.
                FillTreeWithComputers(tvwEnterprise, Nothing, img16, False, "uncheckednew", GStrDomainName, False)
                Me.Text = "Select Servers for " & Quotes(GStrDomainName)

                If GStr_SrcFrmName = "frmSelectHosts" Then
                    objListBox = mLstHosts

                End If

                For intCount = 0 To objListBox.Items.Count - 1
                    ' Builds keys like "DCORP\HOST1", the "name\" pattern that SetNodeChecked
                    ' matches.
                    tvSel.Nodes.Add("D" & GStrDomainName & "\" & objListBox.Items(intCount), "")

                Next intCount

                SetNodeChecked()

        End Select

        ' Expanding the first root raises AfterExpand, which performs the lazy fill of its
        ' children.
        tvwEnterprise.Nodes.Item(0).Expand()

    End Sub
    Public Sub tvwEnterprise_AfterExpand(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeViewEventArgs) Handles tvwEnterprise.AfterExpand
        Dim newNode As System.Windows.Forms.TreeNode = eventArgs.Node

        ' Nodes with the "net" image are never filled here.
        If newNode.ImageKey = "net" Then Exit Sub

        ' Add nodes if necessary
        If newNode.FirstNode.ImageKey = "torch" Then
            ' For frmComparison1, loaded computers get the "greencomputer" image, which neither
            ' branch of NodeMouseClick handles, so clicking them changes nothing.
            If GStr_SrcFrmName = "frmComparison1" Then
                FillTreeWithComputers(tvwEnterprise, newNode, img16, False, "greencomputer", "", True)

            Else
                FillTreeWithComputers(tvwEnterprise, newNode, img16, False, "uncheckednew", "", True)

            End If

            ' The "torch" child is a placeholder. It is still first only if the fill added
            ' nothing, and in that case there is nothing to re-tick.
            If newNode.FirstNode.ImageKey <> "torch" Then
                SetNodeChecked(newNode)

            End If

            System.Windows.Forms.Application.DoEvents()

        End If
    End Sub

#End Region

#Region "Custom Functions"
    Private Sub tvwEnterprise_KeyDown(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyEventArgs) Handles tvwEnterprise.KeyDown
        Dim KeyCode As Short = eventArgs.KeyCode
        Dim Shift As Short = eventArgs.KeyData \ &H10000

        Select Case KeyCode
            Case System.Windows.Forms.Keys.Left ' Left Arrow
                mBKeyPress = True

            Case System.Windows.Forms.Keys.Up ' Up Arrow
                mBKeyPress = True

            Case System.Windows.Forms.Keys.Right ' Right Arrow
                mBKeyPress = True

            Case System.Windows.Forms.Keys.Down ' Down Arrow
                mBKeyPress = True

            Case Else
                mBKeyPress = False

        End Select

    End Sub

    Private Sub tvwEnterprise_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles tvwEnterprise.KeyPress
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)

        On Error Resume Next

        ' 32 is Space and 13 is Enter. Both toggle the selected node through the same path as a
        ' mouse click.
        If KeyAscii = 32 Or KeyAscii = 13 Then
            KeyAscii = 0
            mBKeyPress = False
            tvwEnterprise_NodeMouseClick(tvwEnterprise, New System.Windows.Forms.TreeNodeMouseClickEventArgs(tvwEnterprise.SelectedNode, System.Windows.Forms.MouseButtons.None, 0, 0, 0))

        End If

        ' Sets the character to Chr(0) and marks it handled, so the tree does not also process
        ' Space or Enter.
        eventArgs.KeyChar = Chr(KeyAscii)

        If KeyAscii = 0 Then
            eventArgs.Handled = True

        End If
    End Sub
    Private Sub tvwEnterprise_NodeMouseClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEnterprise.NodeMouseClick
        Dim selNode As System.Windows.Forms.TreeNode = eventArgs.Node

        On Error Resume Next

        ' A click that follows an arrow key is swallowed once, and the flag is reset.
        If mBKeyPress Then
            mBKeyPress = False
            Exit Sub

        End If

        If selNode.ImageKey = "uncheckednew" Then
            If GStr_SrcFrmName = "frmComparison0" Then
                ' For example, with five servers already ticked, a sixth click shows the message
                ' and leaves the node unchecked.
                If mIntNumberOfEPS >= mcintMaxEP Then
                    MsgBox("Not More than " & mcintMaxEP & " servers can be compared.", MsgBoxStyle.Information, GStr_MsgCap)
                    Exit Sub

                Else
                    mIntNumberOfEPS = mIntNumberOfEPS + 1

                End If

            End If

            selNode.ImageKey = "checkednew"
            selNode.SelectedImageKey = "checkednew"

            If selNode.Name = "" Then
                tvSel.Nodes.Add("D" & selNode.Text, selNode.Text)

            Else
                tvSel.Nodes.Add(selNode.Name, selNode.Name)

            End If

        ElseIf selNode.ImageKey = "checkednew" Then
            selNode.ImageKey = "uncheckednew"
            selNode.SelectedImageKey = "uncheckednew"

            If GStr_SrcFrmName = "frmComparison0" Then
                mIntNumberOfEPS = mIntNumberOfEPS - 1

            End If

            tvSel.Nodes.RemoveAt(tvSel.Nodes.Item((IIf((selNode.Name <> ""), selNode.Name, "D" & selNode.Text))).Index)

        End If

    End Sub
    Private Sub SetNodeChecked(Optional ByRef tvwOValue As System.Windows.Forms.TreeNode = Nothing)
        On Error Resume Next
        If tvSel.Nodes.Count = 0 Then Exit Sub

        Dim n As System.Windows.Forms.TreeNode = tvSel.Nodes.Item(0)
        Do
            ' Ticks any loaded tree node whose key lies under the given node, that is, any key
            ' containing its text followed by a backslash.
            If InStr(n.Name, tvwOValue.Text & "\") Then
                For Each tvwFound As System.Windows.Forms.TreeNode In tvwEnterprise.Nodes.Find(n.Name, True)
                    tvwFound.ImageKey = "checkednew"
                Next

            End If

            ' Walks tvSel's root-level entries in order until the last one.
            n = n.NextNode
        Loop Until n Is Nothing

    End Sub
#End Region


End Class
End Namespace
