Imports TEOShared
Imports TEOShared.SharedGlobals

''' <summary>
''' Lists the timed rules of the rules file, one row each. Double-clicking a row or Edit opens it
''' in frmEditTimedRule; New opens a new rule there and adds it on OK; Delete removes the selected
''' rule. OK saves the rules file and closes, Cancel closes without saving.
''' AllDone is raised when the window closes.
''' </summary>
Public Class frmGridRules
    Inherits Form

    Public Event AllDone()
    Public Event CheckHasNotBeenReceivedTimer()

    Public WithEvents lvwRules As ListView
    Public WithEvents cmdEdit As Button
    Public WithEvents cmdNew As Button
    Public WithEvents cmdDelete As Button
    Public WithEvents cmdOk As Button
    Public WithEvents cmdCancel As Button

    Private m_timedRules As CTimedRules
    Private WithEvents m_frmEditTimedRule As frmEditTimedRule
    ' The rule New opened in the editor; it is added on OK.
    Private m_newRule As CTimedRule
    ' Column settings keys, in column order, with their default widths.
    Private ReadOnly m_widthKeys() As String = {m_prefWidthGridRulesOrder, m_prefWidthGridRulesEnabled, m_prefWidthGridRulesName, m_prefWidthGridRulesTag,
        m_prefWidthGridRulesFolderName, m_prefWidthGridRulesConditions, m_prefWidthGridRulesActions, m_prefWidthGridRulesExceptions}

    Public Sub New()
        Text = "Timed email rules"
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(CInt(GetSetting(YSUtil_GetAppTitle, m_section, m_prefGridRulesWindowWidth, "900")), CInt(GetSetting(YSUtil_GetAppTitle, m_section, m_prefGridRulesWindowHeight, "400")))
        lvwRules = New ListView With {.Name = "lvwRules", .View = View.Details, .FullRowSelect = True, .MultiSelect = False, .HideSelection = False, .Location = New Point(8, 8),
            .Size = New Size(ClientSize.Width - 16, ClientSize.Height - 50), .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Dim titles() As String = {"Order", "Enabled", "Name", "Tag", "Folder", "Conditions", "Actions", "Exceptions"}
        Dim widths() As Integer = {50, 60, 150, 80, 120, 250, 250, 200}
        For i As Integer = 0 To titles.Length - 1
            lvwRules.Columns.Add(titles(i), CInt(GetSetting(YSUtil_GetAppTitle, m_section, m_widthKeys(i), CStr(widths(i)))))
        Next
        Dim buttonTop As Integer = ClientSize.Height - 34
        cmdEdit = New Button With {.Name = "cmdEdit", .Text = "Edit", .Location = New Point(8, buttonTop), .Size = New Size(75, 26), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        cmdNew = New Button With {.Name = "cmdNew", .Text = "New", .Location = New Point(91, buttonTop), .Size = New Size(75, 26), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        cmdDelete = New Button With {.Name = "cmdDelete", .Text = "Delete", .Location = New Point(174, buttonTop), .Size = New Size(75, 26), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        cmdOk = New Button With {.Name = "cmdOk", .Text = "OK", .Location = New Point(ClientSize.Width - 166, buttonTop), .Size = New Size(75, 26), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        cmdCancel = New Button With {.Name = "cmdCancel", .Text = "Cancel", .Location = New Point(ClientSize.Width - 83, buttonTop), .Size = New Size(75, 26), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.AddRange(New Control() {lvwRules, cmdEdit, cmdNew, cmdDelete, cmdOk, cmdCancel})
        CancelButton = cmdCancel
        ReloadGrid()
    End Sub

    ''' <summary>
    ''' Reads the rules file again and lists its rules; unsaved changes are dropped.
    ''' </summary>
    Public Sub ReloadGrid()
        m_timedRules = New CTimedRules
        m_timedRules.Load("")
        ShowRules()
    End Sub

    Private Sub ShowRules()
        lvwRules.Items.Clear()
        For i As Integer = 0 To m_timedRules.Count - 1
            With m_timedRules(i)
                lvwRules.Items.Add(New ListViewItem(New String() {CStr(.ExecutionOrder), CStr(.Enabled), .Name & "", .Tag & "", .MonitoredFolderListAsText() & "", .ConditionsAsText() & "", .ActionsAsText() & "", .ExceptionsAsText() & ""}))
            End With
        Next
    End Sub

    Private Sub lvwRules_DoubleClick(sender As Object, e As EventArgs) Handles lvwRules.DoubleClick
        cmdEdit.PerformClick()
    End Sub

    Private Sub cmdEdit_Click(sender As Object, e As EventArgs) Handles cmdEdit.Click
        If lvwRules.SelectedIndices.Count = 0 Then Exit Sub
        If m_frmEditTimedRule IsNot Nothing Then
            m_frmEditTimedRule.Activate()
            Exit Sub
        End If
        m_frmEditTimedRule = New frmEditTimedRule
        m_frmEditTimedRule.TimedRule = m_timedRules(lvwRules.SelectedIndices(0))
        m_frmEditTimedRule.Show()
    End Sub

    ''' <summary>
    ''' Opens a new rule in the editor, numbered after the rules in the grid as a rule made from a
    ''' selected email is: with 4 rules it gets execution order 5 and the name "Rule 5", and an ID
    ''' one past the highest the grid holds (5 for rules 1 to 4).
    ''' </summary>
    Private Sub cmdNew_Click(sender As Object, e As EventArgs) Handles cmdNew.Click
        If m_frmEditTimedRule IsNot Nothing Then
            m_frmEditTimedRule.Activate()
            Exit Sub
        End If
        Dim newId As Integer = 1
        For i As Integer = 0 To m_timedRules.Count - 1
            newId = Math.Max(newId, m_timedRules(i).TimedRuleId + 1)
        Next
        m_newRule = New CTimedRule With {.TimedRuleId = newId, .Name = "Rule " & (m_timedRules.Count + 1), .ExecutionOrder = m_timedRules.Count + 1,
            .Enabled = True, .DateCreated = Now, .DateModified = Now}
        m_frmEditTimedRule = New frmEditTimedRule
        m_frmEditTimedRule.NewRulePromptWanted = True
        m_frmEditTimedRule.TimedRule = m_newRule
        m_frmEditTimedRule.Show()
    End Sub

    Private Sub cmdDelete_Click(sender As Object, e As EventArgs) Handles cmdDelete.Click
        If lvwRules.SelectedIndices.Count = 0 OrElse m_frmEditTimedRule IsNot Nothing Then Exit Sub
        m_timedRules.Remove(m_timedRules(lvwRules.SelectedIndices(0)).TimedRuleId)
        ShowRules()
    End Sub

    Private Sub m_frmEditTimedRule_AllDone(results As MsgBoxResult) Handles m_frmEditTimedRule.AllDone
        m_frmEditTimedRule = Nothing
        If results = MsgBoxResult.Ok AndAlso m_newRule IsNot Nothing Then m_timedRules.Add(m_newRule)
        m_newRule = Nothing
        If results = MsgBoxResult.Ok Then ShowRules()
    End Sub

    ''' <summary>
    ''' Saves the rules file. A timer run already under way then does not save over it.
    ''' </summary>
    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        m_timedRules.Save("")
        SaveSetting(YSUtil_GetAppTitle, m_section, m_prefTimerCanSaveRules, "False")
        For i As Integer = 0 To m_timedRules.Count - 1
            If m_timedRules(i).Condition.HasNotBeenReceivedWithinWanted Or m_timedRules(i).Condition.HasNotBeenReceivedByWanted Then
                RaiseEvent CheckHasNotBeenReceivedTimer()
                Exit For
            End If
        Next
        Close()
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        Close()
    End Sub

    Private Sub frmGridRules_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If m_frmEditTimedRule IsNot Nothing Then m_frmEditTimedRule.Close()
        For i As Integer = 0 To m_widthKeys.Length - 1
            SaveSetting(YSUtil_GetAppTitle, m_section, m_widthKeys(i), CStr(lvwRules.Columns(i).Width))
        Next
        SaveSetting(YSUtil_GetAppTitle, m_section, m_prefGridRulesWindowWidth, CStr(ClientSize.Width))
        SaveSetting(YSUtil_GetAppTitle, m_section, m_prefGridRulesWindowHeight, CStr(ClientSize.Height))
        RaiseEvent AllDone()
    End Sub

End Class
