' Property page for a timed email rule engine, hosted through IModulePropAPI. The host calls
' SetHost, LoadValues reads registry settings into the controls, and Apply writes them back; every
' user edit goes through SetDirty so the host can read Dirty. Buttons start and stop the shared
' timer form kept in GlobalShared, open the report file, and import rules from other add-ins'
' settings sections, from stale-email XML rules, or through a rule grid form. The imports share
' one lazily created RDO session in m_rdoSession. Each one loads the existing CTimedRules, appends
' new CTimedRule objects (built by ImportKeywordsRule, ImportContactsRule or inline), and saves
' once at the end. Mouse moves and group entries send localized help text to the host through
' HandleMouseMove.
Imports System.Drawing.Printing
Imports Microsoft.Office.Interop
Imports System.Collections.Generic

Imports HookLibrary
Imports ElnetoShared
Imports TEOShared
Imports TimedEmailOrganizer.TimedEmailOrganizerShared

''' <summary>
''' The ProgId attribute registers the class for COM creation under the name "UC1_NET.UC1".
''' </summary>
<System.Runtime.InteropServices.ProgId("UC1_NET.UC1")> _
Public Class UC1
    Implements ElnetoInterfaceEngine.IModulePropAPI
    '=================================================================================
    Private m_host As Object
    ''' <summary>
    ''' Set by SetDirty on user edits and cleared after the initial load in UserControl_Show and at
    ''' the end of Apply; the host reads it through Dirty.
    ''' </summary>
    Private m_isDirty As Boolean
    ''' <summary>
    ''' True while code fills the controls from settings. The CheckedChanged and TextChanged
    ''' handlers that fire during loading therefore do not mark the page dirty, and chkShowEngine
    ''' neither saves nor shows its note.
    ''' </summary>
    Private m_initializing As Boolean

    ''' <summary>
    ''' Name of the control whose help text was last sent to the host. HandleMouseMove skips
    ''' repeated moves over the same control; an empty name or the "ResetHelpText" message clears it
    ''' so the next move sends help again.
    ''' </summary>
    Private m_lastHotHelp As String
    ''' <summary>
    ''' Passed to the host with every help update; RefreshErrorState empties it on each edit.
    ''' </summary>
    Private m_errorState As String
    ''' <summary>
    ''' Control Name to help text, built by LoadHelpText from m_langStrings.
    ''' </summary>
    Private m_helpTexts As Dictionary(Of String, String)
    ''' <summary>
    ''' Filled by YSUtil_LoadLanguageStrings for m_section. LoadHelpText and
    ''' SetControlsWithLocalStrings both read from it, so it must be loaded before either runs.
    ''' </summary>
    Private m_langStrings As Dictionary(Of String, String)
    ''' <summary>
    ''' Created on the first import click and reused by every later import. ImportKeywordsRule,
    ''' ImportContactsRule and ImportDSERules call into it without creating it, so an import button
    ''' handler must run first.
    ''' </summary>
    Private m_rdoSession As Redemption.RDOSession

    ''' <summary>
    ''' Keystroke chosen on the page, held in memory. LoadValues converts it from the stored display
    ''' text, cmdChooseHotkeyEx replaces it, and Apply persists only its display text.
    ''' </summary>
    Private m_hotkeyExecuteRules As KeyStroke

    '=================================================================================
    'Declarations
    Private Const m_section As String = "TimedEmailOrganizer"

    ''' <summary>
    ''' Registry value names for the hotkey: the enabled flag, the current display text, and the
    ''' display text last announced to the engine, which Apply compares against to decide whether
    ''' the engine must refresh.
    ''' </summary>
    Private Const m_hotkeyExecuteRulesEnabled As String = "HotkeyExecuteRulesEnabled"
    Private Const m_hotkeyExecuteRulesDisplay As String = "HotkeyExecuteRules"
    Private Const m_hotkeyOldKeystrokeDisplay As String = "HotkeyOldKeystrokeDisplay"


    '=================================================================================
    Private Const SW_SHOWNORMAL = 1

    ''' <summary>
    ''' Declared through the ANSI entry point. cmdViewReport calls it with the "Open" verb so the
    ''' shell opens the report in the program associated with its file type, in a normal window.
    ''' </summary>
    Private Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" (ByVal hWnd As Integer, ByVal lpOperation As String, ByVal lpFile As String, ByVal lpParameters As String, ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer

    '=================================================================================
    Private Sub SetDirty()
        ' Only user edits count: while m_initializing is set, both the flag and the late-bound
        ' OnStatusChange call to the host are skipped.
        If Not m_initializing Then
            m_isDirty = True
            If Not m_host Is Nothing Then
                m_host.OnStatusChange()
            End If
        End If
        'If the user sets a value in the current category then removes it we lose the
        'error state and don't correct it.
        RefreshErrorState()
    End Sub


    ''' <summary>
    ''' Each settings control's change handler only calls SetDirty; the values are read from the
    ''' controls and saved in Apply, not here.
    ''' </summary>
    Private Sub chkTimerEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTimerEnabled.CheckedChanged
        SetDirty()
    End Sub

    Private Sub txtTimerGranularity_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTimerGranularity.TextChanged
        SetDirty()
    End Sub

    ''' <summary>
    ''' Only one timer form exists at a time, kept in GlobalShared.m_myFrmTimer, where LoadValues,
    ''' UC1_VisibleChanged and chkShowEngine also look for it. A click while a form already exists
    ''' does nothing.
    ''' </summary>
    Private Sub cmdStartEngine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStartEngine.Click
        On Error GoTo ErrorHandler

        If GlobalShared.m_myFrmTimer Is Nothing Then
            GlobalShared.m_myFrmTimer = New TimedEmailOrganizer.frmTimer
            GlobalShared.m_myFrmTimer.Show()
            ' Swap the button states so only Stop is available while the form exists, the same
            ' state LoadValues shows for a running timer.
            Me.cmdStartEngine.Enabled = False
            Me.cmdStopEngine.Enabled = True

            Me.lblEngineProcess.Text = "TEO Timer is running"
        End If

        Exit Sub
ErrorHandler:
        ' Failures are shown in a message box and not passed on to the host.
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.cmdStartEngine")
        Exit Sub
    End Sub

    Private Sub cmdStopEngine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStopEngine.Click
        On Error GoTo ErrorHandler
        ' Closing the form and clearing the shared reference together lets a later Start create a
        ' fresh form, and makes the other checks of m_myFrmTimer treat the timer as stopped.
        GlobalShared.m_myFrmTimer.Close()
        GlobalShared.m_myFrmTimer = Nothing
        ' Restore the stopped state: Start enabled, Stop disabled, matching LoadValues when no
        ' form exists.
        Me.cmdStartEngine.Enabled = True
        Me.cmdStopEngine.Enabled = False

        Me.lblEngineProcess.Text = "TEO Timer is not running"

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.cmdStopEngine")
        Exit Sub
    End Sub

    Private Sub chkHotkeyEnabled_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkHotkeyEnabled.CheckedChanged
        SetDirty()
    End Sub

    Private Sub cmdChooseHotkeyEx_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdChooseHotkeyEx.Click
        ' Start from the current keystroke so the chooser can show it. The host's ChooseHotkey may
        ' update retKeycode, and the result is kept only when the user confirms with Ok. Nothing
        ' is written until Apply.
        Dim retKeycode As KeyStroke = m_hotkeyExecuteRules
        Dim retVal As MsgBoxResult
        Dim hotkeyDisplay As String
        retVal = m_host.ChooseHotkey(m_section, retKeycode)
        If retVal = MsgBoxResult.Ok Then
            m_hotkeyExecuteRules = retKeycode


            ' The label shows the same display text that Apply later stores and LoadValues
            ' converts back into a keystroke.
            hotkeyDisplay = CYSUtil.YSUtil_GetHotkeyDisplayText(retKeycode)
            Me.lblHotkeyExecuteRules.Text = hotkeyDisplay
            SetDirty()
        End If
    End Sub

   
    Private Sub chkOutgoingCopyWanted_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOutgoingCopyWanted.CheckedChanged
        SetDirty()
    End Sub

    Private Sub chkIncomingCopyWanted_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIncomingCopyWanted.CheckedChanged
        SetDirty()
    End Sub

    Private Sub chkReportWanted_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkReportWanted.CheckedChanged
        SetDirty()
    End Sub

    Private Sub cmdViewReport_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdViewReport.Click
        Dim myFullFileName As String
        Dim myFilePath As String
        Dim myNumFiles As Integer
        On Error GoTo ErrorHandler


        ' A single report file is opened at a time.
        Me.OpenFileDialog1.Multiselect = False

        Dim myMRU As String
        ' Folder a report was last opened from, saved below after a successful pick; empty when it
        ' was never set.
        myMRU = GetSetting(YSUtil_GetAppTitle, m_section, "MRUReportPath", "")

        ' The dialog starts in the last recorded report folder, or else in the application data
        ' folder, where the report is written.
        If myMRU <> "" Then
            OpenFileDialog1.FileName = "Timed Email Organizer Report.txt"
            OpenFileDialog1.InitialDirectory = myMRU
        Else
            OpenFileDialog1.FileName = "Timed Email Organizer Report.txt"
            OpenFileDialog1.InitialDirectory = YSUtil_GetAppDataFolder()
        End If

        OpenFileDialog1.DefaultExt = ""
        OpenFileDialog1.Title = "Find Report Files"
        OpenFileDialog1.Filter = "Report Files (*.txt)|*.txt|All Files (*.*)|*.*"
        ' CheckFileExists makes the dialog refuse names that do not exist, so only an existing
        ' file reaches ShellExecute.
        OpenFileDialog1.CheckFileExists = True

        Dim retVal As DialogResult

        retVal = OpenFileDialog1.ShowDialog()

        ' Cancelling the dialog does nothing; only OK saves the folder and opens the file.
        If (retVal = DialogResult.OK) Then
            myNumFiles = 1
            myFullFileName = OpenFileDialog1.FileName
            myFilePath = System.IO.Path.GetDirectoryName(myFullFileName)

            ' Only the folder is stored, so the next open starts there while the file name is
            ' reset to the default report name.
            SaveSetting(YSUtil_GetAppTitle, m_section, "MRUReportPath", myFilePath)


            ShellExecute(0, "Open", myFullFileName, "", "", SW_SHOWNORMAL)

        End If
        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "TimedEmailOrganizer.cmdViewReport")
        Exit Sub
    End Sub

    Private Sub chkShowEngine_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowEngine.CheckedChanged
        ' SetDirty runs first so the change is also saved by Apply.
        SetDirty()
        ' Only a user check acts at once: the setting is saved and an existing timer form is made
        ' visible. If no form exists, the user is told the window appears after a restart or the
        ' next run. Unchecking does nothing here and is saved by Apply.
        If Not m_initializing Then
            If chkShowEngine.Checked = True Then
                SaveSetting(YSUtil_GetAppTitle, m_section, "ShowEngineWanted", CStr(True))
                If Not GlobalShared.m_myFrmTimer Is Nothing Then
                    GlobalShared.m_myFrmTimer.Visible = True
                Else
                    MsgBox("Note: The Timer Engine must be stopped and started in order to see the engine window, or simply wait until the timer causes it to run again.", MsgBoxStyle.OkOnly, "Timed Email Organizer")
                End If
            End If
        End If
    End Sub

    Private Sub chkDebugLog_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDebugLog.CheckedChanged
        SetDirty()
    End Sub

    Private Sub cboOutlookProfiles_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetDirty()
    End Sub

    Private Sub txtRDOExchangeUserName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetDirty()
    End Sub

    Private Sub txtRDOExchangeMailboxServerName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetDirty()
    End Sub

    Private Sub txtROHExchangeUserName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetDirty()
    End Sub

    Private Sub txtROHExchangeSMTPAddress_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetDirty()
    End Sub

    Private Sub txtROHExchangePassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        SetDirty()
    End Sub

    ''' <summary>
    ''' m_engine.olApp supplies the Outlook application object. The RDO session is created once from
    ''' the ProgId "SSOutlook.SSRDOSession" and given Outlook's MAPIOBJECT, so it works on the same
    ''' MAPI session Outlook already has. The grid form receives both objects and is shown
    ''' modelessly, so this handler returns right away.
    ''' </summary>
    Private Sub cmdImportOutlookRules_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImportOutlookRules.Click
        On Error GoTo ErrorHandler
        Dim mapiNamespace As Outlook.NameSpace
        Dim theOutlook As Outlook.Application

        theOutlook = m_engine.olApp

        If m_rdoSession Is Nothing Then
            mapiNamespace = theOutlook.GetNamespace("MAPI")
            ' Creating the session only when m_rdoSession is Nothing lets all import buttons share
            ' it.
            m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
            m_rdoSession.MAPIOBJECT = mapiNamespace.MAPIOBJECT
            mapiNamespace = Nothing
        End If

        Dim myFrmGridPowerRules As New frmGridPowerRules
        myFrmGridPowerRules.olApp = theOutlook
        myFrmGridPowerRules.RDOSession = m_rdoSession
        myFrmGridPowerRules.Show()
        theOutlook = Nothing

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.cmdImportOutlookRules")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same lazy session setup as the other import buttons; ImportDSERules resolves folders through
    ''' m_rdoSession, so the session must exist before it is called.
    ''' </summary>
    Private Sub cmdImportDSE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImportDSE.Click
        On Error GoTo ErrorHandler
        Dim theOutlook As Outlook.Application
        Dim mapiNamespace As Outlook.NameSpace

        If m_rdoSession Is Nothing Then
            theOutlook = m_engine.olApp
            mapiNamespace = theOutlook.GetNamespace("MAPI")
            m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
            m_rdoSession.MAPIOBJECT = mapiNamespace.MAPIOBJECT
            mapiNamespace = Nothing
            theOutlook = Nothing

        End If

        ' The Boolean result is not checked; ImportDSERules reports its own errors and results to
        ' the user.
        ImportDSERules()


        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.cmdDSERules")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same session setup, then imports from the "MailOrganizer" settings section.
    ''' </summary>
    Private Sub cmdImportIMO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImportIMO.Click
        On Error GoTo ErrorHandler
        Dim theOutlook As Outlook.Application
        Dim mapiNamespace As Outlook.NameSpace

        If m_rdoSession Is Nothing Then
            theOutlook = m_engine.olApp
            mapiNamespace = theOutlook.GetNamespace("MAPI")
            m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
            m_rdoSession.MAPIOBJECT = mapiNamespace.MAPIOBJECT
            mapiNamespace = Nothing
            theOutlook = Nothing
        End If

        ImportIMORules()

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.cmdIMORules")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Same session setup, then imports from the "SentOrganizer" settings section.
    ''' </summary>
    Private Sub cmdImportSIO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImportSIO.Click
        On Error GoTo ErrorHandler
        Dim theOutlook As Outlook.Application
        Dim mapiNamespace As Outlook.NameSpace

        If m_rdoSession Is Nothing Then
            theOutlook = m_engine.olApp
            mapiNamespace = theOutlook.GetNamespace("MAPI")
            m_rdoSession = CreateObject("SSOutlook.SSRDOSession")
            m_rdoSession.MAPIOBJECT = mapiNamespace.MAPIOBJECT
            mapiNamespace = Nothing
            theOutlook = Nothing
        End If

        ImportSIORules()

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.cmdSIORules")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Turns the settings stored under the "MailOrganizer" section into timed rules appended to the
    ''' saved list. Keys are sorted and walked in groups that share their first six characters: a
    ''' "Keyword" group becomes a keyword rule and an "Assoc" group a contacts rule. Returns True
    ''' when the walk finishes; it stays False when the existing rules cannot be loaded or an error
    ''' is caught.
    ''' </summary>
    Private Function ImportIMORules() As Boolean
        On Error GoTo ErrorHandler

        Dim currentRules As New TEOShared.CTimedRules
        Dim ruleCount As Integer
        Dim moreKeys As Boolean

        Dim myCriteriaKey As String
        Dim myCriteriaValue As String
        Dim myPrefix As String
        Dim myPreviousPrefix As String

        Dim myKeywordsRDOFolder As TEOShared.CRDOFolder
        Dim myKeywords As String
        Dim myContactsRDOFolder As TEOShared.CRDOFolder
        Dim myContacts As TEOShared.CRDORecipients
        Dim myRDORecipient As TEOShared.CRDORecipient
        Dim ok As Boolean
        Dim myProgressBar As frmProgress
        Dim count As Integer
        Dim theRule As TEOShared.CTimedRule
        Dim i As Integer

        Dim allArguments As String(,)

        'get the existing list
        ok = currentRules.Load()
        ' Stop before changing anything when the current rules cannot be loaded; loading first
        ' also means new rules are numbered after the existing ones.
        If Not ok Then
            Exit Function
        End If
        Dim upperBound As Short
        'get the unordered list of rules
        myProgressBar = New frmProgress
        ' The progress form shows 0 to 100 percent of the keys walked.
        myProgressBar.Show()
        myProgressBar.ProgressBar1.Minimum = 0
        myProgressBar.ProgressBar1.Maximum = 100
        myProgressBar.ProgressBar1.Value = 0
        myProgressBar.lblStatus.Text = "Running"

        'make an ordered list of retrieved rules
        allArguments = GetAllSettings(YSUtil_GetAppTitle, "MailOrganizer")
        ' UBound on the first dimension gives the last row index: with 10 stored settings
        ' upperBound is 9.
        upperBound = UBound(allArguments)
        ' Sorting by key puts all keys that share a leading six-character prefix next to each
        ' other, which the grouping loops below depend on; the order returned by GetAllSettings is
        ' not relied on.
        Dim myList As New SortedList
        For i = 0 To upperBound
            myCriteriaKey = allArguments(i, 0)
            myCriteriaValue = allArguments(i, 1)
            myList.Add(myCriteriaKey, myCriteriaValue)
        Next
        'myList now contains all the entries
        'myList contains complete rules

        ruleCount = 0
        ' i indexes myList. Each branch below leaves i at the first key it has not yet consumed,
        ' so the next outer pass examines that key.
        i = 0
        moreKeys = True
        Do While moreKeys
            myCriteriaKey = myList.GetKey(i)
            myCriteriaValue = myList.GetByIndex(i)
            ' A key containing "Keyword" starts a keyword group. Its folder fields and keyword
            ' list are gathered until the prefix changes, then turned into one rule.
            If myCriteriaKey.Contains("Keyword") Then
                myKeywords = ""
                myPrefix = myCriteriaKey.Substring(0, 6)
                myPreviousPrefix = myPrefix
                myKeywordsRDOFolder = New TEOShared.CRDOFolder
                ' After each step myPreviousPrefix holds the previous key's prefix and myPrefix the
                ' current one. The loop therefore ends on the first key whose prefix differs: a
                ' run of keys starting "AAAAAA" stops at the first key starting "BBBBBB".
                Do While myPrefix = myPreviousPrefix
                    ' FolderCount values are recognized and ignored; only the folder name, IDs and
                    ' keyword text are used.
                    If myCriteriaKey.Contains("FolderCount") Then
                    ElseIf myCriteriaKey.Contains("FolderName") Then
                        myKeywordsRDOFolder.FullPathName = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("FolderEntryId") Then
                        myKeywordsRDOFolder.EntryId = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("FolderStoreId") Then
                        myKeywordsRDOFolder.StoreId = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("Keywords") Then
                        myKeywords = myCriteriaValue
                    End If
                    'move to the next pair
                    i = i + 1
                    ' Running past the last key ends both loops, and the group collected so far is
                    ' still turned into a rule below.
                    If i > upperBound Then
                        moreKeys = False
                        Exit Do
                    End If
                    myCriteriaKey = myList.GetKey(i)
                    myCriteriaValue = myList.GetByIndex(i)


                    myPreviousPrefix = myPrefix
                    ' A key of five characters or fewer is used whole as its prefix, because
                    ' Substring(0, 6) needs at least six characters. Such a key can never equal a
                    ' six-character prefix, so it ends the group.
                    If myCriteriaKey.Length > 5 Then
                        myPrefix = myCriteriaKey.Substring(0, 6)
                    Else
                        myPrefix = myCriteriaKey
                    End If


                Loop

                ' Number the new rule after those already in the list: with 3 loaded rules and
                ' none added yet it becomes "Rule 4" with ExecutionOrder 4.
                ruleCount = currentRules.Count + 1

                'create a rule
                theRule = ImportKeywordsRule(ruleCount, myKeywordsRDOFolder, myKeywords, "Incoming Mail Organizer")
                ' ImportKeywordsRule returns Nothing when the keywords are empty, the target
                ' folder does not resolve or an error occurs; such groups are neither added nor
                ' counted.
                If theRule Is Nothing Then
                    'error
                Else
                    ok = currentRules.Add(theRule)
                    If ok Then
                        count = count + 1
                    Else
                        'error
                    End If
                End If
                theRule = Nothing
                myKeywordsRDOFolder = Nothing
            ElseIf myCriteriaKey.Contains("Assoc") Then
                myPrefix = myCriteriaKey.Substring(0, 6)
                myPreviousPrefix = myPrefix
                'ok, we've found the beginning of a keyword association
                ' keep going until we see a new non assoc string
                myContactsRDOFolder = New TEOShared.CRDOFolder
                myContacts = New TEOShared.CRDORecipients

                Do While myPrefix = myPreviousPrefix
                    If myCriteriaKey.Contains("FolderCount") Then
                    ElseIf myCriteriaKey.Contains("FolderName") Then
                        myContactsRDOFolder.FullPathName = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("FolderEntryId") Then
                        myContactsRDOFolder.EntryId = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("FolderStoreId") Then
                        myContactsRDOFolder.StoreId = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("ContactName") Then
                        ' One recipient per ContactName key, in sorted key order.
                        myRDORecipient = New TEOShared.CRDORecipient
                        myRDORecipient.DisplayName = myCriteriaValue
                        myContacts.Add(myRDORecipient)
                        myRDORecipient = Nothing
                    End If
                    'move to the next pair
                    i = i + 1
                    If i > upperBound Then
                        moreKeys = False
                        Exit Do
                    End If
                    myCriteriaKey = myList.GetKey(i)
                    myCriteriaValue = myList.GetByIndex(i)


                    myPreviousPrefix = myPrefix
                    If myCriteriaKey.Length > 5 Then
                        myPrefix = myCriteriaKey.Substring(0, 6)
                    Else
                        myPrefix = myCriteriaKey
                    End If

                Loop

                ' Numbered the same way as keyword rules, after whatever the list holds now.
                ruleCount = currentRules.Count + 1

                'create a rule
                theRule = ImportContactsRule(ruleCount, myContactsRDOFolder, myContacts, "Incoming Mail Organizer")
                If theRule Is Nothing Then
                    'error
                Else
                    ok = currentRules.Add(theRule)
                    If ok Then
                        count = count + 1
                    Else
                        'error
                    End If
                End If
                theRule = Nothing
                myContactsRDOFolder = Nothing
                myContacts = Nothing


            Else
                'keep on going through the list until we find a condition
                i = i + 1
            End If
            ' After any branch, i may be one past the end. moreKeys stops the loop, and i is
            ' clamped back to upperBound so the percentage stays at most 100.
            If i > upperBound Then
                moreKeys = False
            End If
            If i > upperBound Then
                i = upperBound
            End If
            ' Example: with upperBound 9 and i 3 the bar shows CInt(3 / 9 * 100) = 33; after the
            ' clamp it shows 9 / 9 * 100 = 100. When upperBound is 0 the division is skipped.
            If upperBound > 0 Then myProgressBar.ProgressBar1.Value = CInt((i / upperBound) * 100)
        Loop
        myProgressBar.lblStatus.Text = "Complete"
        ' The list is saved, and the user told the result, only when at least one rule was added.
        If count > 0 Then
            ok = currentRules.Save()
            If ok Then
                MsgBox("Done.  Imported " & CStr(count) & " new rules", MsgBoxStyle.OkOnly)
            Else
                MsgBox("Done, but the rules could not be saved.", MsgBoxStyle.OkOnly)
            End If
        End If

        'we are done
        ImportIMORules = True

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ImportIMORules")
        Exit Function
    End Function

    ''' <summary>
    ''' Builds one enabled rule that watches the Inbox for "Incoming Mail Organizer", or the Sent
    ''' Mail folder for any other source. It matches the keywords in subject and body and moves
    ''' matches to myRDOFolder. errorCode is raised at each step so the error message shows how far
    ''' the build got.
    ''' </summary>
    Private Function ImportKeywordsRule(ByVal ruleCount As Integer, ByVal myRDOFolder As TEOShared.CRDOFolder, ByVal myKeywords As String, ByVal fromAddIn As String) As TEOShared.CTimedRule
        Dim errorCode As Integer = 2
        Dim retVal As TEOShared.CTimedRule = Nothing
        Dim myRule As TEOShared.CTimedRule
        Dim myMonitoredFolder As New TEOShared.CRDOFolder
        Dim myRDOFolderPlain As Redemption.RDOFolder2
        Dim myNewKeywords As String
        Dim conditionWanted As Boolean
        Dim actionWanted As Boolean
        On Error GoTo ErrorHandler

        myRule = New TEOShared.CTimedRule
        myRule.Name = "Rule " & CStr(ruleCount)
        ' The tag records the source name so imported rules can be told apart from hand-made ones.
        myRule.Tag = "Imported from " & fromAddIn & " (based on keywords)"
        myRule.Enabled = True

        myRule.ExecutionOrder = ruleCount

        errorCode = 4

        If fromAddIn = "Incoming Mail Organizer" Then
            ' The monitored folder comes from the session's default folder, not from the stored
            ' settings; its name, IDs and path are copied into a CRDOFolder.
            myRDOFolderPlain = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
        Else
            myRDOFolderPlain = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
        End If
        myMonitoredFolder = New TEOShared.CRDOFolder
        myMonitoredFolder.Name = myRDOFolderPlain.Name
        myMonitoredFolder.EntryId = myRDOFolderPlain.EntryID
        myMonitoredFolder.StoreId = myRDOFolderPlain.StoreID
        myMonitoredFolder.FullPathName = myRDOFolderPlain.FolderPath
        myRule.MonitoredFolderList.Add(myMonitoredFolder)
        myMonitoredFolder = Nothing
        myRDOFolderPlain = Nothing


        errorCode = 6

        conditionWanted = False
        myNewKeywords = myKeywords
        ' Commas separate keywords in the stored value, and each becomes an OR term: "sale,offer"
        ' becomes "sale OR offer". An empty value leaves conditionWanted False, and the rule is
        ' discarded at the end.
        myNewKeywords = myNewKeywords.Replace(",", " OR ")
        If myNewKeywords <> "" Then
            conditionWanted = True
            myRule.Condition.SubjectWanted = True
            myRule.Condition.Subject = myNewKeywords
            myRule.Condition.BodyWanted = True
            myRule.Condition.Body = myNewKeywords
        End If

        errorCode = 8

        actionWanted = False
        ' The move action is switched on before the target is checked; if the target does not
        ' resolve, the whole rule is dropped below.
        myRule.Action.MoveToFoldersWanted = True
        errorCode = 12
        ' FetchRDOFolder resolves the stored IDs through the session. Nothing leaves actionWanted
        ' False. The CRDOFolder built from the settings, not the resolved folder, is stored in the
        ' action.
        myRDOFolderPlain = myRDOFolder.FetchRDOFolder(m_rdoSession)
        If Not myRDOFolderPlain Is Nothing Then
            errorCode = 14
            Dim myArrayList As New TEOShared.CRDOFolders
            myArrayList.Add(myRDOFolder)
            myRule.Action.MoveToFolders.Add(myRDOFolder)
            myArrayList = Nothing
            actionWanted = True
        End If
        myRDOFolderPlain = Nothing

        errorCode = 16

        ' Both a condition and a target are required. On error the handler returns retVal, which
        ' is still Nothing unless this assignment was reached.
        If conditionWanted And actionWanted Then
            retVal = myRule
        Else
            retVal = Nothing
        End If
        Return retVal

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & errorCode & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ImportKeywordsRule")
        Return retVal
    End Function


    ''' <summary>
    ''' Follows the same monitored-folder and target-folder steps as ImportKeywordsRule, but the
    ''' condition lists contacts. Every recipient is added to To/CC, and for "Incoming Mail
    ''' Organizer" also to From. conditionWanted is always set True, so an empty recipient list
    ''' still yields a rule when the target folder resolves.
    ''' </summary>
    Private Function ImportContactsRule(ByVal ruleCount As Integer, ByVal myRDOFolder As TEOShared.CRDOFolder, ByVal myRDORecipients As TEOShared.CRDORecipients, ByVal fromAddIn As String) As TEOShared.CTimedRule
        Dim errorCode As Integer = 2
        Dim retVal As TEOShared.CTimedRule = Nothing
        Dim myRule As TEOShared.CTimedRule
        Dim myMonitoredFolder As TEOShared.CRDOFolder
        Dim myRDOFolderPlain As Redemption.RDOFolder2
        Dim conditionWanted As Boolean
        Dim actionWanted As Boolean
        Dim myRDORecipient As TEOShared.CRDORecipient
        Dim i As Integer
        On Error GoTo ErrorHandler

        myRule = New TEOShared.CTimedRule
        myRule.Name = "Rule " & CStr(ruleCount)
        myRule.Tag = "Imported from " & fromAddIn & " (based on contacts)"
        myRule.Enabled = True

        myRule.ExecutionOrder = ruleCount

        errorCode = 4

        If fromAddIn = "Incoming Mail Organizer" Then
            myRDOFolderPlain = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
        Else
            myRDOFolderPlain = m_rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
        End If
        myMonitoredFolder = New TEOShared.CRDOFolder
        myMonitoredFolder.Name = myRDOFolderPlain.Name
        myMonitoredFolder.EntryId = myRDOFolderPlain.EntryID
        myMonitoredFolder.StoreId = myRDOFolderPlain.StoreID
        myMonitoredFolder.FullPathName = myRDOFolderPlain.FolderPath
        myRule.MonitoredFolderList.Add(myMonitoredFolder)
        myMonitoredFolder = Nothing
        myRDOFolderPlain = Nothing


        errorCode = 6


        conditionWanted = False

        ' To/CC matching applies for both sources; From matching is added only for incoming mail.
        myRule.Condition.EmailToOrCCWanted = True
        If fromAddIn = "Incoming Mail Organizer" Then
            myRule.Condition.EmailFromWanted = True
        End If

        For i = 0 To myRDORecipients.Count - 1
            myRDORecipient = myRDORecipients.Item(i)
            myRule.Condition.EmailToOrCC.Add(myRDORecipient)
            If fromAddIn = "Incoming Mail Organizer" Then
                myRule.Condition.EmailFrom.Add(myRDORecipient)
            End If
            myRDORecipient = Nothing
        Next

        conditionWanted = True

        errorCode = 8

        actionWanted = False
        myRule.Action.MoveToFoldersWanted = True
        errorCode = 12
        ' As in ImportKeywordsRule, the rule is kept only if the stored target folder resolves
        ' through m_rdoSession.
        myRDOFolderPlain = myRDOFolder.FetchRDOFolder(m_rdoSession)
        If Not myRDOFolderPlain Is Nothing Then
            errorCode = 14
            myRule.Action.MoveToFolders.Add(myRDOFolder)
            actionWanted = True
        End If
        myRDOFolderPlain = Nothing

        errorCode = 16

        If conditionWanted And actionWanted Then
            retVal = myRule
        Else
            retVal = Nothing
        End If
        Return retVal

ErrorHandler:
        YSUtil_MsgBox("Error occurred at line " & errorCode & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ImportContactsRule")
        Return retVal
    End Function


    ''' <summary>
    ''' Walks the "SentOrganizer" section the same way ImportIMORules walks "MailOrganizer". The
    ''' only other difference is the source name passed on, which makes every new rule watch the
    ''' Sent Mail folder instead of the Inbox.
    ''' </summary>
    Private Function ImportSIORules() As Boolean
        On Error GoTo ErrorHandler

        Dim currentRules As New TEOShared.CTimedRules
        Dim ruleCount As Integer
        Dim moreKeys As Boolean

        Dim myCriteriaKey As String
        Dim myCriteriaValue As String
        Dim myPrefix As String
        Dim myPreviousPrefix As String

        Dim myKeywordsRDOFolder As TEOShared.CRDOFolder
        Dim myKeywords As String
        Dim myContactsRDOFolder As TEOShared.CRDOFolder
        Dim myContacts As TEOShared.CRDORecipients
        Dim myRDORecipient As TEOShared.CRDORecipient
        Dim ok As Boolean
        Dim myProgressBar As frmProgress
        Dim count As Integer
        Dim theRule As TEOShared.CTimedRule
        Dim i As Integer

        Dim allArguments As String(,)
        'get the existing list
        ok = currentRules.Load()
        ' Stop before changing anything when the current rules cannot be loaded.
        If Not ok Then
            Exit Function
        End If
        Dim upperBound As Short
        'get the unordered list of rules
        myProgressBar = New frmProgress
        myProgressBar.Show()
        myProgressBar.ProgressBar1.Minimum = 0
        myProgressBar.ProgressBar1.Maximum = 100
        myProgressBar.ProgressBar1.Value = 0
        myProgressBar.lblStatus.Text = "Running"

        'make an ordered list of retrieved rules
        allArguments = GetAllSettings(YSUtil_GetAppTitle, "SentOrganizer")
        ' Last row index of the settings array; the sorted copy below is what the grouping walk
        ' relies on.
        upperBound = UBound(allArguments)
        Dim myList As New SortedList
        For i = 0 To upperBound
            myCriteriaKey = allArguments(i, 0)
            myCriteriaValue = allArguments(i, 1)
            myList.Add(myCriteriaKey, myCriteriaValue)
        Next
        'myList now contains all the entries
        'myList contains complete rules

        ruleCount = 0
        i = 0
        moreKeys = True
        Do While moreKeys
            myCriteriaKey = myList.GetKey(i)
            myCriteriaValue = myList.GetByIndex(i)
            If myCriteriaKey.Contains("Keyword") Then
                myKeywords = ""
                myPrefix = myCriteriaKey.Substring(0, 6)
                myPreviousPrefix = myPrefix
                myKeywordsRDOFolder = New TEOShared.CRDOFolder
                Do While myPrefix = myPreviousPrefix
                    If myCriteriaKey.Contains("FolderCount") Then
                    ElseIf myCriteriaKey.Contains("FolderName") Then
                        myKeywordsRDOFolder.FullPathName = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("FolderEntryId") Then
                        myKeywordsRDOFolder.EntryId = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("FolderStoreId") Then
                        myKeywordsRDOFolder.StoreId = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("Keywords") Then
                        myKeywords = myCriteriaValue
                    End If
                    'move to the next pair
                    i = i + 1
                    ' Past the last key both loops end; the partial group is still built into a
                    ' rule.
                    If i > upperBound Then
                        moreKeys = False
                        Exit Do
                    End If
                    myCriteriaKey = myList.GetKey(i)
                    myCriteriaValue = myList.GetByIndex(i)


                    myPreviousPrefix = myPrefix
                    ' Keys shorter than six characters become their own prefix and so end the
                    ' current group.
                    If myCriteriaKey.Length > 5 Then
                        myPrefix = myCriteriaKey.Substring(0, 6)
                    Else
                        myPrefix = myCriteriaKey
                    End If


                Loop

                ruleCount = currentRules.Count + 1

                'create a rule
                theRule = ImportKeywordsRule(ruleCount, myKeywordsRDOFolder, myKeywords, "Sent Items Organizer")
                If theRule Is Nothing Then
                    'error
                Else
                    ok = currentRules.Add(theRule)
                    If ok Then
                        count = count + 1
                    Else
                        'error
                    End If
                End If
                theRule = Nothing
                myKeywordsRDOFolder = Nothing
            ElseIf myCriteriaKey.Contains("Assoc") Then
                myPrefix = myCriteriaKey.Substring(0, 6)
                myPreviousPrefix = myPrefix
                'ok, we've found the beginning of a keyword association
                ' keep going until we see a new non assoc string
                myContactsRDOFolder = New TEOShared.CRDOFolder
                myContacts = New TEOShared.CRDORecipients

                Do While myPrefix = myPreviousPrefix
                    If myCriteriaKey.Contains("FolderCount") Then
                    ElseIf myCriteriaKey.Contains("FolderName") Then
                        myContactsRDOFolder.FullPathName = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("FolderEntryId") Then
                        myContactsRDOFolder.EntryId = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("FolderStoreId") Then
                        myContactsRDOFolder.StoreId = myCriteriaValue
                    ElseIf myCriteriaKey.Contains("ContactName") Then
                        myRDORecipient = New TEOShared.CRDORecipient
                        myRDORecipient.DisplayName = myCriteriaValue
                        myContacts.Add(myRDORecipient)
                        myRDORecipient = Nothing
                    End If
                    'move to the next pair
                    i = i + 1
                    If i > upperBound Then
                        moreKeys = False
                        Exit Do
                    End If
                    myCriteriaKey = myList.GetKey(i)
                    myCriteriaValue = myList.GetByIndex(i)


                    myPreviousPrefix = myPrefix
                    If myCriteriaKey.Length > 5 Then
                        myPrefix = myCriteriaKey.Substring(0, 6)
                    Else
                        myPrefix = myCriteriaKey
                    End If

                Loop

                ruleCount = currentRules.Count + 1

                'create a rule
                theRule = ImportContactsRule(ruleCount, myContactsRDOFolder, myContacts, "Sent Items Organizer")
                If theRule Is Nothing Then
                    'error
                Else
                    ok = currentRules.Add(theRule)
                    If ok Then
                        count = count + 1
                    Else
                        'error
                    End If
                End If
                theRule = Nothing
                myContactsRDOFolder = Nothing
                myContacts = Nothing


            Else
                'keep on going through the list until we find a condition
                i = i + 1
            End If
            ' Clamp i as in ImportIMORules so the progress percentage ends at 100.
            If i > upperBound Then
                moreKeys = False
            End If
            If i > upperBound Then
                i = upperBound
            End If
            If upperBound > 0 Then myProgressBar.ProgressBar1.Value = CInt((i / upperBound) * 100)
        Loop
        myProgressBar.lblStatus.Text = "Complete"
        ' The list is saved and the result reported only when at least one rule was added.
        If count > 0 Then
            ok = currentRules.Save()
            If ok Then
                MsgBox("Done.  Imported " & CStr(count) & " new rules", MsgBoxStyle.OkOnly)
            Else
                MsgBox("Done, but the rules could not be saved.", MsgBoxStyle.OkOnly)
            End If
        End If

        'we are done
        ImportSIORules = True

        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ImportSIORules")
        Exit Function
    End Function

    ''' <summary>
    ''' Converts each stale-email rule loaded from XML into a timed rule that deletes mail from one
    ''' sender once it reaches a given age, in the rule's folder. A rule whose folder does not
    ''' resolve through the session is skipped. Returns True also when LoadFromXML fails; in that
    ''' case nothing is imported.
    ''' </summary>
    Private Function ImportDSERules() As Boolean
        On Error GoTo ErrorHandler

        Dim dseRules As CStaleEmailRules
        Dim dseRule As CStaleEmailRule
        Dim count As Integer
        Dim dseIndex As Integer
        Dim currentRules As New TEOShared.CTimedRules
        Dim timedRule As TEOShared.CTimedRule
        Dim ok As Boolean
        Dim myRDOFolderPlain As Redemption.RDOFolder2
        Dim myRDOFolder As TEOShared.CRDOFolder
        Dim saveConditions As Boolean
        Dim myRDORecipient As TEOShared.CRDORecipient
        Dim ruleNumber As Integer
        Dim myProgressBar As frmProgress
        Dim progressValue As Integer
        'get the existing list
        ok = currentRules.Load()
        If Not ok Then
            Exit Function
        End If

        dseRules = New CStaleEmailRules
        ok = dseRules.LoadFromXML()

        If ok Then
            myProgressBar = New frmProgress
            myProgressBar.Show()
            myProgressBar.ProgressBar1.Minimum = 0
            myProgressBar.ProgressBar1.Maximum = 100
            myProgressBar.ProgressBar1.Value = 0
            myProgressBar.lblStatus.Text = "Running"
            count = 0
            For dseIndex = 0 To dseRules.Count - 1
                dseRule = dseRules.Item(dseIndex)
                'create a new timedRule with the dseRule criteria
                ruleNumber = currentRules.Count + 1

                timedRule = New TEOShared.CTimedRule
                timedRule.Name = "Rule " & CStr(ruleNumber)
                ' Now adds the import time to the tag, formatted by the current culture.
                timedRule.Tag = "Imported from Delete Stale Emails on " & CStr(Now)
                ' The enabled state is carried over from the source rule, whereas the keyword and
                ' contacts imports always enable their rules.
                timedRule.Enabled = dseRule.Enabled

                timedRule.ExecutionOrder = ruleNumber

                myRDOFolder = New TEOShared.CRDOFolder
                myRDOFolder.Name = dseRule.FolderName
                myRDOFolder.EntryId = dseRule.FolderEntryId
                myRDOFolder.StoreId = dseRule.FolderStoreId
                saveConditions = False

                ' Only a folder that resolves is monitored; saveConditions then allows the rule to
                ' be added below.
                myRDOFolderPlain = myRDOFolder.FetchRDOFolder(m_rdoSession)
                If Not myRDOFolderPlain Is Nothing Then
                    timedRule.MonitoredFolderList.Add(myRDOFolder)
                    saveConditions = True
                End If
                myRDOFolderPlain = Nothing
                myRDOFolder = Nothing


                timedRule.Condition.AgeWanted = True
                timedRule.Condition.Age = dseRule.ExecutionAge
                ' Unit text maps to a DateInterval. Any other text, including empty, falls back to
                ' days: "Weeks" with age 2 becomes 2 days.
                If dseRule.ExecutionAgeUnits = "Minutes" Then
                    timedRule.Condition.AgeUnits = DateInterval.Minute
                ElseIf dseRule.ExecutionAgeUnits = "Hours" Then
                    timedRule.Condition.AgeUnits = DateInterval.Hour
                ElseIf dseRule.ExecutionAgeUnits = "Days" Then
                    timedRule.Condition.AgeUnits = DateInterval.Day
                ElseIf dseRule.ExecutionAgeUnits = "Months" Then
                    timedRule.Condition.AgeUnits = DateInterval.Month
                Else
                    timedRule.Condition.AgeUnits = DateInterval.Day
                End If

                ' The sender's name, address, address type and entry ID are all copied into the
                ' From condition.
                timedRule.Condition.EmailFromWanted = True
                myRDORecipient = New TEOShared.CRDORecipient
                myRDORecipient.DisplayName = dseRule.SenderName
                myRDORecipient.EmailAddress = dseRule.SenderAddress
                myRDORecipient.RecipAddressType = dseRule.SenderEmailAddressType
                myRDORecipient.AddressEntryId = dseRule.SenderEntryId
                timedRule.Condition.EmailFrom.Add(myRDORecipient)
                myRDORecipient = Nothing

                ' Matching mail is deleted, not moved.
                timedRule.Action.DeleteWanted = True

                If saveConditions Then
                    'add this to the current rule list
                    ok = currentRules.Add(timedRule)
                    If ok Then
                        count = count + 1
                    Else
                        'error
                    End If
                End If

                dseRule = Nothing
                ' Progress uses the index before it advances: with 4 rules the bar shows 0, 25, 50
                ' and 75.
                progressValue = CInt((dseIndex / dseRules.Count) * 100)
                myProgressBar.ProgressBar1.Value = progressValue


            Next
            myProgressBar.lblStatus.Text = "Complete"
            If count > 0 Then
                ok = currentRules.Save()
                If ok Then
                    MsgBox("Done.  Imported " & CStr(count) & " new rules", MsgBoxStyle.OkOnly)
                Else
                    MsgBox("Done, but the rules could not be saved.", MsgBoxStyle.OkOnly)
                End If
            End If
        End If
        'we are done
        ImportDSERules = True
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ImportDSERules")
        Exit Function
    End Function


    ''' <summary>
    ''' Order matters here. Language strings must be loaded before LoadHelpText and
    ''' SetControlsWithLocalStrings read them. LoadValues fills the controls while m_initializing
    ''' suppresses SetDirty. The dirty flag is then cleared so the page starts unchanged.
    ''' </summary>
    Private Sub UserControl_Show() Handles MyBase.Load
        On Error GoTo ErrorHandler

        m_initializing = True

        CYSUtil.YSUtil_SetTheme(Me)

        CYSUtil.YSUtil_LoadLanguageStrings(m_langStrings, m_section)
        LoadHelpText()
        SetControlsWithLocalStrings()

        LoadValues()
        m_isDirty = False

        m_initializing = False
        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.UserControl_Show")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Drops the references to the dictionaries, the host and the engine.
    ''' </summary>
    Private Sub UserControl_Terminate()
        m_helpTexts = Nothing

        m_langStrings = Nothing
        m_host = Nothing
        m_engine = Nothing
    End Sub

#Region "Implemented IModulePropAPI"
    ''' <summary>
    ''' The host is late-bound. Its engine becomes m_engine, which the import buttons use for olApp,
    ''' and Apply reaches the engine through m_host. Both must be set before those run.
    ''' </summary>
    Public Sub SetHost(ByRef theHost As Object)
        On Error GoTo ErrorHandler

        m_host = theHost
        m_engine = m_host.engine
        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.SetHost")
        Exit Sub
    End Sub

    Public ReadOnly Property Dirty() As Boolean Implements ElnetoInterfaceEngine.IModulePropAPI.Dirty
        Get
            Dirty = m_isDirty
        End Get
    End Property

    ''' <summary>
    ''' Sets enabled late-bound on each top-level control; in Windows Forms, child controls of a
    ''' disabled container are also disabled.
    ''' </summary>
    Public WriteOnly Property Enabled() As Boolean Implements ElnetoInterfaceEngine.IModulePropAPI.Enabled
        Set(ByVal Value As Boolean)
            Dim control As Object
            For Each control In Me.Controls
                control.enabled = Value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Writes every control to the registry under m_section. The engine is told to refresh its
    ''' hotkey only when the enabled flag changed or the chosen keystroke differs from the one last
    ''' announced, and the announced text is updated at that moment. Afterwards the first tab is
    ''' selected and the page is clean.
    ''' </summary>
    Public Sub Apply() Implements ElnetoInterfaceEngine.IModulePropAPI.Apply
        On Error GoTo ErrorHandler

        SaveSetting(YSUtil_GetAppTitle, m_section, "TimerEnabled", CStr(Me.chkTimerEnabled.Checked))
        SaveSetting(YSUtil_GetAppTitle, m_section, "TimerGranularity", Me.txtTimerGranularity.Text)


        Dim oldEnabled As Boolean
        Dim oldKeystrokeText As String
        Dim oldKeystroke As KeyStroke
        Dim hotkeyDisplay As String


        ' The stored flag is read before it is overwritten; otherwise the comparison below could
        ' never see a change.
        oldEnabled = GetSetting(YSUtil_GetAppTitle, m_section, m_hotkeyExecuteRulesEnabled, CStr(False))

        SaveSetting(YSUtil_GetAppTitle, m_section, m_hotkeyExecuteRulesEnabled, CStr(Me.chkHotkeyEnabled.Checked))
        ' Keystroke last announced to the engine, defaulting to "F8" like the current hotkey, so
        ' an untouched install sees no change.
        oldKeystrokeText = GetSetting(YSUtil_GetAppTitle, m_section, m_hotkeyOldKeystrokeDisplay, "F8")
        'this translates it into a keystroke from a string. the string can be blank, like c_none which is a keystroke
        oldKeystroke = CYSUtil.YSUtil_ConvertToHotkey(oldKeystrokeText)

        hotkeyDisplay = CYSUtil.YSUtil_GetHotkeyDisplayText(m_hotkeyExecuteRules)
        SaveSetting(YSUtil_GetAppTitle, m_section, m_hotkeyExecuteRulesDisplay, hotkeyDisplay)

        ' Without an engine no message can be sent, and the announced text is left as it is, so
        ' the change is still detected by a later Apply.
        If m_host.engine IsNot Nothing Then
            ' Example: stored flag False and the box now checked sends the message; an unchanged
            ' flag with a different key chosen fails IsMatch and also sends it; with neither
            ' change nothing is sent.
            If oldEnabled <> Me.chkHotkeyEnabled.Checked Or Not oldKeystroke.IsMatch(m_hotkeyExecuteRules) Then
                SaveSetting(YSUtil_GetAppTitle, m_section, m_hotkeyOldKeystrokeDisplay, hotkeyDisplay)
                m_host.engine.YSSendMessageToModule(m_section, "RefreshHotkeyExecuteRules")
            End If
        End If

        SaveSetting(YSUtil_GetAppTitle, m_section, "OutgoingCopyWanted", CStr(chkOutgoingCopyWanted.Checked))
        SaveSetting(YSUtil_GetAppTitle, m_section, "IncomingCopyWanted", CStr(chkIncomingCopyWanted.Checked))
        SaveSetting(YSUtil_GetAppTitle, m_section, "ReportWanted", CStr(chkReportWanted.Checked))
        SaveSetting(YSUtil_GetAppTitle, m_section, "ShowEngineWanted", CStr(chkShowEngine.Checked))
        SaveSetting(YSUtil_GetAppTitle, m_section, "DebugLogWanted", CStr(chkDebugLog.Checked))

        ' Return to the first tab, as LoadValues does, so the page reopens in the same place.
        Me.C1DockingTab1.SelectedIndex = 0
        m_isDirty = False
        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.Apply")
        Exit Sub
    End Sub
    ''' <summary>
    ''' Reads each setting, with a default when it is absent: timer enabled True, granularity 30,
    ''' report and show-engine True, others False, hotkey "F8". m_initializing guards the control
    ''' assignments so their change handlers do not mark the page dirty.
    ''' </summary>
    Public Sub LoadValues() Implements ElnetoInterfaceEngine.IModulePropAPI.LoadValues
        On Error GoTo ErrorHandler

        m_initializing = True

        Me.C1DockingTab1.SelectedIndex = 0
        Me.chkTimerEnabled.Checked = CBool(GetSetting(YSUtil_GetAppTitle, m_section, "TimerEnabled", CStr(True)))
        Me.txtTimerGranularity.Text = GetSetting(YSUtil_GetAppTitle, m_section, "TimerGranularity", CStr(30))
        ' "Never" is shown until a last-run time has been stored.
        Me.lblEngineLastRanAt.Text = "Engine last ran at: " & GetSetting(YSUtil_GetAppTitle, m_section, "EngineLastRanAt", "Never")

        ' Whether the timer runs comes from the shared form reference, not from a setting, so the
        ' buttons reflect this process.
        If GlobalShared.m_myFrmTimer IsNot Nothing Then
            SharedGlobals.WriteToLog("LoadValues", "TEO Timer is running")
            Me.lblEngineProcess.Text = "TEO Timer is running"
            Me.cmdStartEngine.Enabled = False
            Me.cmdStopEngine.Enabled = True
        Else
            SharedGlobals.WriteToLog("LoadValues", "TEO Timer is not running")
            Me.lblEngineProcess.Text = "TEO Timer is not running"
            Me.cmdStartEngine.Enabled = True
            Me.cmdStopEngine.Enabled = False
        End If

        Me.chkHotkeyEnabled.Checked = CBool(GetSetting(YSUtil_GetAppTitle, m_section, m_hotkeyExecuteRulesEnabled, CStr(False)))
        Dim hotkeyDisplay As String
        ' The stored form is display text; it is converted back into a keystroke so
        ' cmdChooseHotkeyEx and Apply work with a real keystroke.
        hotkeyDisplay = GetSetting(YSUtil_GetAppTitle, m_section, m_hotkeyExecuteRulesDisplay, "F8")
        m_hotkeyExecuteRules = CYSUtil.YSUtil_ConvertToHotkey(hotkeyDisplay)
        Me.lblHotkeyExecuteRules.Text = hotkeyDisplay

        Me.chkOutgoingCopyWanted.Checked = CBool(GetSetting(YSUtil_GetAppTitle, m_section, "OutgoingCopyWanted", CStr(False)))
        Me.chkIncomingCopyWanted.Checked = CBool(GetSetting(YSUtil_GetAppTitle, m_section, "IncomingCopyWanted", CStr(False)))
        Me.chkReportWanted.Checked = CBool(GetSetting(YSUtil_GetAppTitle, m_section, "ReportWanted", CStr(True)))
        Me.chkShowEngine.Checked = CBool(GetSetting(YSUtil_GetAppTitle, m_section, "ShowEngineWanted", CStr(True)))
        Me.chkDebugLog.Checked = CBool(GetSetting(YSUtil_GetAppTitle, m_section, "DebugLogWanted", CStr(False)))

        Dim dseAddInId As Integer
        Dim mailOrgAddInId As Integer
        Dim sentOrgAddInId As Integer

        ' Each import button is enabled only when the matching section has a non-zero AddInId;
        ' MailOrganizer and SentOrganizer are the same sections ImportIMORules and ImportSIORules
        ' read.
        dseAddInId = GetSetting(YSUtil_GetAppTitle, "DeleteStaleEmails", "AddInId", 0)
        If dseAddInId <> 0 Then
            Me.cmdImportDSE.Enabled = True
        Else
            Me.cmdImportDSE.Enabled = False
        End If
        mailOrgAddInId = GetSetting(YSUtil_GetAppTitle, "MailOrganizer", "AddInId", 0)
        If mailOrgAddInId <> 0 Then
            Me.cmdImportIMO.Enabled = True
        Else
            Me.cmdImportIMO.Enabled = False
        End If
        sentOrgAddInId = GetSetting(YSUtil_GetAppTitle, "SentOrganizer", "AddInId", 0)
        If sentOrgAddInId <> 0 Then
            Me.cmdImportSIO.Enabled = True
        Else
            Me.cmdImportSIO.Enabled = False
        End If


        ' Clearing the flag here also ends the guard set by UserControl_Show, which then clears
        ' m_isDirty itself.
        m_initializing = False
        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, "TimedEmailOrganizer.LoadValues")
        Exit Sub
    End Sub


    ''' <summary>
    ''' Only "ResetHelpText" has an effect: forgetting the last control makes the next mouse move
    ''' send its help again. Every message answers "ok".
    ''' </summary>
    Public Function SendPropMessage(ByRef theMessage As String, ByRef theData As String) As String Implements ElnetoInterfaceEngine.IModulePropAPI.SendPropMessage
        Dim retval As String

        retval = "ok"

        If theMessage = "ResetHelpText" Then
            m_lastHotHelp = ""
        End If

        Return retval

    End Function

#End Region

    '=================================================================================
    Private Sub UC1_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        ' Re-reads the last-run time, the two checkboxes and the timer state each time visibility
        ' changes, whether the page is shown or hidden. These assignments run without
        ' m_initializing, so if a stored value differs from its box the CheckedChanged handler
        ' marks the page dirty. A newly checked chkShowEngine also saves its setting and may show
        ' its note.
        On Error GoTo ErrorHandler

        Me.lblEngineLastRanAt.Text = "Engine last ran at: " & GetSetting(YSUtil_GetAppTitle, m_section, "EngineLastRanAt", "Never")
        Me.chkTimerEnabled.Checked = CBool(GetSetting(YSUtil_GetAppTitle, m_section, "TimerEnabled", CStr(True)))

        Me.chkShowEngine.Checked = CBool(GetSetting(YSUtil_GetAppTitle, m_section, "ShowEngineWanted", CStr(True)))

        If GlobalShared.m_myFrmTimer IsNot Nothing Then
            SharedGlobals.WriteToLog("LoadValues", "TEO Timer is running")
            Me.lblEngineProcess.Text = "TEO Timer is running"
            Me.cmdStartEngine.Enabled = False
            Me.cmdStopEngine.Enabled = True
        Else
            SharedGlobals.WriteToLog("LoadValues", "TEO Timer is not running")
            Me.lblEngineProcess.Text = "TEO Timer is not running"
            Me.cmdStartEngine.Enabled = True
            Me.cmdStopEngine.Enabled = False
        End If

        Exit Sub
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, Nothing, YSUtil_GetAppTitle() & ".UC1.VisibleChanged")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Called from SetDirty on every edit. HandleMouseMove with an empty name resets m_lastHotHelp
    ''' and sends empty help together with the now-empty error state to the host.
    ''' </summary>
    Private Sub RefreshErrorState()
        'Make sure the error state is not saved.
        'All the tab pages will have to set this again
        m_errorState = ""
        HandleMouseMove("")

    End Sub

    ''' <summary>
    ''' Sends help to the host only when one is attached. An empty name clears the current help; a
    ''' new control name looks up its text in m_helpTexts, logs the lookup and sends it.
    ''' </summary>
    Private Sub HandleMouseMove(ByRef theControlName As String)
        Dim helpText As String = ""

        If Not m_host Is Nothing Then
            If theControlName = "" Then
                m_lastHotHelp = ""
                'Set the control for error correction, in case the user does not move to a control
                m_host.SetHotHelp(helpText, m_errorState)
            Else
                ' Repeated moves over the same control are ignored, so the host and the log get
                ' one update per control entered.
                If m_lastHotHelp <> theControlName Then
                    'this is a different help page, add the page name at the beginning
                    m_lastHotHelp = theControlName
                    helpText = CYSUtil.YSUtil_GetHelpForControl(m_helpTexts, theControlName)
                    SharedGlobals.WriteToLog("HandleMouseMove", "Getting hothelp for " & theControlName)
                    'Set the control for error correction, in case the user does not move to a control
                    m_host.SetHotHelp(helpText, m_errorState)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Labels come from numbered entries in m_langStrings; each label's number is one above the
    ''' number LoadHelpText uses for the same control's help.
    ''' </summary>
    Private Sub SetControlsWithLocalStrings()
        Me.grpTimerControl.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 7)
        Me.chkTimerEnabled.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 9)
        Me.lblTimerGranularity.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 11)
        Me.lblTimerGranularityUnits.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 13)

        Me.grpReports.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 15)
        Me.chkReportWanted.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 17)
        Me.cmdViewReport.Text = CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 19)

    End Sub

    ''' <summary>
    ''' Rebuilt with New on every load, so repeated calls do not hit the exception Dictionary.Add
    ''' raises for a name already present. Only the controls listed here have entries.
    ''' </summary>
    Private Sub LoadHelpText()
        m_helpTexts = New Dictionary(Of String, String)
        m_helpTexts.Add(Me.grpTimerControl.Name, CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 6))
        m_helpTexts.Add(Me.chkTimerEnabled.Name, CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 8))
        m_helpTexts.Add(Me.lblTimerGranularity.Name, CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 10))
        m_helpTexts.Add(Me.lblTimerGranularityUnits.Name, CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 12))

        m_helpTexts.Add(Me.grpReports.Name, CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 14))
        m_helpTexts.Add(Me.chkReportWanted.Name, CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 16))
        m_helpTexts.Add(Me.cmdViewReport.Name, CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 18))

        m_helpTexts.Add(Me.chkOutgoingCopyWanted.Name, CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 30))
        m_helpTexts.Add(Me.chkIncomingCopyWanted.Name, CYSUtil.YSUtil_GetHelpForControl(m_langStrings, 32))

    End Sub
    ''' <summary>
    ''' Group boxes raise Enter when focus moves into them, so keyboard navigation also updates the
    ''' help; the other controls use MouseMove.
    ''' </summary>
    Private Sub grpTimerControl_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpTimerControl.Enter

        HandleMouseMove(grpTimerControl.Name)

    End Sub

    Private Sub chkTimerEnabled_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkTimerEnabled.MouseMove

        HandleMouseMove(chkTimerEnabled.Name)

    End Sub

    Private Sub lblTimerGranularity_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTimerGranularity.MouseMove

        HandleMouseMove(lblTimerGranularity.Name)

    End Sub

    Private Sub lblTimerGranularityUnits_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lblTimerGranularityUnits.MouseMove

        HandleMouseMove(lblTimerGranularityUnits.Name)

    End Sub

    Private Sub chkOutgoingCopyWanted_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkOutgoingCopyWanted.MouseMove

        HandleMouseMove(chkOutgoingCopyWanted.Name)

    End Sub

    Private Sub chkIncomingCopyWanted_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkIncomingCopyWanted.MouseMove

        HandleMouseMove(chkIncomingCopyWanted.Name)

    End Sub

    Private Sub grpReports_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles grpReports.Enter

        HandleMouseMove(grpReports.Name)

    End Sub

    Private Sub chkReportWanted_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chkReportWanted.MouseMove

        HandleMouseMove(chkReportWanted.Name)

    End Sub

    Private Sub cmdViewReport_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles cmdViewReport.MouseMove

        HandleMouseMove(cmdViewReport.Name)

    End Sub

    
    ''' <summary>
    ''' grpHotkey has no entry in m_helpTexts; its help text is whatever YSUtil_GetHelpForControl
    ''' returns for a name not in the dictionary.
    ''' </summary>
    Private Sub grpHotkey_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles grpHotkey.MouseMove
        HandleMouseMove(grpHotkey.Name)

    End Sub
   
End Class
