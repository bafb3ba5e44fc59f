' Stores the settings for one timed rule's actions and applies each action to a Redemption mail
' item. The actions cover categories, subject edits, copy, move, prompted filing, delete, forward,
' forward as attachment, reply, a new mail, read state, importance and flags. Each action method
' takes the mail, often with the RDOSession, writes to the log or report, and returns True or
' False; most show message boxes when they fail. Methods that build a body run the template
' through ReplaceKeywords and then TextInsert, which pastes it into the item's Word editor through
' the clipboard, hands the item to a timer that sends it, and blocks until that tick has run.
' AnyActionsToPerform checks in advance whether any wanted action would change the mail, and
' AsText turns the settings into a readable sentence.
Imports Microsoft.Office.Interop.Outlook
Imports Word = Microsoft.Office.Interop.Word
Imports ElnetoTimers
Imports ElnetoShared
Imports Redemption
Imports C1.Win.C1Input
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' Each action is stored as an independent Wanted flag plus its parameter fields, so one instance
''' can carry several actions at once. No method here runs them in sequence: each public action
''' method applies exactly one action to the mail it is given.
''' </summary>
Public Class CTimedRuleAction
    ''' <summary>
    ''' The action methods read the parameter fields directly and never test the Wanted flags
    ''' themselves. Only AsText and AnyActionsToPerform read the flags together with the parameters.
    ''' </summary>
    Private m_actionCategoryChangeWanted As Boolean
    Private m_actionCategoryName As String
    ''' <summary>
    ''' Used by CategoryChangeTo: if this text occurs anywhere in the mail's current category
    ''' string, it is swapped for the new category instead of appending the new one after a comma.
    ''' </summary>
    Private m_actionReplacementCategoryName As String
    Private m_actionClearAllCategoriesWanted As Boolean
    Private m_actionModifySubjectWanted As Boolean
    Private m_actionModifySubject As Integer ' 0 = Replace, 1 = Add Prefix, 2 = Add Suffix
    Private m_actionModifySubjectText As String
    Private m_actionMoveToFoldersWanted As Boolean
    ''' <summary>
    ''' The destination lists start out empty rather than Nothing. On a fresh instance, the
    ''' Count-based loops in MoveEmail, CopyEmail, AsText and AnyActionsToPerform therefore run zero
    ''' times instead of failing.
    ''' </summary>
    Private m_actionMoveToFolders As CRDOFolders = New CRDOFolders()
    Private m_actionCopyToFoldersWanted As Boolean
    Private m_actionCopyToFolders As CRDOFolders = New CRDOFolders
    ''' <summary>
    ''' Read only by AsText and AnyActionsToPerform. PromptForFolder does its work whatever this
    ''' flag says.
    ''' </summary>
    Private m_actionPromptForFolderWanted As Boolean
    Private m_actionDeleteWanted As Boolean
    Private m_actionPermanentlyDeleteWanted As Boolean
    Private m_actionForwardWanted As Boolean
    ''' <summary>
    ''' Recipient lists for ForwardEmail, split into To, CC and BCC. Every entry goes into the
    ''' forward's one recipient collection, tagged by its type. AsText names only the To entries.
    ''' </summary>
    Private m_actionForwardTo As CRDORecipients = New CRDORecipients()
    Private m_actionForwardCC As CRDORecipients = New CRDORecipients
    Private m_actionForwardBCC As CRDORecipients = New CRDORecipients
    Private m_actionForwardAsAttachmentWanted As Boolean
    ''' <summary>
    ''' Recipient lists for ForwardEmailAsAttachment. They are added to a fresh Drafts mail rather
    ''' than to a Redemption-built forward.
    ''' </summary>
    Private m_actionForwardAsAttachmentTo As CRDORecipients = New CRDORecipients()
    Private m_actionForwardAsAttachmentCC As CRDORecipients = New CRDORecipients
    Private m_actionForwardAsAttachmentBCC As CRDORecipients = New CRDORecipients
    Private m_actionForwardAsAttachmentSubject As String
    ''' <summary>
    ''' Template passed through ReplaceKeywords and then handed to TextInsert as its RTF argument,
    ''' with the original message already attached.
    ''' </summary>
    Private m_actionForwardAsAttachmentBody As String
    Private m_actionReplyWanted As Boolean
    ''' <summary>
    ''' Reply template treated as RTF. ReplyToTheEmail either renders it to plain text through a
    ''' RichTextBox or passes it on as RTF, depending on the original mail's body format.
    ''' </summary>
    Private m_actionReplyBody As String
    Private m_actionSendEmailWanted As Boolean
    Private m_actionSendEmailTo As CRDORecipients = New CRDORecipients
    Private m_actionSendEmailCC As CRDORecipients = New CRDORecipients
    Private m_actionSendEmailBCC As CRDORecipients = New CRDORecipients
    ''' <summary>
    ''' Subject for SendEmail, applied as given without keyword replacement. AsText quotes it after
    ''' "send email with subject".
    ''' </summary>
    Private m_actionSendEmailSubject As String
    Private m_actionSendEmailBody As String
    Private m_actionNotificationWanted As Boolean
    ''' <summary>
    ''' Title and body are only stored and exposed here. Within this class only NotificationWanted
    ''' is read, by AsText and AnyActionsToPerform.
    ''' </summary>
    Private m_actionNotificationTitle As String
    Private m_actionNotificationBody As String
    Private m_actionMarkAsUnreadWanted As Boolean
    ''' <summary>
    ''' Target read state for MarkAsReadOrUnread: True marks the mail unread and False marks it
    ''' read. The Wanted flag above only affects AsText and AnyActionsToPerform.
    ''' </summary>
    Private m_actionMarkAsUnread As Boolean
    Private m_actionSetImportanceWanted As Boolean
    Private m_actionSetImportance As rdoImportance
    Private m_actionFlagStatusWanted As Boolean
    ''' <summary>
    ''' Stored as a plain integer and written straight to the mail by SetFlagStatusTo. AsText reads
    ''' 0 as cleared, 1 as complete and 2 as flagged.
    ''' </summary>
    Private m_actionFlagStatus As Integer
    Private m_actionFlagDueDateWanted As Boolean
    ''' <summary>
    ''' Offset added to the current time by SetFlagDueDateTo, in the units held by the next field.
    ''' DateAdd accepts negative values, which give a due date in the past.
    ''' </summary>
    Private m_actionFlagDueDateAge As Integer
    Private m_actionFlagDueDateAgeUnits As Microsoft.VisualBasic.DateInterval
    ''' <summary>
    ''' Late-bound Outlook item that TextInsert hands to the send timer. It is set just before
    ''' StartTimer and cleared by the tick, whether the send succeeds or fails.
    ''' </summary>
    Private m_SendEmailItem As Object
    ''' <summary>
    ''' Only stored and exposed through RunOnePromptForFolder; no method of this class reads it.
    ''' </summary>
    Private m_RunOnePromptForFolder As Boolean
    ''' <summary>
    ''' Created on the first StartTimer call. WithEvents lets SendEmailTimer_TimerTick receive its
    ''' TimerTick event.
    ''' </summary>
    Private WithEvents m_SendEmailTimer As COutlookTimer
    ''' <summary>
    ''' True from the moment TextInsert queues an item until the tick has sent it or failed.
    ''' TextInsert's wait loop spins on this flag, so every path through the tick must clear it.
    ''' </summary>
    Private m_WaitForSendEmail As Boolean
    ''' <summary>
    ''' Reset to False at the start of PickOutlookFoldersWithHistory and set to True only by the
    ''' FoldersChosen handler. It tells a confirmed choice apart from a form closed without
    ''' confirming.
    ''' </summary>
    Private m_userChoosingFolder As Boolean
    ''' <summary>
    ''' Redemption folder dialog. The handlers below save its bounds under the PFD settings keys and
    ''' refuse root, search and top-level folders.
    ''' </summary>
    Private WithEvents m_pickFoldersDialog As RDOSelectFoldersDialog
    Friend Const m_lastVerbReplyToSender As Integer = 102
    Friend Const m_lastVerbReplyToAll As Integer = 103
    Private Const m_lastVerbForward As Integer = 104
    ''' <summary>
    ''' Format code passed to RDOMail.SaveAs when ForwardEmailAsAttachment writes the original
    ''' message to a temporary Unicode .msg file.
    ''' </summary>
    Private Const olMSGUnicode As Integer = 9

    ' Actions wanted

    Public Property CategoryChangeWanted As Boolean
        Get
            CategoryChangeWanted = m_actionCategoryChangeWanted
        End Get
        Set(value As Boolean)
            m_actionCategoryChangeWanted = value
        End Set
    End Property

    ''' <summary>
    ''' The category to add. CategoryChangeTo and AnyActionsToPerform look for it with a plain
    ''' substring test on the comma-separated category string, not a per-name comparison.
    ''' </summary>
    Public Property CategoryName As String
        Get
            CategoryName = m_actionCategoryName
        End Get
        Set(value As String)
            m_actionCategoryName = value
        End Set
    End Property

    Public Property ReplacementCategoryName As String
        Get
            ReplacementCategoryName = m_actionReplacementCategoryName
        End Get
        Set(value As String)
            m_actionReplacementCategoryName = value
        End Set
    End Property

    Public Property ClearAllCategoriesWanted As Boolean
        Get
            ClearAllCategoriesWanted = m_actionClearAllCategoriesWanted
        End Get
        Set(value As Boolean)
            m_actionClearAllCategoriesWanted = value
        End Set
    End Property

    ''' <summary>
    ''' Affects only AsText and AnyActionsToPerform. ModifyEmailSubject changes the subject whenever
    ''' it is called, whatever this flag says.
    ''' </summary>
    Public Property ModifySubjectWanted As Boolean
        Get
            ModifySubjectWanted = m_actionModifySubjectWanted
        End Get
        Set(value As Boolean)
            m_actionModifySubjectWanted = value
        End Set
    End Property

    ''' <summary>
    ''' Mode shared by ModifyEmailSubject and AsText. A value outside 0 to 2 leaves the subject
    ''' unchanged and adds no subject phrase to AsText.
    ''' </summary>
    Public Property ModifySubject As Integer
        Get
            ModifySubject = m_actionModifySubject
        End Get
        Set(value As Integer)
            m_actionModifySubject = value
        End Set
    End Property

    Public Property ModifySubjectText As String
        Get
            ModifySubjectText = m_actionModifySubjectText
        End Get
        Set(value As String)
            m_actionModifySubjectText = value
        End Set
    End Property

    Public Property MoveToFoldersWanted As Boolean
        Get
            MoveToFoldersWanted = m_actionMoveToFoldersWanted
        End Get
        Set(value As Boolean)
            m_actionMoveToFoldersWanted = value
        End Set
    End Property

    ''' <summary>
    ''' The setter drops the old reference and stores the new value as given. MoveEmail, AsText and
    ''' AnyActionsToPerform read its Count, so it must not be Nothing when any of them runs.
    ''' </summary>
    Public Property MoveToFolders As CRDOFolders
        Get
            MoveToFolders = m_actionMoveToFolders
        End Get
        Set(value As CRDOFolders)
            If m_actionMoveToFolders IsNot Nothing Then
                m_actionMoveToFolders = Nothing
            End If
            m_actionMoveToFolders = value
        End Set
    End Property

    Public Property CopyToFoldersWanted As Boolean
        Get
            CopyToFoldersWanted = m_actionCopyToFoldersWanted
        End Get
        Set(value As Boolean)
            m_actionCopyToFoldersWanted = value
        End Set
    End Property

    ''' <summary>
    ''' Same rule as MoveToFolders: CopyEmail, AsText and AnyActionsToPerform read Count on whatever
    ''' list is stored here, so it must not be Nothing when they run.
    ''' </summary>
    Public Property CopyToFolders As CRDOFolders
        Get
            CopyToFolders = m_actionCopyToFolders
        End Get
        Set(value As CRDOFolders)
            If m_actionCopyToFolders IsNot Nothing Then
                m_actionCopyToFolders = Nothing
            End If
            m_actionCopyToFolders = value
        End Set
    End Property

    Public Property PromptForFolderWanted As Boolean
        Get
            PromptForFolderWanted = m_actionPromptForFolderWanted
        End Get
        Set(value As Boolean)
            m_actionPromptForFolderWanted = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by AsText and AnyActionsToPerform. DeleteEmail moves the item to Deleted Items
    ''' whenever it is called.
    ''' </summary>
    Public Property DeleteWanted As Boolean
        Get
            DeleteWanted = m_actionDeleteWanted
        End Get
        Set(value As Boolean)
            m_actionDeleteWanted = value
        End Set
    End Property

    ''' <summary>
    ''' Read only by AsText and AnyActionsToPerform. It is separate from DeleteWanted, so both may
    ''' be set, and AsText then lists both phrases.
    ''' </summary>
    Public Property PermanentlyDeleteWanted As Boolean
        Get
            PermanentlyDeleteWanted = m_actionPermanentlyDeleteWanted
        End Get
        Set(value As Boolean)
            m_actionPermanentlyDeleteWanted = value
        End Set
    End Property

    Public Property ForwardWanted As Boolean
        Get
            ForwardWanted = m_actionForwardWanted
        End Get
        Set(value As Boolean)
            m_actionForwardWanted = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the live list, so entries added through it take effect on the next
    ''' ForwardEmail call. The setter replaces the whole reference.
    ''' </summary>
    Public Property ForwardTo As CRDORecipients
        Get
            ForwardTo = m_actionForwardTo
        End Get
        Set(value As CRDORecipients)
            m_actionForwardTo = value
        End Set
    End Property

    Public Property ForwardCC As CRDORecipients
        Get
            ForwardCC = m_actionForwardCC
        End Get
        Set(value As CRDORecipients)
            m_actionForwardCC = value
        End Set
    End Property

    Public Property ForwardBCC As CRDORecipients
        Get
            ForwardBCC = m_actionForwardBCC
        End Get
        Set(value As CRDORecipients)
            m_actionForwardBCC = value
        End Set
    End Property

    Public Property ForwardAsAttachmentWanted As Boolean
        Get
            ForwardAsAttachmentWanted = m_actionForwardAsAttachmentWanted
        End Get
        Set(value As Boolean)
            m_actionForwardAsAttachmentWanted = value
        End Set
    End Property

    Public Property ForwardAsAttachmentTo As CRDORecipients
        Get
            ForwardAsAttachmentTo = m_actionForwardAsAttachmentTo
        End Get
        Set(value As CRDORecipients)
            m_actionForwardAsAttachmentTo = value
        End Set
    End Property

    Public Property ForwardAsAttachmentCC As CRDORecipients
        Get
            ForwardAsAttachmentCC = m_actionForwardAsAttachmentCC
        End Get
        Set(value As CRDORecipients)
            m_actionForwardAsAttachmentCC = value
        End Set
    End Property

    Public Property ForwardAsAttachmentBCC As CRDORecipients
        Get
            ForwardAsAttachmentBCC = m_actionForwardAsAttachmentBCC
        End Get
        Set(value As CRDORecipients)
            m_actionForwardAsAttachmentBCC = value
        End Set
    End Property

    Public Property ForwardAsAttachmentSubject As String
        Get
            ForwardAsAttachmentSubject = m_actionForwardAsAttachmentSubject
        End Get
        Set(value As String)
            m_actionForwardAsAttachmentSubject = value
        End Set
    End Property

    Public Property ForwardAsAttachmentBody As String
        Get
            ForwardAsAttachmentBody = m_actionForwardAsAttachmentBody
        End Get
        Set(value As String)
            m_actionForwardAsAttachmentBody = value
        End Set
    End Property

    Public Property ReplyWanted As Boolean
        Get
            ReplyWanted = m_actionReplyWanted
        End Get
        Set(value As Boolean)
            m_actionReplyWanted = value
        End Set
    End Property

    Public Property ReplyBody As String
        Get
            ReplyBody = m_actionReplyBody
        End Get
        Set(value As String)
            m_actionReplyBody = value
        End Set
    End Property

    Public Property SendEmailWanted As Boolean
        Get
            SendEmailWanted = m_actionSendEmailWanted
        End Get
        Set(value As Boolean)
            m_actionSendEmailWanted = value
        End Set
    End Property

    Public Property SendEmailTo As CRDORecipients
        Get
            SendEmailTo = m_actionSendEmailTo
        End Get
        Set(value As CRDORecipients)
            m_actionSendEmailTo = value
        End Set
    End Property

    Public Property SendEmailCC As CRDORecipients
        Get
            SendEmailCC = m_actionSendEmailCC
        End Get
        Set(value As CRDORecipients)
            m_actionSendEmailCC = value
        End Set
    End Property

    Public Property SendEmailBCC As CRDORecipients
        Get
            SendEmailBCC = m_actionSendEmailBCC
        End Get
        Set(value As CRDORecipients)
            m_actionSendEmailBCC = value
        End Set
    End Property

    Public Property SendEmailSubject As String
        Get
            SendEmailSubject = m_actionSendEmailSubject
        End Get
        Set(value As String)
            m_actionSendEmailSubject = value
        End Set
    End Property

    Public Property SendEmailBody As String
        Get
            SendEmailBody = m_actionSendEmailBody
        End Get
        Set(value As String)
            m_actionSendEmailBody = value
        End Set
    End Property

    Public Property NotificationWanted As Boolean
        Get
            NotificationWanted = m_actionNotificationWanted
        End Get
        Set(value As Boolean)
            m_actionNotificationWanted = value
        End Set
    End Property

    Public Property NotificationTitle As String
        Get
            NotificationTitle = m_actionNotificationTitle
        End Get
        Set(value As String)
            m_actionNotificationTitle = value
        End Set
    End Property

    Public Property NotificationBody As String
        Get
            NotificationBody = m_actionNotificationBody
        End Get
        Set(value As String)
            m_actionNotificationBody = value
        End Set
    End Property

    Public Property MarkAsUnreadWanted As Boolean
        Get
            MarkAsUnreadWanted = m_actionMarkAsUnreadWanted
        End Get
        Set(value As Boolean)
            m_actionMarkAsUnreadWanted = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes m_actionMarkAsUnread under a different name: True means mark unread and False means
    ''' mark read.
    ''' </summary>
    Public Property MarkAsUnreadValue As Boolean
        Get
            MarkAsUnreadValue = m_actionMarkAsUnread
        End Get
        Set(value As Boolean)
            m_actionMarkAsUnread = value
        End Set
    End Property

    Public Property SetImportanceWanted As Boolean
        Get
            SetImportanceWanted = m_actionSetImportanceWanted
        End Get
        Set(value As Boolean)
            m_actionSetImportanceWanted = value
        End Set
    End Property

    ''' <summary>
    ''' AsText has wording only for high, normal and low. Any other value is still written to the
    ''' mail by SetImportanceTo.
    ''' </summary>
    Public Property SetImportance As rdoImportance
        Get
            SetImportance = m_actionSetImportance
        End Get
        Set(value As rdoImportance)
            m_actionSetImportance = value
        End Set
    End Property

    Public Property FlagStatusWanted As Boolean
        Get
            FlagStatusWanted = m_actionFlagStatusWanted
        End Get
        Set(value As Boolean)
            m_actionFlagStatusWanted = value
        End Set
    End Property

    Public Property FlagStatus As Integer
        Get
            FlagStatus = m_actionFlagStatus
        End Get
        Set(value As Integer)
            m_actionFlagStatus = value
        End Set
    End Property

    Public Property FlagDueDateWanted As Boolean
        Get
            FlagDueDateWanted = m_actionFlagDueDateWanted
        End Get
        Set(value As Boolean)
            m_actionFlagDueDateWanted = value
        End Set
    End Property

    Public Property FlagDueDateAge As Integer
        Get
            FlagDueDateAge = m_actionFlagDueDateAge
        End Get
        Set(value As Integer)
            m_actionFlagDueDateAge = value
        End Set
    End Property

    ''' <summary>
    ''' AsText has wording for Minute, Hour, Day and Month; any other unit is printed through CStr.
    ''' SetFlagDueDateTo passes the value straight to DateAdd.
    ''' </summary>
    Public Property FlagDueDateAgeUnits As Microsoft.VisualBasic.DateInterval
        Get
            FlagDueDateAgeUnits = m_actionFlagDueDateAgeUnits
        End Get
        Set(value As Microsoft.VisualBasic.DateInterval)
            m_actionFlagDueDateAgeUnits = value
        End Set
    End Property
    ''' <summary>
    ''' Stored and returned only; nothing in this class reads it.
    ''' </summary>
    Public Property RunOnePromptForFolder As Boolean
        Get
            RunOnePromptForFolder = m_RunOnePromptForFolder
        End Get
        Set(value As Boolean)
            m_RunOnePromptForFolder = value
        End Set
    End Property

    ' Change the category on an email

    Public Function CategoryChangeTo(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrorHandler
        If myRDOEmail.Categories = "" Then
            myRDOEmail.Categories = m_actionCategoryName
        Else
            WriteToLog("Action.CategoryChangeTo", "Categories =  " & myRDOEmail.Categories.ToString)
            ' This is a substring test, so a category "Red" counts as already present when the
            ' mail holds "Dark Red", and the mail is left unchanged.
            If myRDOEmail.Categories.Contains(m_actionCategoryName) Then
                WriteToReport("Category found = " + myRDOEmail.Categories.ToString + " No change to Category", True)
            Else
                If myRDOEmail.Categories.Contains(m_actionReplacementCategoryName) Then
                    ' String.Replace changes every occurrence, including occurrences inside longer
                    ' category names that contain the replacement text.
                    myRDOEmail.Categories = myRDOEmail.Categories.Replace(m_actionReplacementCategoryName, m_actionCategoryName)
                    WriteToLog("Action.CategoryChangeTo", "Category " & m_actionReplacementCategoryName & " was replaced with " & m_actionCategoryName)
                Else
                    myRDOEmail.Categories = myRDOEmail.Categories & "," & m_actionCategoryName
                End If
                WriteToReport("Change Category To succeeded", True)
            End If
        End If
        ' Returning here keeps the success path from falling into the handler below. The handler
        ' runs only after a jump from On Error.
        Return True
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.CategoryChangeTo")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.CategoryChangeTo")
        WriteToReport("    Change Category To failed: " & errText, True)
        Return False

    End Function

    ' Clear all categories on an email

    Public Function ClearAllCategories(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrorHandler
        ' Clearing is unconditional, and no Save is called here. AnyActionsToPerform counts this
        ' action only when the category string is not empty.
        myRDOEmail.Categories = ""
        WriteToReport("    Clear All Categories succeeded", True)
        Return True
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.ClearAllCategories")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.ClearAllCategories")
        WriteToReport("    Clear All Categories failed: " & errText, True)
        Return False

    End Function

    ' Copy the email to the destination folder(s)

    Public Function CopyEmail(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail, Optional myDestinationFolders As CRDOFolders = Nothing) As Boolean
        ' Copies the mail into each folder of myDestinationFolders, or of CopyToFolders when none
        ' is given. A folder that already holds an item with the same subject is skipped, as
        ' decided by AlreadyExistsInFolder. Returns True when the list has at least one folder,
        ' and hasError, which is never changed from False, when it is empty. The first failing
        ' copy jumps to the handler, which reports it and returns False; copies already made stay
        ' in place.
        On Error GoTo ErrorHandler
        Dim hasError As Boolean = False

        Dim myDestFolders As CRDOFolders
        If myDestinationFolders Is Nothing Then
            myDestFolders = m_actionCopyToFolders
        Else
            myDestFolders = myDestinationFolders
        End If
        For j As Integer = 0 To myDestFolders.Count - 1
            Dim myCRDOFolder As CRDOFolder = myDestFolders.Item(j)
            ' The folder is fetched before the duplicate check. AlreadyExistsInFolder then fetches
            ' the same folder again through the mail's own session.
            Dim myRdoFolder As RDOFolder = myCRDOFolder.FetchRDOFolder(myRDOSession)
            If AlreadyExistsInFolder(myRDOEmail, myCRDOFolder) Then
                WriteToReport("    Copy To Folder '" & myCRDOFolder.FullPathName & "' skipped - item already exists in destination folder", True)
            Else
                myRDOEmail.CopyTo(myRdoFolder)
                WriteToReport("    Copy To Folder '" & myCRDOFolder.FullPathName & "' succeeded", True)
            End If
            myRdoFolder = Nothing
            myCRDOFolder = Nothing
        Next
        If myDestFolders.Count > 0 Then
            Return True
        End If
        Return hasError
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.CopyEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.CopyEmail")
        WriteToReport("    Copy To Folder failed: " & errText, True)
        Return False

    End Function

    ' Move the email to the destination folder(s)

    Public Function MoveEmail(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean
        ' Copies to each folder of MoveToFolders but the last and moves to the last, then
        ' returns True, an empty list included. The first failure stops the loop and returns
        ' False.
        On Error GoTo ErrorHandler
        Dim myCRDOFolder As CRDOFolder
        Dim myRDOFolder As RDOFolder

        For j As Integer = 0 To m_actionMoveToFolders.Count - 1
            myCRDOFolder = m_actionMoveToFolders.Item(j)
            myRDOFolder = myCRDOFolder.FetchRDOFolder(myRDOSession)
            ' Copy first and move last: once Move has run, the item has left its source folder, so
            ' moving must be the final step. Example with folders A, B and C: copies land in A and
            ' B, then the item moves to C. With a single folder it is simply moved.
            If j < m_actionMoveToFolders.Count - 1 Then
                myRDOEmail.CopyTo(myRDOFolder)
            Else
                myRDOEmail.Move(myRDOFolder)
            End If
            WriteToReport("    Move To Folder '" & myCRDOFolder.FullPathName & "' succeeded", True)
            myRDOFolder = Nothing
            myCRDOFolder = Nothing
        Next
        Return True
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.MoveEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.MoveEmail")
        WriteToReport("    Move To Folder failed: " & errText, True)
        Return False
    End Function

    ' correct clipped overlength fields

    Private Function CorrectLength(ByVal emailField As String, paramContainsEmailAddresses As Boolean) As String
        ' Shortens a header value for the folder-prompt label. The limit comes from the
        ' BoundaryLength setting, 60 by default, and values no longer than that come back
        ' unchanged. Longer values are cut at the first separator found at or after that index (";
        ' " for address lists, a space otherwise) and marked as clipped. Example with a limit of
        ' 60: an 80-character subject whose first space at or after index 60 sits at index 64
        ' returns its first 64 characters plus " ...".
        On Error GoTo ErrorHandler
        ' Setting the function value first means that an error, which leaves through the handler
        ' without a Return, still yields the original text.
        CorrectLength = emailField

        Dim boundary As Integer = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "BoundaryLength", 60)
        If emailField.Length <= boundary Then
            Exit Function
        End If
        Dim nextsep As Integer
        Dim buffer As String
        If paramContainsEmailAddresses Then
            ' IndexOf starts searching at index boundary. An address list with no "; " after that
            ' point comes back whole, however long it is.
            nextsep = emailField.IndexOf("; ", boundary)  ' search for next break after length desired
            If nextsep > 0 Then
                buffer = emailField.Substring(0, nextsep)
                buffer = buffer + "; and others..."
            Else
                buffer = emailField
            End If
        Else
            ' Any match found is at least the boundary index, so "nextsep > 0" holds for every
            ' match and fails only when no space follows.
            nextsep = emailField.IndexOf(" ", boundary)  ' search for next break after length desired
            If nextsep > 0 Then
                buffer = emailField.Substring(0, nextsep)
                buffer = buffer + " ..."
            Else
                buffer = emailField
            End If
        End If

        Return buffer
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxStyle.OkOnly, "TimedEmailOrganizer.CTimedRuleAction.CorrectLength")
    End Function

    ' Prompt for a folder

    Public Function PromptForFolder(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail, ByVal forOutgoingMail As Boolean, Optional ByVal calledFromTEOButton As Boolean = False) As Boolean
        ' Asks the user for destination folders through the history picker and files the mail
        ' there. For an outgoing mail opened from the button, it instead records the chosen
        ' folders on the mail and sends it. The folder set last used for that direction preselects
        ' the picker, and the new choice is saved back after handling. Whether the first folder
        ' gets a copy or the original depends on the OutgoingCopyWanted or IncomingCopyWanted
        ' setting. Returns True after handling, and False when the picker yields Nothing or an
        ' error occurs.
        On Error GoTo ErrorHandler
        Dim SenderName As String

        Dim toaddress As String
        Dim subject As String
        Dim captionText As String
        Dim labelText As String

        Dim myfolders As CRDOFolders = Nothing
        Dim myfolder As CRDOFolder = Nothing
        Dim myFolder2 As RDOFolder2 = Nothing
        Dim myUserProperties As Redemption.RDOUserProperties = Nothing

        SharedGlobals.WriteToLog("CTimedRuleAction.PromptForFolder", "Called for email with subject: '" & myRDOEmail.Subject & "'")
        If forOutgoingMail Then
            ' Read through GetSetting with a default of False. It decides both the caption wording
            ' and whether the first chosen folder receives a copy or the moved original.
            Dim outgoingCopyWanted As Boolean = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "OutgoingCopyWanted", False)

            SharedGlobals.WriteToLog("CTimedRuleAction.PromptForFolder", "forOutgoingMail: " & forOutgoingMail & "; calledFromTEOButton: " & calledFromTEOButton & "; OutgoingCopyWanted: " & outgoingCopyWanted)

            If calledFromTEOButton Then

                'store theses parameters at the email if its sent at a later time and call promptforfolder again.
                myUserProperties = myRDOEmail.UserProperties

                If outgoingCopyWanted Then
                    captionText = "Where should this email be copied after sending?" & vbCrLf
                Else
                    captionText = "Where should this email be moved after sending?" & vbCrLf
                End If
            Else
                captionText = "Where should this email be filed after sending?" & vbCrLf
            End If

            SenderName = myRDOEmail.SenderName
            ' CorrectLength keeps the label short: the To line is cut at a "; " separator and the
            ' subject at a space, each after the boundary length.
            toaddress = CorrectLength(myRDOEmail.To, True)
            subject = CorrectLength(myRDOEmail.Subject, False)
            labelText = "From: " & SenderName & vbCrLf & "To: " & toaddress & vbCrLf & "Subject: " & subject

            ' Now prompt for the folder(s) the user wants
            myfolders = New CRDOFolders
            ' The loaded list only preselects folders in the picker. The picker's result replaces
            ' it entirely before any filing happens.
            If myfolders.LoadFromLastTime(True) Then
                ' ignore the result
                SharedGlobals.WriteToLog("CTimedRuleAction.PromptForFolder", "Successfully loaded the set of folders")
            End If

            Dim showSingleFolderWanted As Boolean = False
            If calledFromTEOButton Then
                Dim SMTPAddress As String = GetSetting(YSUtil_GetAppTitle(), "ElnetoSoftware", "UserSMTPAddress", "")
                ' An address ending with this fixed domain suffix always gets a single-folder
                ' picker and is treated as copy-wanted. This overrides the stored setting for the
                ' rest of this call, including the caption already chosen above.
                If SMTPAddress.EndsWith("customer.example", StringComparison.CurrentCultureIgnoreCase) Then

                    showSingleFolderWanted = True
                    outgoingCopyWanted = True
                End If
                ' Net effect when called from the button: multi-select only when copies are wanted
                ' and the domain rule did not apply, single selection otherwise. Outside the
                ' button the picker always allows several folders.
                If outgoingCopyWanted = False Then showSingleFolderWanted = True
            End If
            'The instance of Outlook should always be the one from the engine
            Dim myolApp As Microsoft.Office.Interop.Outlook.Application = SharedGlobals.m_engine.olApp
            ' Returns Nothing when the user closes the form without confirming or the picker hits
            ' an error. Both cases lead to the cancel branch below.
            myfolders = PickOutlookFoldersWithHistory(myRDOSession, myolApp, showSingleFolderWanted, myfolders, captionText, labelText)
            If myfolders IsNot Nothing Then
                SharedGlobals.WriteToLog("CTimedRuleAction.PromptForFolder", "User selected " & myfolders.Count & " folders")
                ' Walks the list backwards so index 0 is handled last. Copies to the other folders
                ' are made while the item is still in place, and the final step may move it.
                ' Example with three folders: copies go to folders 2 and 1, then folder 0 gets
                ' either a copy or the move.
                For j As Integer = myfolders.Count - 1 To 0 Step -1
                    myfolder = myfolders.Item(j)
                    ' The result is held as RDOFolder2 so that FolderPath is available for the
                    ' stored property and the report lines.
                    myFolder2 = myfolder.FetchRDOFolder(myRDOSession)
                    SharedGlobals.WriteToLog("CTimedRuleAction.PromptForFolder", "Folder " & j & ": " & myfolder.FullPathName)

                    ' From the button nothing is copied or moved here. Each chosen path is
                    ' recorded on the mail, which is then sent after the loop.
                    If calledFromTEOButton Then

                        Dim userProperty As Redemption.RDOUserProperty
                        ' Each folder is stored as a text property TEO:Folder0, TEO:Folder1
                        ' and so on, holding its folder path, so filing can follow later.
                        ' Filing finds them by the TEO:Folder prefix.
                        userProperty = myUserProperties.Add("TEO:" & "Folder" & j, rdoUserPropertyType.olText)
                        userProperty.Value = myFolder2.FolderPath
                        SharedGlobals.WriteToReport("    Prompted for folder during Send...queueing '" & myFolder2.FolderPath & "' succeeded", True)

                        SharedGlobals.WriteToLog("CTimedRuleAction.PromptForFolder", "Stored in UserProperty")
                    Else
                        ' Every folder except the first always receives a copy, whatever the copy
                        ' setting says.
                        If j > 0 Then
                            ' this is for folders >1 
                            myRDOEmail.CopyTo(myFolder2)
                            SharedGlobals.WriteToReport("    Prompted for folder...copy to '" & myFolder2.FolderPath & "' succeeded", True)
                        Else
                            If outgoingCopyWanted Then
                                ' this is for folders< 1 and outgoingCopyWanted
                                myRDOEmail.CopyTo(myFolder2)
                                SharedGlobals.WriteToReport("    Prompted for folder...copying to '" & myFolder2.FolderPath & "' succeeded", True)

                            Else
                                ' this is for folders< 1 and not outgoingCopyWanted
                                myRDOEmail.Move(myFolder2)
                                SharedGlobals.WriteToReport("    Prompted for folder...move to '" & myFolder2.FolderPath & "' succeeded", True)
                            End If
                        End If

                    End If

                    myFolder2 = Nothing
                    myfolder = Nothing
                Next
                ' Saved only after every folder has been handled. An error during filing jumps to
                ' the handler and skips this save, so the previous set stays the preselection.
                If myfolders.SaveForNextTime(True) Then
                    SharedGlobals.WriteToLog("CTimedRuleAction.PromptForFolder", "Successfully saved the set of user chosen folders")
                End If
                If calledFromTEOButton Then
                    ' Sending happens only after all folder properties have been added, and only
                    ' when called from the button; the other outgoing path never sends.
                    myRDOEmail.Send()
                    SharedGlobals.WriteToLog("PromptForFolder", "Sending email")
                End If
                Return True
            Else
                SharedGlobals.WriteToLog("PromptForFolder", "User cancelled while prompting for folder")
                Return False
            End If

        Else
            ' incoming mail

            Dim incomingCopyWanted As Boolean = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "IncomingCopyWanted", False)

            ' The incoming path mirrors the outgoing one but has no deferred mode. The button
            ' changes only the caption and the single or multiple choice, and the mail is always
            ' filed immediately.
            SharedGlobals.WriteToLog("CTimedRuleAction.PromptForFolder", "forOutgoingMail: " & forOutgoingMail & "; calledFromTEOButton: " & calledFromTEOButton & "; IncomingCopyWanted: " & incomingCopyWanted)

            If calledFromTEOButton Then
                If incomingCopyWanted Then
                    captionText = "Where else should this email be copied to?" & vbCrLf
                Else
                    captionText = "Where should this email be moved to?" & vbCrLf
                End If
            Else
                captionText = "Where should this email be filed?" & vbCrLf
            End If

            SenderName = myRDOEmail.SenderName
            toaddress = CorrectLength(myRDOEmail.To, True)
            subject = CorrectLength(myRDOEmail.Subject, False)
            labelText = "From: " & SenderName & vbCrLf & "To: " & toaddress & vbCrLf & "Subject: " & subject

            ' Now prompt for the folder(s) the user wants
            myfolders = New CRDOFolders
            If myfolders.LoadFromLastTime(False) Then
                ' ignore the result
                SharedGlobals.WriteToLog("CTimedRuleAction.PromptForFolder", "Successfully loaded the set of folders (incoming)")
            End If
            Dim showSingleFolderWanted As Boolean = False
            If calledFromTEOButton Then
                ' From the button: a single folder unless incoming copies are wanted. Outside the
                ' button, several folders may always be picked.
                If incomingCopyWanted = False Then showSingleFolderWanted = True
            End If
            'The instance of Outlook should always be the one from the engine
            Dim myolApp As Microsoft.Office.Interop.Outlook.Application = SharedGlobals.m_engine.olApp
            myfolders = PickOutlookFoldersWithHistory(myRDOSession, myolApp, showSingleFolderWanted, myfolders, captionText, labelText)
            If myfolders IsNot Nothing Then
                For j As Integer = myfolders.Count - 1 To 0 Step -1
                    myfolder = myfolders.Item(j)
                    myFolder2 = myfolder.FetchRDOFolder(myRDOSession)
                    ' Same order as the outgoing branch: the other folders get copies first, then
                    ' index 0 is copied or receives the move.
                    If j > 0 Then
                        myRDOEmail.CopyTo(myFolder2)
                        SharedGlobals.WriteToReport("    Prompted for folder...copy to '" & myFolder2.FolderPath & "' succeeded", True)
                    Else
                        If incomingCopyWanted Then
                            myRDOEmail.CopyTo(myFolder2)
                            SharedGlobals.WriteToReport("    Prompted for folder...copying to '" & myFolder2.FolderPath & "' succeeded", True)

                        Else
                            myRDOEmail.Move(myFolder2)
                            SharedGlobals.WriteToReport("    Prompted for folder ...move to '" & myFolder2.FolderPath & "' succeeded", True)
                        End If
                    End If
                    myFolder2 = Nothing
                    myfolder = Nothing
                Next
                If myfolders.SaveForNextTime(False) Then
                    ' ignore the result
                    SharedGlobals.WriteToLog("CTimedRuleAction.PromptForFolder", "Successfully saved the set of folders (incoming)")
                End If

                Return True
            Else
                SharedGlobals.WriteToLog("PromptForFolder", "User cancelled while prompting for folder")
                Return False
            End If
        End If

' Both branches return before this label, so it is reached only by a jump from On Error.
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.PromptForFolder")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.PromptForFolder")
        WriteToReport("    Prompt For Folder failed: " & errText, True)
        Return False
    End Function

    ' Present a dialog that allows user to select one or more

    Private Function PromptForUsersFolders(ByVal myRDOSession As RDOSession, ByVal displayForOutgoing As Boolean, ByVal mainCaption As String, ByVal labelCaption As String, ByVal previouslySelectedFolders As CRDOFolders, ByVal singleFolderWanted As Boolean) As CRDOFolders
        ' Shows Redemption's folder dialog with the given captions and preselects
        ' previouslySelectedFolders. It returns the chosen folders as CRDOFolders with entry ID,
        ' store ID, name and full path. Single mode preselects only the first earlier folder and
        ' returns at most one; multi mode passes all earlier entry IDs. Returns Nothing when the
        ' dialog is cancelled or an error occurs before the result is assigned. After any display
        ' without an error, the dialog bounds are saved.
        On Error GoTo ErrorHandler
        Dim returnCRDOFolders As CRDOFolders = Nothing
        Dim returnCRDOFolder As CRDOFolder
        Dim returnRDOFolder As RDOFolder
        Dim eids As Redemption.Strings

        Dim myPickFoldersDialog As RDOSelectFoldersDialog = myRDOSession.GetSelectFoldersDialog
        If singleFolderWanted Then
            myPickFoldersDialog.AllowMultipleSelection = False
        Else
            myPickFoldersDialog.AllowMultipleSelection = True
        End If
        myPickFoldersDialog.AllowSizing = True
        myPickFoldersDialog.Caption = mainCaption
        myPickFoldersDialog.OkCaption = "Ok"
        myPickFoldersDialog.NewCaption = "New"
        myPickFoldersDialog.CancelCaption = "Cancel"
        myPickFoldersDialog.LabelCaption = labelCaption
        myPickFoldersDialog.ShowParentFolders = True
        myPickFoldersDialog.ShowPublicFolders = True
        myPickFoldersDialog.ShowNewButton = True
        myPickFoldersDialog.CloseOnDoubleClick = False
        myPickFoldersDialog.ParentWindow = 2    ' to show creator on top
        Dim folderLeft As Integer = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDLeft", 0)
        Dim folderWidth As Integer = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDWidth", 0)
        Dim folderTop As Integer = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDTop", 0)
        Dim folderHeight As Integer = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDHeight", 0)
        ' Saved bounds are applied only when all four are nonzero. A setting never saved reads as
        ' 0, which leaves the dialog at its default place and size.
        If folderLeft <> 0 And folderWidth <> 0 And folderTop <> 0 And folderHeight <> 0 Then
            myPickFoldersDialog.Left = folderLeft
            myPickFoldersDialog.Width = folderWidth
            myPickFoldersDialog.Top = folderTop
            myPickFoldersDialog.Height = folderHeight
        End If

        If previouslySelectedFolders IsNot Nothing Then
            If singleFolderWanted Then
                If previouslySelectedFolders IsNot Nothing AndAlso previouslySelectedFolders.Count > 0 Then
                    Dim specificFolder As CRDOFolder = previouslySelectedFolders.Item(0)
                    Dim myrdoFolder As RDOFolder = specificFolder.FetchRDOFolder(myRDOSession)
                    myPickFoldersDialog.SelectedFolder = myrdoFolder
                    myrdoFolder = Nothing
                    specificFolder = Nothing
                End If
            Else
                myPickFoldersDialog.SelectedEntryIds.Clear()
                If previouslySelectedFolders IsNot Nothing Then
                    For j As Integer = 0 To previouslySelectedFolders.Count - 1
                        Dim specificFolder As CRDOFolder = previouslySelectedFolders.Item(j)
                        myPickFoldersDialog.SelectedEntryIds.Add(specificFolder.EntryId)
                        specificFolder = Nothing
                    Next
                End If
            End If
        End If
        ' Display is True only when the user confirmed. On cancel returnCRDOFolders stays Nothing,
        ' and that is what the caller receives.
        If myPickFoldersDialog.Display Then
            If singleFolderWanted Then
                ' ISS 7231 changes below
                returnCRDOFolders = New CRDOFolders
                ' When no folder comes back, the result is an empty list plus a message, not
                ' Nothing.
                returnRDOFolder = myPickFoldersDialog.SelectedFolder
                If returnRDOFolder IsNot Nothing Then
                    returnCRDOFolder = New CRDOFolder
                    returnCRDOFolder.EntryId = returnRDOFolder.EntryID
                    returnCRDOFolder.StoreId = returnRDOFolder.StoreID
                    returnCRDOFolder.Name = returnRDOFolder.Name
                    Dim folder2 As RDOFolder2 = returnRDOFolder
                    returnCRDOFolder.FullPathName = folder2.FolderPath
                    folder2 = Nothing
                    returnCRDOFolders.Add(returnCRDOFolder)
                    returnCRDOFolder = Nothing
                Else
                    YSUtil_MsgBox("Error occurred selecting a single non-default store folder.", MsgBoxResult.Ok, "TimedEmailOrganizer.PromptForUsersFolders")
                    ' end of ISS 7231 changes
                End If
                returnRDOFolder = Nothing
            Else

                returnCRDOFolders = New CRDOFolders
                eids = myPickFoldersDialog.SelectedEntryIds
                ' The Strings collection is indexed from 1. An ID that no longer opens a folder is
                ' skipped with a message, and the remaining IDs are still processed.
                For j As Integer = 1 To eids.Count
                    Dim eid As String = eids.Item(j)
                    If eid IsNot Nothing Then
                        returnRDOFolder = myRDOSession.GetFolderFromID(eid)
                        If returnRDOFolder IsNot Nothing Then
                            returnCRDOFolder = New CRDOFolder
                            returnCRDOFolder.EntryId = returnRDOFolder.EntryID
                            returnCRDOFolder.StoreId = returnRDOFolder.StoreID
                            returnCRDOFolder.Name = returnRDOFolder.Name
                            Dim folder2 As RDOFolder2 = returnRDOFolder
                            returnCRDOFolder.FullPathName = folder2.FolderPath
                            folder2 = Nothing
                            returnCRDOFolders.Add(returnCRDOFolder)
                            returnCRDOFolder = Nothing
                        Else
                            YSUtil_MsgBox("Error occurred selecting a non-default store folder.", MsgBoxResult.Ok, "TimedEmailOrganizer.PromptForUsersFolders")
                        End If
                    End If
                    returnRDOFolder = Nothing
                Next
                eids = Nothing
            End If
        End If
        ' Assigning to the function name fixes the return value here. Clearing the local variable
        ' afterwards does not change it.
        PromptForUsersFolders = returnCRDOFolders

        ' Written after every display that did not fail, so the next call opens the dialog where
        ' the user left it.
        Call SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDLeft", myPickFoldersDialog.Left)
        Call SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDWidth", myPickFoldersDialog.Width)
        Call SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDTop", myPickFoldersDialog.Top)
        Call SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDHeight", myPickFoldersDialog.Height)
        myPickFoldersDialog = Nothing
        returnCRDOFolders = Nothing
        returnCRDOFolder = Nothing
        returnRDOFolder = Nothing
        eids = Nothing
        Exit Function

ErrorHandler:
        myPickFoldersDialog = Nothing
        returnCRDOFolders = Nothing
        returnCRDOFolder = Nothing
        returnRDOFolder = Nothing
        eids = Nothing

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.PromptForUsersFolders")
    End Function

    ''' <summary>
    ''' Writes the dialog's current bounds under the same PFD keys that PromptForUsersFolders reads
    ''' before display.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnBeforeClose(ByRef Cancel As Boolean)
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDLeft", m_pickFoldersDialog.Left)
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDWidth", m_pickFoldersDialog.Width)
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDTop", m_pickFoldersDialog.Top)
        SaveSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "PFDHeight", m_pickFoldersDialog.Height)
    End Sub
    ''' <summary>
    ''' Disables OK for root and search folders, and for any folder whose path has no backslash left
    ''' after doubled backslashes are removed. Example: two backslashes, "Mailbox", a backslash,
    ''' "Inbox" becomes "Mailbox\Inbox" and is accepted; two backslashes then "Mailbox" becomes
    ''' "Mailbox" and is refused. Replace removes every doubled backslash in the path, not only the
    ''' leading pair.
    ''' </summary>
    Private Sub m_pickFoldersDialog_OnSelectFolder(ByVal Folder As Redemption.RDOFolder, ByRef EnableOkButton As Boolean)
        If Folder.FolderKind = Redemption.rdoFolderKind.fkRoot Then
            MsgBox("Root mailbox folders cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
            EnableOkButton = False
        ElseIf Folder.FolderKind = Redemption.rdoFolderKind.fkSearch Then
            MsgBox("Search folders cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
            EnableOkButton = False
        Else
            Dim pathname As String = CType(Folder, Redemption.RDOFolder2).FolderPath
            pathname = pathname.Replace("\\", "")
            WriteToLog("PFD.OnSelectFolder", "Checking folder validity for " & pathname)
            If pathname.Contains("\") Then
                EnableOkButton = True
            Else
                MsgBox("Root folders cannot be selected.  Please choose another folder.", MsgBoxStyle.OkOnly, "Choose Folders")
                EnableOkButton = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' dfMoveToDeletedItems sends the item to Deleted Items rather than removing it;
    ''' PermanentlyDeleteEmail uses dfHardDelete instead. A failure is reported and returns False.
    ''' </summary>
    Public Function DeleteEmail(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrorHandler
        myRDOEmail.Delete(redDeleteFlags.dfMoveToDeletedItems)
        WriteToReport("    Delete succeeded", True)
        Return True
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.DeleteEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.DeleteEmail")
        WriteToReport("    Delete failed: " & errText, True)
        Return False

    End Function

    ' Actually permanently delete the item

    Public Function PermanentlyDeleteEmail(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrorHandler
        ' dfHardDelete removes the item without passing it through Deleted Items, so the item
        ' cannot be restored from that folder afterwards.
        myRDOEmail.Delete(redDeleteFlags.dfHardDelete)
        WriteToReport("    Permanent Delete succeeded", True)
        Return True
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.PermanentlyDeleteEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.PermanentlyDeleteEmail")
        WriteToReport("    Permanent Delete failed: " & errText, True)
        Return False

    End Function

    ''' <summary>
    ''' ISS 7223
    ''' </summary>
    Public Function SendEmail(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean
        ' Creates a new mail in Drafts, addresses it from SendEmailTo and SendEmailBCC, sets
        ' SendEmailSubject, then fills and sends it through TextInsert with the keyword-replaced
        ' SendEmailBody. myRDOEmail may be Nothing: it is then skipped for logging and marking,
        ' and date keywords fall back to ReplaceKeywords' default target time. Resolution failures
        ' are logged and do not stop the send. Returns True once TextInsert has returned, which is
        ' after the timer has tried to send.
        On Error GoTo ErrorHandler

        If myRDOEmail IsNot Nothing Then
            SharedGlobals.WriteToLog("SendEmail", "Sending email with subject " & myRDOEmail.Subject)
        End If
        Dim newRDOEmail As RDOMail = myRDOSession.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts).Items.Add(rdoItemType.olMailItem)
        Dim myRecipient As CRDORecipient
        ' Every recipient type goes into this one collection, each entry tagged by its type; the
        ' variable's name refers only to the first group.
        Dim recipsTo As RDORecipients = newRDOEmail.Recipients
        For j As Integer = 0 To m_actionSendEmailTo.Count - 1
            myRecipient = m_actionSendEmailTo.Item(j)

            SharedGlobals.WriteToLog("SendEmail", "Adding To recipient: " & myRecipient.DisplayName & "[" & myRecipient.EmailAddress & "]")
            recipsTo.AddEx(myRecipient.DisplayName, myRecipient.EmailAddress, myRecipient.RecipAddressType, rdoMailRecipientType.olTo)

            myRecipient = Nothing
        Next
        ' ResolveAll covers every recipient added so far, so the BCC pass below also resolves the
        ' To entries again.
        If Not recipsTo.ResolveAll() Then
            SharedGlobals.WriteToLog("SendEmail", "Failed to resolve all To recipients")
        End If

        For j As Integer = 0 To m_actionSendEmailBCC.Count - 1
            myRecipient = m_actionSendEmailBCC.Item(j)

            SharedGlobals.WriteToLog("SendEmail", "Adding BCC recipient: " & myRecipient.DisplayName & "[" & myRecipient.EmailAddress & "]")
            recipsTo.AddEx(myRecipient.DisplayName, myRecipient.EmailAddress, myRecipient.RecipAddressType, rdoMailRecipientType.olBCC)

            myRecipient = Nothing
        Next
        If m_actionSendEmailBCC.Count > 0 AndAlso Not recipsTo.ResolveAll() Then
            SharedGlobals.WriteToLog("SendEmail", "Failed to resolve all BCC recipients")
        End If

        newRDOEmail.Subject = m_actionSendEmailSubject

        'ISS-7322 Avoid a second SendEmail
        'Write a UserProperty to SendEmail, when this function is complete. 
        If myRDOEmail IsNot Nothing Then UserPropertyAdd(myRDOEmail, "TEO:" & "SendEmail")

        ' Saving gives the draft an entry ID. TextInsert needs it to look the item up in Outlook,
        ' because no MailItem is passed to it here.
        newRDOEmail.Save()

        ' No TargetTime is passed, so when myRDOEmail is Nothing the date keywords format the
        ' default DateTime value.
        Dim sendEmailBody As String = ReplaceKeywords(myRDOEmail, m_actionSendEmailBody, Nothing)

        ' AdoptFont False makes InsertTextAtStart paste the RTF with its own formatting.
        ' TextInsert returns only after the timer has sent the draft or failed.
        TextInsert(newRDOEmail, "", sendEmailBody, False, Nothing)
        SharedGlobals.WriteToLog("SendEmail", "Sending email with subject " & newRDOEmail.Subject)

        recipsTo = Nothing
        newRDOEmail = Nothing
        Return True
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.SendEmail")
        If myRDOEmail IsNot Nothing Then YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.SendEmail")
        Return False
    End Function

    ' Forward to destination

    Public Function ForwardEmail(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean
        ' Microsoft Solution ID:    308839
        On Error GoTo ErrorHandler

        ' With the marker present, a second run on the same mail does nothing and still reports
        ' success.
        If UserPropertyExists(myRDOEmail, "TEO:" & "ForwardedEmail") Then
            SharedGlobals.WriteToLog("ForwardEmail", "Forward skipped; Email with subject '" & myRDOEmail.Subject & "' has already been forwarded")
            Return True
        End If
        SharedGlobals.WriteToLog("ForwardEmail", "Forwarding email with subject " & myRDOEmail.Subject)
        ' Only recipients are added to the Redemption-built forward; no body text is inserted into
        ' it.
        Dim newRDOEmail As RDOMail = myRDOEmail.Forward()
        ' Marked as forwarded?
        myRDOEmail.Save()
        Dim myRecipient As CRDORecipient
        Dim recipsTo As RDORecipients = newRDOEmail.Recipients
        For j As Integer = 0 To m_actionForwardTo.Count - 1
            myRecipient = m_actionForwardTo.Item(j)

            SharedGlobals.WriteToLog("ForwardEmail", "Adding To recipient: " & myRecipient.DisplayName & "[" & myRecipient.EmailAddress & "]")
            recipsTo.AddEx(myRecipient.DisplayName, myRecipient.EmailAddress, myRecipient.RecipAddressType, rdoMailRecipientType.olTo)

            myRecipient = Nothing
        Next
        ' Unresolved recipients are only logged. The send below goes ahead with the collection as
        ' it stands.
        If Not recipsTo.ResolveAll() Then
            SharedGlobals.WriteToLog("ForwardEmail", "Failed to resolve all To recipients")
        End If

        For j As Integer = 0 To m_actionForwardCC.Count - 1
            myRecipient = m_actionForwardCC.Item(j)

            SharedGlobals.WriteToLog("ForwardEmail", "Adding CC recipient: " & myRecipient.DisplayName & "[" & myRecipient.EmailAddress & "]")
            recipsTo.AddEx(myRecipient.DisplayName, myRecipient.EmailAddress, myRecipient.RecipAddressType, rdoMailRecipientType.olCC)

            myRecipient = Nothing
        Next
        If m_actionForwardCC.Count > 0 AndAlso Not recipsTo.ResolveAll Then
            SharedGlobals.WriteToLog("ForwardEmail", "Failed to resolve all CC recipients")
        End If

        For j As Integer = 0 To m_actionForwardBCC.Count - 1
            myRecipient = m_actionForwardBCC.Item(j)

            SharedGlobals.WriteToLog("ForwardEmail", "Adding BCC recipient: " & myRecipient.DisplayName & "[" & myRecipient.EmailAddress & "]")
            recipsTo.AddEx(myRecipient.DisplayName, myRecipient.EmailAddress, myRecipient.RecipAddressType, rdoMailRecipientType.olBCC)

            myRecipient = Nothing
        Next
        If m_actionForwardBCC.Count > 0 AndAlso Not recipsTo.ResolveAll() Then
            SharedGlobals.WriteToLog("ForwardEmail", "Failed to resolve all BCC recipients")
        End If

        ' Sent directly instead of through TextInsert, so this method does not wait for the timer.
        newRDOEmail.Send()
        SharedGlobals.WriteToLog("ForwardEmailAsAttachment", "Forwarded email with subject " & newRDOEmail.Subject)

        ' Marked only after Send returns. A failed send jumps to the handler before this point,
        ' leaves no marker, and the next run tries again.
        UserPropertyAdd(myRDOEmail, "TEO:" & "ForwardedEmail")

        recipsTo = Nothing
        newRDOEmail = Nothing
        Return True

ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.ForwardEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.ForwardEmail")
        Return False

    End Function

    ''' <summary>
    ''' Builds a new Drafts mail addressed from the ForwardAsAttachment lists, attaches the original
    ''' saved as a .msg file, and inserts the keyword-replaced body. The mail is then sent through
    ''' TextInsert. The temporary file is named from the subject and deleted after both success and
    ''' failure. A mail already marked is skipped and reports True.
    ''' </summary>
    Public Function ForwardEmailAsAttachment(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean
        ' Microsoft Solution ID:    308839
        On Error GoTo ErrorHandler

        If UserPropertyExists(myRDOEmail, "TEO:" & "ForwardedEmailAsAttachment") Then
            SharedGlobals.WriteToLog("ForwardemailAsAttachment", "Forward skipped; Email with subject '" & myRDOEmail.Subject & "' has already been forwarded")
            Return True
        End If

        ' Make the builtin version of the email
        SharedGlobals.WriteToLog("ForwardEmailAsAttachment", "Forwarding email with subject " & myRDOEmail.Subject)
        Dim newRDOEmail As RDOMail = myRDOSession.GetDefaultFolder(rdoDefaultFolders.olFolderDrafts).Items.Add(rdoItemType.olMailItem)
        Dim myRecipient As CRDORecipient
        Dim recipsTo As RDORecipients = newRDOEmail.Recipients
        For j As Integer = 0 To m_actionForwardAsAttachmentTo.Count - 1
            myRecipient = m_actionForwardAsAttachmentTo.Item(j)

            SharedGlobals.WriteToLog("ForwardEmailAsAttachment", "Adding To recipient: " & myRecipient.DisplayName & "[" & myRecipient.EmailAddress & "]")
            recipsTo.AddEx(myRecipient.DisplayName, myRecipient.EmailAddress, myRecipient.RecipAddressType, rdoMailRecipientType.olTo)

            myRecipient = Nothing
        Next
        If Not recipsTo.ResolveAll Then
            SharedGlobals.WriteToLog("ForwardEmailAsAttachment", "Failed to resolve all To recipients")
        End If

        For j As Integer = 0 To m_actionForwardAsAttachmentCC.Count - 1
            myRecipient = m_actionForwardAsAttachmentCC.Item(j)

            SharedGlobals.WriteToLog("ForwardEmailAsAttachment", "Adding CC recipient: " & myRecipient.DisplayName & "[" & myRecipient.EmailAddress & "]")
            recipsTo.AddEx(myRecipient.DisplayName, myRecipient.EmailAddress, myRecipient.RecipAddressType, rdoMailRecipientType.olCC)

            myRecipient = Nothing
        Next
        If m_actionForwardAsAttachmentCC.Count > 0 AndAlso Not recipsTo.ResolveAll() Then
            SharedGlobals.WriteToLog("ForwardEmailAsAttachment", "Failed to resolve all CC recipients")
        End If

        For j As Integer = 0 To m_actionForwardAsAttachmentBCC.Count - 1
            myRecipient = m_actionForwardAsAttachmentBCC.Item(j)

            SharedGlobals.WriteToLog("ForwardEmailAsAttachment", "Adding BCC recipient: " & myRecipient.DisplayName & "[" & myRecipient.EmailAddress & "]")
            recipsTo.AddEx(myRecipient.DisplayName, myRecipient.EmailAddress, myRecipient.RecipAddressType, rdoMailRecipientType.olBCC)

            myRecipient = Nothing
        Next
        If m_actionForwardAsAttachmentBCC.Count > 0 AndAlso Not recipsTo.ResolveAll() Then
            SharedGlobals.WriteToLog("ForwardEmailAsAttachment", "Failed to resolve all BCC recipients")
        End If

        newRDOEmail.Subject = m_actionForwardAsAttachmentSubject

        Dim forwardEmailBody As String = ReplaceKeywords(myRDOEmail, m_actionForwardAsAttachmentBody, Nothing)

        ' Make a temp copy of the original
        Dim tempFolder As String = CYSUtil.YSUtil_GetTempFolderPath()
        ' Two mails with the same subject map to the same file name. Any leftover file is deleted
        ' first so SaveAs writes a fresh copy of the current mail.
        Dim tempFilename As String = CYSUtil.YSUtil_MakeValidFileName(myRDOEmail.Subject)
        Dim fileExists As Boolean
        fileExists = My.Computer.FileSystem.FileExists(tempFolder & tempFilename & ".msg")

        If fileExists Then
            My.Computer.FileSystem.DeleteFile(tempFolder & tempFilename & ".msg")
        End If


        myRDOEmail.SaveAs(tempFolder & tempFilename & ".msg", olMSGUnicode)
        newRDOEmail.Attachments.Add(tempFolder & tempFilename & ".msg")
        ' Saved before TextInsert so the draft has an entry ID for the Outlook lookup; the
        ' attachment is already part of the item by then.
        newRDOEmail.Save()

        TextInsert(newRDOEmail, "", forwardEmailBody, False, Nothing)
        SharedGlobals.WriteToLog("ForwardEmailAsAttachment", "Forwarded email as attachment with subject " & newRDOEmail.Subject)

        ' The marker is written after TextInsert has returned, that is, after the timer has
        ' already tried to send the new mail.
        UserPropertyAdd(myRDOEmail, "TEO:" & "ForwardedEmailAsAttachment")
        If My.Computer.FileSystem.FileExists(tempFolder & tempFilename & ".msg") Then
            My.Computer.FileSystem.DeleteFile(tempFolder & tempFilename & ".msg")
        End If
        recipsTo = Nothing
        newRDOEmail = Nothing
        Return True
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.ForwardEmailAsAttachment")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.ForwardEmailAsAttachment")
        ' tempFilename is still empty if the error happened before it was set. The check avoids
        ' probing a name built from the folder path alone.
        If tempFilename <> "" AndAlso My.Computer.FileSystem.FileExists(tempFolder & tempFilename & ".msg") Then
            My.Computer.FileSystem.DeleteFile(tempFolder & tempFilename & ".msg")
        End If
        Return False

    End Function

    ' Reply to the sender

    Public Function ReplyToTheEmail(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrorHandler

        ' The marker keeps a second run on the same mail from sending a second reply.
        If UserPropertyExists(myRDOEmail, "TEO:" & "RepliedToTheEmail") Then
            SharedGlobals.WriteToLog("ReplyToTheEmail", "Reply skipped; Email with subject '" & myRDOEmail.Subject & "' has already been replied to")
            Return True
        End If

        Dim oitem As Microsoft.Office.Interop.Outlook.MailItem
        Dim app As Microsoft.Office.Interop.Outlook.Application = SharedGlobals.m_engine.olApp
        ' The reply is built through the Outlook object model, so TextInsert can open its
        ' inspector directly. GetItemFromID needs the original's entry ID, so the original must
        ' already be saved in a store.
        oitem = CType(app.GetNamespace("MAPI").GetItemFromID(myRDOEmail.EntryID), Microsoft.Office.Interop.Outlook.MailItem)
        Dim newCMailItem As Microsoft.Office.Interop.Outlook.MailItem
        newCMailItem = oitem.Reply()


        SharedGlobals.WriteToLog("ReplyToTheEmail", "Replying to email with subject " & myRDOEmail.Subject)

        Dim sBodyText As String

        ' The template is treated as RTF. For a plain-text original it is rendered to plain text
        ' through a RichTextBox and passed as text; otherwise it is passed as RTF. Either way
        ' TextInsert works on newCMailItem, the reply, not on the original, then sends it.
        ' AdoptFont is True, so RTF is pasted with the surrounding formatting.
        If myRDOEmail.BodyFormat = Redemption.rdoBodyFormat.olFormatPlain Then
            sBodyText = ReplaceKeywords(myRDOEmail, m_actionReplyBody)
            Dim myRTB As New System.Windows.Forms.RichTextBox
            myRTB.Rtf = sBodyText
            TextInsert(myRDOEmail, myRTB.Text, "", True, newCMailItem)
            myRTB.Dispose()
        Else
            sBodyText = ReplaceKeywords(myRDOEmail, m_actionReplyBody)
            TextInsert(myRDOEmail, "", sBodyText, True, newCMailItem)

        End If

        ' Like forwarding, the marker is written only after TextInsert has returned.
        UserPropertyAdd(myRDOEmail, "TEO:" & "RepliedToTheEmail")

        Return True
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.ReplyToTheEmail")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.ReplyToTheEmail")
        Return False

    End Function

    ' Modify the email subject
    Public Function ModifyEmailSubject(ByVal myRDOSession As RDOSession, ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrorHandler

        ' The marker ensures the subject is changed only once, even if the rule runs on the same
        ' mail again.
        If UserPropertyExists(myRDOEmail, "TEO:" & "ModifyEmailSubject") Then
            SharedGlobals.WriteToLog("ModifyEmailSubject", "Modify Email Subject skipped; Email with subject '" & myRDOEmail.Subject & "' has already been replied to")
            Return True
        End If

        SharedGlobals.WriteToLog("ModifyEmailSubject", "Modify Subject to email with subject " & myRDOEmail.Subject)
        ' The reply object is used only for the log line below and is then released; it is neither
        ' saved nor sent here.
        Dim newRDOEmail As RDOMail = myRDOEmail.Reply()

        Dim existingSubject As String = myRDOEmail.Subject
        ' Modes follow m_actionModifySubject. Example: text "[Old]" with subject "Report" gives
        ' "[Old]" for mode 0, "[Old] Report" for mode 1 and "Report [Old]" for mode 2. Any other
        ' mode leaves the subject unchanged.
        Select Case m_actionModifySubject
            Case 0
                myRDOEmail.Subject = m_actionModifySubjectText
            Case 1
                myRDOEmail.Subject = m_actionModifySubjectText & " " & myRDOEmail.Subject
            Case 2
                myRDOEmail.Subject = myRDOEmail.Subject & " " & m_actionModifySubjectText
        End Select


        SharedGlobals.WriteToLog("ModifyEmailSubject", "Modify Email Subject is " & newRDOEmail.Subject)

        ' UserPropertyAdd saves the mail, and that save is what writes the new subject. If Add
        ' fails, the save is skipped and neither the marker nor the subject is stored.
        UserPropertyAdd(myRDOEmail, "TEO:" & "ModifyEmailSubject")

        newRDOEmail = Nothing
        Return True
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.ModifyEmailSubject")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.ModifyEmailSubject")
        Return False

    End Function
    ''' <summary>
    ''' True when the mail carries a text user property named lookForName.
    ''' These markers are how forward, forward as attachment, reply and subject change avoid
    ''' running twice on one message. The name must match exactly, so "TEO:ForwardedEmail"
    ''' does not find "TEO:ForwardedEmailAsAttachment". On error a message is shown and False
    ''' is returned, so the action would run again.
    ''' </summary>
    Private Function UserPropertyExists(ByVal myRDOEmail As RDOMail, ByVal lookForName As String) As Boolean
        On Error GoTo ErrorHandler
        UserPropertyExists = False
        Dim myUserProperties As RDOUserProperties = myRDOEmail.UserProperties
        Dim myUserProp As RDOUserProperty
        ' User properties are indexed from 1. The scan runs from last to first and considers only
        ' text-typed properties.
        For j As Integer = myUserProperties.Count To 1 Step -1
            myUserProp = myUserProperties.Item(j)
            If myUserProp.Type = Redemption.rdoUserPropertyType.olText Then
                If myUserProp.Name = lookForName Then
                    UserPropertyExists = True
                    myUserProp = Nothing
                    Exit For
                End If
                myUserProp = Nothing
            End If
            myUserProp = Nothing
        Next
        myUserProperties = Nothing
        Exit Function

ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRuleAction.UserPropertyExists")
    End Function
    ''' <summary>
    ''' Adds a text user property with the given name and no value, then saves the whole mail, so
    ''' any unsaved change made to it earlier is written too. Returns True on success. On error it
    ''' shows a message and returns False, a result that every caller in this class ignores.
    ''' </summary>
    Private Function UserPropertyAdd(ByVal myRDOEmail As RDOMail, ByVal name As String) As Boolean
        On Error GoTo ErrorHandler
        UserPropertyAdd = False
        myRDOEmail.UserProperties.Add(name, rdoUserPropertyType.olText)
        myRDOEmail.Save()
        UserPropertyAdd = True
        Exit Function
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRuleAction.UserPropertyAdd")
    End Function

    ' Mark the email as read or unread

    Public Function MarkAsReadOrUnread(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrorHandler
        ' Unread goes through the UnRead property and read through MarkRead. No Save is called
        ' here.
        If m_actionMarkAsUnread Then
            myRDOEmail.UnRead = True
            WriteToReport("    Mark As Unread succeeded", True)
        Else
            myRDOEmail.MarkRead(True)
            WriteToReport("    Mark As Read succeeded", True)
        End If
        Return True
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.MarkAsReadOrUnread")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.MarkAsReadOrUnread")
        If m_actionMarkAsUnread Then
            WriteToReport("    Mark As Unread failed: " & errText, True)

        Else
            WriteToReport("    Mark As Read failed: " & errText, True)

        End If
        Return False

    End Function

    ' Change the importance to an email

    Public Function SetImportanceTo(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrorHandler
        ' Writes the stored rdoImportance as given. AnyActionsToPerform counts this action only
        ' when the mail's importance differs from it.
        myRDOEmail.Importance = m_actionSetImportance
        WriteToReport("    Set Importance To " & m_actionSetImportance.ToString & " succeeded", True)
        Return True
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.SetImportanceTo")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.SetImportanceTo")
        WriteToReport("    Set Importance failed: " & errText, True)
        Return False

    End Function
    ''' <summary>
    ''' Writes the stored integer straight to FlagStatus. AnyActionsToPerform compares the same
    ''' integer with the mail's current status.
    ''' </summary>
    Public Function SetFlagStatusTo(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrorHandler
        myRDOEmail.FlagStatus = m_actionFlagStatus
        WriteToReport("    Set Flag Status To " & m_actionFlagStatus.ToString & " succeeded", True)
        Return True
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.SetFlagStatusTo")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.SetFlagStatusTo")
        WriteToReport("    Set Flag Status To failed: " & errText, True)
        Return False

    End Function

    ' Set the flag due date 
    Public Function SetFlagDueDateTo(ByVal myRDOEmail As RDOMail) As Boolean
        On Error GoTo ErrorHandler

        ' The due date and the reminder are both set to now plus the offset. Example: Day units
        ' with an age of 3, run at 09:00, give 09:00 three days later. Month units follow calendar
        ' months, and DateAdd falls back to the last day of a shorter month when the day does not
        ' exist.
        Dim dueDate As DateTime = DateAdd(m_actionFlagDueDateAgeUnits, CDbl(m_actionFlagDueDateAge), Now)
        myRDOEmail.FlagDueBy = dueDate
        myRDOEmail.ReminderTime = dueDate
        WriteToReport("    Set Flag Due Date To '" & dueDate & "' succeeded", True)
        Return True
ErrorHandler:
        Dim errText As String = Err.Description
        YSUtil_MsgBox("Error occurred.  Reason: " & errText, MsgBoxResult.Ok, "TimedEmailOrganizer.SetFlagDueDateTo")
        YSUtil_MsgBox("More Information: Subject of Email=>'" & myRDOEmail.Subject & "'", MsgBoxResult.Ok, "TimedEmailOrganizer.SetFlagDueDateTo")
        YSUtil_MsgBox("More Information: AgeUnits=>" & m_actionFlagDueDateAgeUnits.ToString & "; Age: " & CStr(m_actionFlagDueDateAge), MsgBoxResult.Ok, "TimedEmailOrganizer.SetFlagDueDateTo")
        WriteToReport("    Set Flag Due Date To failed: " & errText, True)
        Return False

    End Function

    ''' <summary>
    ''' Builds a readable sentence of the wanted actions in a fixed order, notification first and
    ''' permanent delete last, joined by " and ". doComma records whether anything has been written
    ''' yet. Example: notification plus delete gives "notification wanted and delete the item".
    ''' fullPathNamesWanted selects full folder paths instead of names for copy and move. On error
    ''' it shows a message and returns Nothing.
    ''' </summary>
    Public Function AsText(Optional ByVal fullPathNamesWanted As Boolean = False) As String
        On Error GoTo ErrorHandler
        Dim result As String = ""
        Dim doComma As Boolean = False

        If NotificationWanted Then
            If doComma Then
                result = result & " and "
            End If
            result = result + "notification wanted"
            doComma = True
        End If
        If CategoryChangeWanted Then
            If doComma Then
                result = result & " and "
            End If
            ' Both names are quoted even when ReplacementCategoryName is empty, giving
            ' "replacement ''".
            result = result + "add category '" + CategoryName + "' replacement '" + ReplacementCategoryName + "'"
            doComma = True
        End If
        If ClearAllCategoriesWanted Then
            If doComma Then
                result = result & " and "
            End If
            result = result + "clear all categories"
            doComma = True
        End If
        If MarkAsUnreadWanted Then
            If doComma Then
                result = result + " and "
            End If
            If MarkAsUnreadValue Then
                result = result + "mark the item as unread"
            Else
                result = result + "mark the item as read"
            End If
            doComma = True
        End If
        If SetImportanceWanted Then
            If doComma Then
                result = result & " and "
            End If
            ' Only the three named levels produce a phrase; any other value adds nothing here but
            ' still sets doComma.
            If SetImportance = rdoImportance.olImportanceHigh Then
                result = result + "set the importance to high"
            ElseIf SetImportance = rdoImportance.olImportanceNormal Then
                result = result + "set the importance to normal"
            ElseIf SetImportance = rdoImportance.olImportanceLow Then
                result = result + "set the importance to low"
            End If
            doComma = True
        End If
        If FlagStatusWanted Then
            If doComma Then
                result = result + " and "
            End If
            If FlagStatus = 0 Then
                result = result + "clear the email status flag"
            ElseIf FlagStatus = 1 Then
                result = result + "mark the email flag as complete"
            ElseIf FlagStatus = 2 Then
                result = result + "mark the email flag"
            End If
            doComma = True
        End If
        If FlagDueDateWanted Then
            If doComma Then
                result = result + " and "
            End If
            If FlagDueDateAgeUnits = DateInterval.Minute Then
                If FlagDueDateAge = 1 Then
                    result = result + "set the email flag due date to 1 minute in the future"
                Else
                    result = result + "set the email flag due date to " & CStr(FlagDueDateAge) & " minutes in the future"
                End If
            ElseIf FlagDueDateAgeUnits = DateInterval.Hour Then
                If FlagDueDateAge = 1 Then
                    result = result + "set the email flag due date to 1 hour in the future"
                Else
                    result = result + "set the email flag due date to " & CStr(FlagDueDateAge) & " hours in the future"
                End If
            ElseIf FlagDueDateAgeUnits = DateInterval.Day Then
                If FlagDueDateAge = 1 Then
                    result = result + "set the email flag due date to 1 day in the future"
                Else
                    result = result + "set the email flag due date to " & CStr(FlagDueDateAge) & " days in the future"
                End If
            ElseIf FlagDueDateAgeUnits = DateInterval.Month Then
                If FlagDueDateAge = 1 Then
                    result = result + "set the email flag due date to 1 month in the future"
                Else
                    result = result + "set the email flag due date to " & CStr(FlagDueDateAge) & " months in the future"
                End If
            Else
                result = result + "set the email flag due date to " & CStr(FlagDueDateAge) & " " & CStr(FlagDueDateAgeUnits) & "(s) in the future"
            End If
            doComma = True
        End If
        If ModifySubjectWanted Then
            If doComma Then
                result = result & " and "
            End If
            Select Case ModifySubject
                Case 0
                    result = result + "replace email subject with " + ModifySubjectText
                    doComma = True
                Case 1
                    result = result + "add prefix to email subject using " + ModifySubjectText
                    doComma = True
                Case 2
                    result = result + "add suffix to email subject using " + ModifySubjectText
                    doComma = True
            End Select
        End If
        If CopyToFoldersWanted Then
            Dim actionCopyToFolders As CRDOFolders = CopyToFolders
            Dim actionCRDOFolder As CRDOFolder
            If doComma Then
                result = result & " and "
            End If
            If actionCopyToFolders.Count > 0 Then
                result = result & "copy to "
            End If
            ' Folders are separated by "; " and prefixed once with "copy to ". Example: folders
            ' "A" and "B" give "copy to A; B".
            For j As Integer = 0 To actionCopyToFolders.Count - 1
                If j > 0 Then
                    result = result & "; "
                End If
                actionCRDOFolder = actionCopyToFolders.Item(j)
                If fullPathNamesWanted Then
                    result = result & actionCRDOFolder.FullPathName
                    doComma = True
                Else
                    result = result + actionCRDOFolder.Name
                    doComma = True
                End If
                actionCRDOFolder = Nothing
            Next
            actionCopyToFolders = Nothing
        End If
        If MoveToFoldersWanted Then
            Dim actionMoveToFolders As CRDOFolders = MoveToFolders
            Dim actionCRDOFolder As CRDOFolder
            If doComma Then
                result = result & " and "
            End If
            If actionMoveToFolders.Count > 0 Then
                result = result + "move to "
            End If
            For j As Integer = 0 To actionMoveToFolders.Count - 1
                If j > 0 Then
                    result = result & "; "
                End If
                actionCRDOFolder = actionMoveToFolders.Item(j)
                If fullPathNamesWanted Then
                    result = result + actionCRDOFolder.FullPathName
                    doComma = True
                Else
                    result = result + actionCRDOFolder.Name
                    doComma = True
                End If
                actionCRDOFolder = Nothing
            Next
            actionMoveToFolders = Nothing
        End If
        If PromptForFolderWanted Then
            If doComma Then
                result = result & " and "
            End If
            result = result + "prompt for a folder"
            doComma = True
        End If
        If ForwardWanted Then
            If doComma Then
                result = result & " and "
            End If
            ' AsAList joins only the To recipients with "; "; CC and BCC are not described.
            result = result + "forward the item to " + m_actionForwardTo.AsAList("; ")
            doComma = True
        End If
        If ForwardAsAttachmentWanted Then
            If doComma Then
                result = result & " and "
            End If
            result = result + "forward the item as an attachment to " + m_actionForwardAsAttachmentTo.AsAList("; ")
            doComma = True
        End If
        If ReplyWanted Then
            If doComma Then
                result = result & " and "
            End If
            result = result & "reply to the item"
            doComma = True
        End If
        If SendEmailWanted Then
            If doComma Then
                result = result & " and "
            End If
            result = result + "send email with subject " + SendEmailSubject
            doComma = True
        End If
        If DeleteWanted Then
            If doComma Then
                result = result & " and "
            End If
            result = result & "delete the item"
            doComma = True
        End If
        If PermanentlyDeleteWanted Then
            If doComma Then
                result = result & " and "
            End If
            result = result & "permanently delete the item"
            doComma = True
        End If
        Return result
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.CActions.AsText")

    End Function

    ''' <summary>
    ''' Each check runs only while result is still False, so the first relevant action decides and
    ''' later checks, including their reads from the mail, are skipped. Move, prompt, delete,
    ''' forward, reply, send, due date, notification and subject count whenever wanted. Copy,
    ''' category, clear, read state, importance and flag status count only when the mail differs
    ''' from the target. On error it returns True, so the actions still run when state cannot be
    ''' read; lastLineNumber names the last step reached.
    ''' </summary>
    Public Function AnyActionsToPerform(ByVal myRDOMail As RDOMail) As Boolean
        ' True if one or more of the actions are relevant to the current mail item
        On Error GoTo ErrorHandler
        Dim result As Boolean = False
        Dim lastLineNumber As Integer = 2

        Dim MyCategory As String
        If CopyToFoldersWanted And result = False Then
            ' Copy is relevant only when no destination folder holds an item with the same
            ' subject. A match in any one folder makes the copy count as irrelevant.
            If Not AlreadyExistsInAnyFolders(myRDOMail, CopyToFolders) Then
                result = True
            End If
        End If

        lastLineNumber = 4
        If MoveToFoldersWanted And result = False Then
            result = True
        End If

        lastLineNumber = 6
        If PromptForFolderWanted And result = False Then
            result = True
        End If

        lastLineNumber = 8
        If DeleteWanted And result = False Then
            result = True
        End If

        lastLineNumber = 10
        If PermanentlyDeleteWanted And result = False Then
            result = True
        End If

        lastLineNumber = 12
        If ForwardWanted And result = False Then
            result = True
        End If

        lastLineNumber = 14
        If ForwardAsAttachmentWanted And result = False Then
            result = True
        End If

        lastLineNumber = 15
        If SendEmailWanted And result = False Then
            result = True
        End If

        lastLineNumber = 16
        If ReplyWanted And result = False Then
            result = True
        End If

        lastLineNumber = 18
        If CategoryChangeWanted And result = False Then
            result = True
            MyCategory = myRDOMail.Categories
            If MyCategory IsNot Nothing Then
                If MyCategory.Contains(CategoryName) Then
                    result = False
                End If
            End If
        End If
        lastLineNumber = 20
        If ClearAllCategoriesWanted And result = False Then
            MyCategory = myRDOMail.Categories
            If MyCategory IsNot Nothing Then
                ' Only a non-empty category string makes clearing relevant; an empty or Nothing
                ' string leaves result False.
                If MyCategory <> "" Then

                    result = True
                End If
            End If

        End If


        lastLineNumber = 22
        If MarkAsUnreadWanted And result = False Then
            If MarkAsUnreadValue Then
                ' Relevant only when the current state differs from the target. Example: target
                ' unread with a mail already unread adds nothing.
                If myRDOMail.UnRead = False Then
                    result = True
                End If
            Else
                If myRDOMail.UnRead Then
                    result = True
                End If
            End If
        End If

        lastLineNumber = 24
        If SetImportanceWanted And result = False Then
            Dim MyImportance As Redemption.rdoImportance = myRDOMail.Importance
            If SetImportance <> MyImportance Then
                result = True
            End If
        End If
        lastLineNumber = 26
        If FlagStatusWanted And result = False Then
            ' The mail's status is read as CTimedRuleCondition.FlagStatusValue and compared with
            ' the stored integer.
            Dim myStatus As CTimedRuleCondition.FlagStatusValue = myRDOMail.FlagStatus
            If FlagStatus <> myStatus Then
                result = True
            End If
        End If

        lastLineNumber = 28
        If FlagDueDateWanted And result = False Then
            result = True
        End If
        If SendEmailWanted And result = False Then
            result = True
        End If


        lastLineNumber = 30
        If NotificationWanted And result = False Then
            result = True
        End If

        If ModifySubjectWanted And result = False Then
            result = True
        End If
        Return result
ErrorHandler:
        Dim errText As String = "Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRule.CActions.AnyActionsToPerform")
        Return True
    End Function

    ''' <summary>
    ''' Stops at the first folder that reports a match. An empty list returns False, and so does an
    ''' error, after its message.
    ''' </summary>
    Private Function AlreadyExistsInAnyFolders(ByVal myRDOMail As RDOMail, ByVal copyToFolders As CRDOFolders) As Boolean
        ' True if one or more of the folders pointed to contains a similar item
        On Error GoTo ErrorHandler

        Dim existsInFolder As Boolean = False
        AlreadyExistsInAnyFolders = False
        For j As Integer = 0 To copyToFolders.Count - 1
            Dim copyToFolder As CRDOFolder = copyToFolders.Item(j)
            existsInFolder = AlreadyExistsInFolder(myRDOMail, copyToFolder)
            If existsInFolder Then
                copyToFolder = Nothing
                Exit For
            End If
        Next
        Return existsInFolder
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRuleAction.AlreadyExistsInAnyFolders")
        Return False
    End Function
    ''' <summary>
    ''' Looks for any item in the folder whose subject equals the mail's, using a SQL query on the
    ''' folder's MAPI table. Creation time plays no part in the match. A folder that cannot be
    ''' fetched counts as no match, and so does an error, after its message.
    ''' </summary>
    Private Function AlreadyExistsInFolder(ByVal myRDOMail As RDOMail, ByVal copyToFolder As CRDOFolder) As Boolean
        ' True if folder pointed to contains an item with the same subject
        On Error GoTo ErrorHandler
        Dim myRDOSession As RDOSession
        Dim foundIt As Boolean = False
        myRDOSession = myRDOMail.Session
        Dim myRdoFolder As RDOFolder = copyToFolder.FetchRDOFolder(myRDOSession)
        If myRdoFolder IsNot Nothing Then

            ' CreationTime is not compatible in Sql.  Cannot seem to use DateTime that way.  May work by using the TargetTime and making it Startdate

            Dim oTable As Redemption.MAPITable = myRdoFolder.Items.MAPITable
            Dim MyTime As Date = myRDOMail.CreationTime
            MyTime = MyTime.AddMinutes(1)

            ' Exact equality on the escaped subject. Example: the subject "Bob's *plan*" is
            ' queried as 'Bob''s plan'. EntryID and CreationTime are selected, and CreationTime is
            ' used only for the log.
            Dim mySQL As String = "SELECT EntryID, CreationTime, Subject FROM Folder WHERE " &
                "Subject = '" + MakeSQLSafe(myRDOMail.Subject) + "'"
            Dim myRDOTable As Object

            ' ExecSQL returns a late-bound table. Any record count above zero counts as a match,
            ' however many duplicates there are.
            myRDOTable = oTable.ExecSQL(mySQL)
            SharedGlobals.WriteToLog("AlreadyExistsInFolder", "Found " & myRDOTable.RecordCount & " emails via ExecSQL: " & mySQL)
            If myRDOTable.RecordCount > 0 Then
                SharedGlobals.WriteToLog("Execute", "Subject: " & myRDOTable.Fields("Subject").Value)
                SharedGlobals.WriteToLog("Execute", "CreationTime: " & myRDOTable.Fields("CreationTime").Value)
                foundIt = True

            End If
            myRDOTable = Nothing


        End If
        Return foundIt
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRuleAction.AlreadyExistsInFolder")
        Return False
    End Function
    ''' <summary>
    ''' Doubles single quotes so the subject stays one SQL string literal, and removes asterisks. A
    ''' Nothing input becomes an empty string.
    ''' </summary>
    Private Function MakeSQLSafe(ByVal mySQLText As String) As String
        If mySQLText IsNot Nothing Then
            Return mySQLText.Replace("*", "").Replace("'", "''")
        Else
            Return ""
        End If

    End Function

    Public Function ReplaceKeywords(ByVal myRDOEmail As RDOMail, ByVal KeyWordText As String, Optional TargetTime As DateTime = Nothing) As String
        ' Keywords are enclosed in <diamond brackets>
        '<sender name>
        '<sender address>
        '<to name>
        '<to address>
        '<Sent on behalf of name>
        '<SentOn behalf of address>
        '<subject>
        Dim maxLength As Integer
        ' Set before On Error, so the handler can return the text with every replacement made up
        ' to the failure.
        Dim returnStr As String = KeyWordText
        On Error GoTo ErrorHandler
        Dim lastLineNumber As Integer = 0
        ' BoundaryLength caps the joined To lists below and defaults to 60, the same setting
        ' CorrectLength reads.
        maxLength = GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "BoundaryLength", 60)
        Dim ReplacementText As String = ""
        Dim splitText() As String
        Dim sentToaddressStr As String

        Dim senderName As String
        Dim senderAddress As String


        lastLineNumber = 2

        lastLineNumber = 4

        lastLineNumber = 6
        Dim DateFormat As String
        Dim DateTarget As DateTime

        Dim NoKeyWordLeft As Boolean = False
        ' Date-Time keywords
        Dim CounterStart As Integer
        Dim TextBetween As String
        Dim sTempResult As String
        While NoKeyWordLeft = False
            ' Each pass takes the first token starting "<received date" up to its ">". It
            ' formats the date and replaces every copy of that exact token text. The loop ends
            ' when no such token is left, or the first one has no ">" and stays as it is, so
            ' tokens with different formats are handled one per pass. A token reads "<received
            ' date;format>". Without a ";" the format is empty and the general date format is
            ' used.
            If returnStr.IndexOf("<received date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                CounterStart = returnStr.IndexOf("<received date", StringComparison.InvariantCultureIgnoreCase)
                TextBetween = returnStr.Substring(CounterStart, returnStr.Length - CounterStart)
                If TextBetween.IndexOf(">") < 0 Then Exit While
                TextBetween = TextBetween.Substring(0, TextBetween.IndexOf(">") + 1)

                ' GetDateTimeFormat takes the part after ";" without the closing ">". Example:
                ' "<received date;HH:mm>" yields the format "HH:mm".
                DateFormat = GetDateTimeFormat(TextBetween)
                If myRDOEmail IsNot Nothing Then
                    DateTarget = myRDOEmail.ReceivedTime
                    WriteToLog("ReplaceKeywords", "Replacement Date: " & DateTarget.ToString(DateFormat))
                    If DateTarget.Year = 4501 Then ' If Received Date is empty use the SentOn date
                        DateTarget = myRDOEmail.SentOn
                        WriteToLog("ReplaceKeywords", "New Replacement Date: " & DateTarget.ToString(DateFormat))
                    End If

                Else
                    ' Without a mail, TargetTime is used. When the caller omits it, that is the
                    ' default DateTime value, and the other date loops do the same.
                    DateTarget = TargetTime
                End If
                sTempResult = DateTarget.ToString(DateFormat)
                ' Slashes and colons in the formatted value become hyphens. Example: the format
                ' "HH:mm" at 14:05 gives "14-05".
                sTempResult = Replace(sTempResult, "/", "-")
                sTempResult = Replace(sTempResult, ":", "-")
                ' Replace with CompareMethod.Text replaces every copy of the exact token text,
                ' regardless of case, so repeated tokens take a single pass.
                returnStr = Replace(returnStr, TextBetween, sTempResult, , , CompareMethod.Text)
            Else
                NoKeyWordLeft = True
            End If
        End While
        lastLineNumber = 8
        NoKeyWordLeft = False

        ' Same scheme as the received date loop, reading SentOn with CreationTime as the fallback.
        ' NoKeyWordLeft was reset, so this loop runs even if the previous loop left early through
        ' Exit While.
        While NoKeyWordLeft = False
            If returnStr.IndexOf("<client submit date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                CounterStart = returnStr.IndexOf("<client submit date", StringComparison.InvariantCultureIgnoreCase)
                TextBetween = returnStr.Substring(CounterStart, returnStr.Length - CounterStart)
                If TextBetween.IndexOf(">") < 0 Then Exit While
                TextBetween = TextBetween.Substring(0, TextBetween.IndexOf(">") + 1)

                DateFormat = GetDateTimeFormat(TextBetween)
                If myRDOEmail IsNot Nothing Then
                    DateTarget = myRDOEmail.SentOn
                    WriteToLog("ReplaceKeywords", "Replacement Date: " & DateTarget.ToString(DateFormat))
                    If DateTarget.Year = 4501 Then ' If Sent Date is empty use the CreationTime
                        DateTarget = myRDOEmail.CreationTime
                        WriteToLog("ReplaceKeywords", "New Replacement Date: " & DateTarget.ToString(DateFormat))
                    End If
                Else
                    DateTarget = TargetTime
                End If
                sTempResult = DateTarget.ToString(DateFormat)
                sTempResult = Replace(sTempResult, "/", "-")
                sTempResult = Replace(sTempResult, ":", "-")

                returnStr = Replace(returnStr, TextBetween, sTempResult, , , CompareMethod.Text)
            Else
                NoKeyWordLeft = True

            End If
        End While

        lastLineNumber = 10
        NoKeyWordLeft = False

        While NoKeyWordLeft = False
            ' The today date ignores both the mail and TargetTime and always formats the current
            ' time.
            If returnStr.IndexOf("<today date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                CounterStart = returnStr.IndexOf("<today date", StringComparison.InvariantCultureIgnoreCase)
                TextBetween = returnStr.Substring(CounterStart, returnStr.Length - CounterStart)
                If TextBetween.IndexOf(">") < 0 Then Exit While
                TextBetween = TextBetween.Substring(0, TextBetween.IndexOf(">") + 1)

                DateFormat = GetDateTimeFormat(TextBetween)

                DateTarget = Date.Now
                WriteToLog("ReplaceKeywords", "Replacement Date: " & DateTarget.ToString(DateFormat))
                sTempResult = DateTarget.ToString(DateFormat)
                sTempResult = Replace(sTempResult, "/", "-")
                sTempResult = Replace(sTempResult, ":", "-")
                returnStr = Replace(returnStr, TextBetween, sTempResult, , , CompareMethod.Text)
            Else
                NoKeyWordLeft = True
            End If
        End While

        lastLineNumber = 12
        NoKeyWordLeft = False

        While NoKeyWordLeft = False
            If returnStr.IndexOf("<last modified date", StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                CounterStart = returnStr.IndexOf("<last modified date", StringComparison.InvariantCultureIgnoreCase)
                TextBetween = returnStr.Substring(CounterStart, returnStr.Length - CounterStart)
                If TextBetween.IndexOf(">") < 0 Then Exit While
                TextBetween = TextBetween.Substring(0, TextBetween.IndexOf(">") + 1)

                DateFormat = GetDateTimeFormat(TextBetween)
                If myRDOEmail IsNot Nothing Then
                    ' Unlike the other mail-based dates, the last modified date has no fallback
                    ' when the value is unset.
                    DateTarget = myRDOEmail.LastModificationTime
                Else
                    DateTarget = TargetTime
                End If
                WriteToLog("ReplaceKeywords", "Last Modified Date: " & DateTarget.ToString(DateFormat))
                sTempResult = DateTarget.ToString(DateFormat)
                sTempResult = Replace(sTempResult, "/", "-")
                sTempResult = Replace(sTempResult, ":", "-")
                returnStr = Replace(returnStr, TextBetween, sTempResult, , , CompareMethod.Text)
            Else
                NoKeyWordLeft = True
            End If
        End While

        lastLineNumber = 14
        ' Sender Name-------
        If myRDOEmail IsNot Nothing AndAlso InStr(1, returnStr, "<sender name>", CompareMethod.Text) Then
            senderName = myRDOEmail.SenderName
            WriteToLog("ReplaceKeywords", "Sender Name: " & senderName)
            returnStr = Replace(Expression:=returnStr, Find:="<sender name>", Replacement:=senderName, compare:=CompareMethod.Text)
        End If
        ' Sender Address-------
        If InStr(1, returnStr, "<sender address>", CompareMethod.Text) Then
            If myRDOEmail IsNot Nothing Then
                ' The SMTP address of the Sender entry is preferred, and the raw
                ' SenderEmailAddress is used when there is no Sender entry.
                If myRDOEmail.Sender IsNot Nothing Then
                    senderAddress = myRDOEmail.Sender.SMTPAddress
                Else
                    senderAddress = myRDOEmail.SenderEmailAddress
                End If
                WriteToLog("ReplaceKeywords", "Sender Address: " & senderAddress)
                returnStr = Replace(Expression:=returnStr, Find:="<sender address>", Replacement:=senderAddress, compare:=CompareMethod.Text)
            End If
        End If


        lastLineNumber = 16
        ' To Name-------
        If InStr(1, returnStr, "<to name>", CompareMethod.Text) Then
            If myRDOEmail IsNot Nothing Then
                sentToaddressStr = ""
                If myRDOEmail.To <> "" Then
                    sentToaddressStr = myRDOEmail.To
                    ' Names are joined until the next name would take the length to maxLength or
                    ' beyond; the first name is always kept, and the "; " separator is not
                    ' counted. Example with 60: names of 25, 25 and 15 characters keep the first
                    ' two, since 52 + 15 = 67 reaches the limit.
                    splitText = sentToaddressStr.Split(New String() {"; "}, StringSplitOptions.RemoveEmptyEntries)
                    sentToaddressStr = ""
                    For i As Integer = 0 To splitText.GetLength(0) - 1
                        If sentToaddressStr.Length = 0 Then
                            sentToaddressStr = splitText(i)
                        Else
                            If sentToaddressStr.Length + splitText(i).Length >= maxLength Then
                                Exit For
                            End If
                            sentToaddressStr = sentToaddressStr & "; " & splitText(i)
                        End If
                    Next
                End If
                WriteToLog("ReplaceKeywords", "To Name: " & sentToaddressStr)

                returnStr = Replace(Expression:=returnStr, Find:="<to name>", Replacement:=sentToaddressStr, compare:=CompareMethod.Text)
            End If
        End If

        lastLineNumber = 18
        ' To address-------
        If InStr(1, returnStr, "<to address>", CompareMethod.Text) Then
            If myRDOEmail IsNot Nothing Then
                sentToaddressStr = ""
                Dim recipients As Redemption.RDORecipients
                ' Addresses are taken from every recipient, not only the To entries, but only when
                ' the To line is not empty. The same length rule applies as for names.
                If myRDOEmail.To <> "" Then
                    recipients = myRDOEmail.Recipients
                    sentToaddressStr = ""
                    For i As Integer = 1 To recipients.Count
                        If sentToaddressStr.Length = 0 Then
                            sentToaddressStr = recipients.Item(i).SMTPAddress
                        Else
                            Dim newAddress As String = recipients.Item(i).SMTPAddress
                            If sentToaddressStr.Length + newAddress.Length >= maxLength Then
                                Exit For
                            End If
                            sentToaddressStr = sentToaddressStr & "; " & newAddress
                        End If
                    Next
                End If
                WriteToLog("ReplaceKeywords", "To Address: " & sentToaddressStr)

                returnStr = Replace(Expression:=returnStr, Find:="<to address>", Replacement:=sentToaddressStr, compare:=CompareMethod.Text)
            End If
        End If

        lastLineNumber = 20
        ' Sent on behalf of name-------

        If InStr(1, returnStr, "<sent on behalf of name>", CompareMethod.Text) Then
            If myRDOEmail IsNot Nothing Then
                sentToaddressStr = ""
                ' The on-behalf-of values are read only when the To line is not empty; otherwise
                ' the token becomes an empty string.
                If myRDOEmail.To <> "" Then
                    sentToaddressStr = myRDOEmail.SentOnBehalfOf.Name
                End If
                WriteToLog("ReplaceKeywords", "Sent On Behalf Of Name: " & sentToaddressStr)
                returnStr = Replace(Expression:=returnStr, Find:="<sent on behalf of name>", Replacement:=sentToaddressStr, compare:=CompareMethod.Text)
            End If
        End If
        lastLineNumber = 22
        ' Sent on behalf of address-------
        If InStr(1, returnStr, "<sent on behalf of address>", CompareMethod.Text) Then
            If myRDOEmail IsNot Nothing Then
                sentToaddressStr = ""
                If myRDOEmail.To <> "" Then
                    sentToaddressStr = myRDOEmail.SentOnBehalfOf.SMTPAddress
                End If
                WriteToLog("ReplaceKeywords", "Sent On Behalf Of Address: " & sentToaddressStr)

                returnStr = Replace(Expression:=returnStr, Find:="<sent on behalf of address>", Replacement:=sentToaddressStr, compare:=CompareMethod.Text)
            End If
        End If


        lastLineNumber = 24
        ' Subject------

        If InStr(1, returnStr, "<subject>", CompareMethod.Text) Then
            If myRDOEmail IsNot Nothing Then
                Dim theSubjOrSubject As String = myRDOEmail.Subject

                lastLineNumber = 26

                ' An empty subject is shown as "[No Subject]" so the text never contains a blank
                ' gap at that point.
                If theSubjOrSubject = "" Then

                    theSubjOrSubject = "[No Subject]"

                End If
                WriteToLog("ReplaceKeywords", "Subject: " & theSubjOrSubject)
                returnStr = Replace(Expression:=returnStr, Find:="<subject>", Replacement:=theSubjOrSubject, compare:=CompareMethod.Text)
            End If
        End If

        'ConversationTopic(R)
        'Returns A conversation topic for the Post. This property can be a string of 256 characters.

        If InStr(1, returnStr, "<conversation topic>", CompareMethod.Text) Then
            If myRDOEmail IsNot Nothing Then
                lastLineNumber = 28
                Dim theSubjOrSubject As String = myRDOEmail.ConversationTopic
                If theSubjOrSubject = "" Then

                    theSubjOrSubject = "[No Subject]"

                End If
                returnStr = Replace(Expression:=returnStr, Find:="<conversation topic>", Replacement:=theSubjOrSubject, compare:=CompareMethod.Text)
            End If
        End If

        lastLineNumber = 30
        If InStr(1, returnStr, "<last modified name>", CompareMethod.Text) Then
            If myRDOEmail IsNot Nothing Then
                ' Reads one MAPI property of the mail through a COM helper created by its ProgID.
                ' The tag value is passed as it stands.
                Dim mapiUtils As Object = CreateObject("SSOutlook.SSMAPIUtils")
                Dim ulPropTag As Integer = 16378
                Dim lastModifiedName As String = mapiUtils.HrGetOneProp(myRDOEmail, ulPropTag)
                WriteToLog("ReplaceKeywords", "Last Modified Name: " & lastModifiedName)
                returnStr = Replace(Expression:=returnStr, Find:="<last modified name>", Replacement:=lastModifiedName, compare:=CompareMethod.Text)

            End If
        End If

        Return returnStr
ErrorHandler:
        Dim errText As String = "Error occurred. lastLineNumber = " & lastLineNumber & " Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.ReplaceKeywords")
        ' The error path returns the partly replaced text, so tokens later in the sequence stay
        ' unreplaced.
        Return returnStr

    End Function

    ''' <summary>
    ''' Splits the token on ";". Exactly two parts yield the second part minus its last character,
    ''' the closing "&gt;". A token with no ";", or with more than one, yields an empty format,
    ''' which DateTime.ToString treats as the general format.
    ''' </summary>
    Private Function GetDateTimeFormat(ByVal SorceText As String) As String
        Dim DateFormat As String = String.Empty
        Dim ConvertText As String() = SorceText.Split(";")
        If ConvertText.GetLength(0) = 2 Then
            DateFormat = ConvertText(1).Substring(0, ConvertText(1).Length - 1)
        Else
            DateFormat = String.Empty
        End If
        Return DateFormat
    End Function

    ''' <summary>
    ''' Puts text or RTF at the top of a mail's body through its Word editor, then sends the mail
    ''' and blocks until the send has been tried. The mail is myMail when given, otherwise the
    ''' Outlook item with myRDOMail's entry ID, which must already be saved. A plain-format item
    ''' receives the text argument and any other format the RTF argument. It always returns True,
    ''' even after showing an error message.
    ''' </summary>
    Private Function TextInsert(ByVal myRDOMail As RDOMail, ByVal textToInsert As String, ByVal rtfToInsert As String,
                                ByVal AdoptFont As Boolean, ByVal myMail As MailItem) As Boolean
        On Error GoTo ErrorHandler
        Dim insp As Inspector
        Dim formatStyleWanted As OlBodyFormat = OlBodyFormat.olFormatRichText
        Dim wdDoc As Word.Document

        Dim Mail As MailItem
        If Not myMail Is Nothing Then
            Mail = myMail
        Else
            Mail = SharedGlobals.m_engine.olApp.GetNamespace("MAPI").GetItemFromID(myRDOMail.EntryID)
        End If

        insp = Mail.GetInspector
        ' WordEditor is requested before the inspector is tested for Nothing below.
        wdDoc = CType(insp.WordEditor(), Word.Document)
        If Not insp Is Nothing Then
            ' Every body format but plain, HTML included, keeps the rich-text path.
            ' InsertTextAtStart therefore only ever receives plain or rich text from here.
            If insp.CurrentItem.BodyFormat = OlBodyFormat.olFormatPlain Then formatStyleWanted = OlBodyFormat.olFormatPlain
            Err.Clear()


            InsertTextAtStart(insp, textToInsert, rtfToInsert, formatStyleWanted, wdDoc, AdoptFont)

            ' Closing with olSave writes the pasted body into the item before the timer reads and
            ' sends it.
            insp.Close(OlInspectorClose.olSave)
            CYSUtil.YSUtil_DestroyComObject(insp)

            ' the timer sends the email
            m_SendEmailItem = Mail
            m_WaitForSendEmail = True
            StartTimer()

            insp = Nothing

        End If
        ' Wait while the timer sends the email, otherwise the RTF or Text may not be picked up and used.
        Mail = Nothing
        ' Only SendEmailTimer_TimerTick clears this flag, on both its success and failure paths.
        ' DoEvents keeps messages flowing while this loop waits, so the tick can be dispatched.
        While m_WaitForSendEmail = True
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(10)
        End While


        Return True

ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.TextInsert")
        Return True
    End Function

    ''' <summary>
    ''' Pastes content at position 0 of the Word document through the clipboard, saving and then
    ''' restoring whatever text-like data the clipboard held. The paste follows formatStyleWanted:
    ''' plain text, a default paste with a fallback for unspecified, or RTF with its original or the
    ''' surrounding formatting chosen by ClearFormat. lastLineNumber tags the step for the error
    ''' message. Returns True on success and False after an error message.
    ''' </summary>
    Public Function InsertTextAtStart(ByRef insp As Inspector, ByVal textToInsert As String, ByVal rtfToInsert As String,
                                      ByVal formatStyleWanted As OlBodyFormat, ByVal myWordDoc As Word.Document,
                                      ByVal ClearFormat As Boolean) As Boolean

        Const MODULE_NAME As String = "CInspectorText.InsertTextAtStart"

        On Error GoTo ErrorHandler
        Dim startRange As Word.Range
        Dim result As Boolean = False
        Dim lastLineNumber As Long = 2

        lastLineNumber = 4

        startRange = myWordDoc.Range(0, 0)

        lastLineNumber = 6
        startRange.Select()

        lastLineNumber = 8
        Dim containsNative As Boolean = False
        Dim priorData As String = ""
        Dim priorFormat As String = DataFormats.UnicodeText
        ' Only the first format found in this order is kept: HTML, RTF, string, text, Unicode
        ' text, OEM text. Other data on the clipboard is lost when it is cleared below.
        If System.Windows.Forms.Clipboard.ContainsData(System.Windows.Forms.DataFormats.Html) Then
            priorFormat = DataFormats.Html
            containsNative = True
        ElseIf Clipboard.ContainsData(DataFormats.Rtf) Then
            priorFormat = DataFormats.Rtf
            containsNative = True
        ElseIf Clipboard.ContainsData(DataFormats.StringFormat) Then
            priorFormat = DataFormats.StringFormat
            containsNative = True
        ElseIf Clipboard.ContainsData(DataFormats.Text) Then
            priorFormat = DataFormats.Text
            containsNative = True
        ElseIf Clipboard.ContainsData(DataFormats.UnicodeText) Then
            priorFormat = DataFormats.UnicodeText
            containsNative = True
        ElseIf Clipboard.ContainsData(DataFormats.OemText) Then
            priorFormat = DataFormats.OemText
            containsNative = True
        End If

        If containsNative Then
            lastLineNumber = 10
            ' GetData returns an Object that is stored as a String, and that string is what is
            ' restored afterwards.
            priorData = System.Windows.Forms.Clipboard.GetData(priorFormat)
        End If
        lastLineNumber = 12
        System.Windows.Forms.Clipboard.Clear()

        'ISS-7956  overlay problem
        If formatStyleWanted = OlBodyFormat.olFormatPlain Then

            lastLineNumber = 121
            System.Windows.Forms.Clipboard.SetData(DataFormats.Text, textToInsert)
            lastLineNumber = 122
            startRange.Paste()

        ElseIf formatStyleWanted = OlBodyFormat.olFormatUnspecified Then
            lastLineNumber = 123
            System.Windows.Forms.Clipboard.SetData(DataFormats.Text, textToInsert)

            lastLineNumber = 124
            ' On Error Resume Next stays in effect for the rest of this call, so later failures on
            ' this path are skipped rather than sent to the handler.
            On Error Resume Next
            Err.Clear()
            startRange.PasteAndFormat(Word.WdRecoveryType.wdPasteDefault)
            If Err.Number <> 0 Then
                startRange.Paste()
                Err.Clear()
            End If
            ' SendKeys sends the key to whichever window has focus at that moment.
            SendKeys.Send("{END}")
        Else

            lastLineNumber = 125
            System.Windows.Forms.Clipboard.SetData(DataFormats.Rtf, rtfToInsert)
            lastLineNumber = 126

            ' TextInsert passes its AdoptFont here. True, from ReplyToTheEmail, pastes with the
            ' reply's surrounding formatting; False, from SendEmail and ForwardEmailAsAttachment,
            ' keeps the RTF's own formatting.
            If ClearFormat = False Then
                startRange.PasteAndFormat(Word.WdRecoveryType.wdFormatOriginalFormatting)
            Else
                startRange.PasteAndFormat(Word.WdRecoveryType.wdFormatSurroundingFormattingWithEmphasis)
            End If
        End If


        lastLineNumber = 14
        ' An empty saved value means nothing is restored, so the clipboard is left holding the
        ' inserted content.
        If priorData <> "" Then
            System.Windows.Forms.Clipboard.SetData(priorFormat, priorData)
        End If

        'ISS-7956  overlay problem
        startRange.MoveStart() 'end the selection, or it overlays the next entry

        System.Windows.Forms.Application.DoEvents()
        Thread.Sleep(10)
        startRange = Nothing
        myWordDoc = Nothing
        result = True
        InsertTextAtStart = result
        Exit Function
ErrorHandler:
        Dim errText As String = "Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, MODULE_NAME)
        InsertTextAtStart = result

    End Function
    ''' <summary>
    ''' Runs once per queued item: the timer is stopped first, so a slow send cannot raise a second
    ''' tick for the same item. After short pauses with message pumping, it sends the late-bound
    ''' item and clears the wait flag, which ends TextInsert's loop. The Catch clears both fields
    ''' too, so a failed send still releases the waiting caller.
    ''' </summary>
    Private Sub SendEmailTimer_TimerTick() Handles m_SendEmailTimer.TimerTick
        Try
            m_SendEmailTimer.StopTimer()

            Dim myBody As String = m_SendEmailItem.Body
            Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(100)
            m_SendEmailItem.Send()

            m_WaitForSendEmail = False
            m_SendEmailItem = Nothing
            myBody = Nothing
        Catch ex As System.Exception
            m_SendEmailItem = Nothing
            m_WaitForSendEmail = False
            Dim errText As String = "Error occurred.  Reason: " & ex.Message
            YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.SendEmailTimer")
        End Try
    End Sub
    ''' <summary>
    ''' Creates the timer on first use and restarts it with Interval 1000 on every call. TextInsert
    ''' makes exactly one start for each item it queues.
    ''' </summary>
    Public Function StartTimer() As Boolean
        On Error GoTo ErrorHandler

        If m_SendEmailTimer Is Nothing Then
            m_SendEmailTimer = New COutlookTimer
            m_SendEmailTimer.CallerSection = "TimedEmailOrganizer"
            m_SendEmailTimer.CallerFriendlyName = "Timed Email Organizer"
        End If

        m_SendEmailTimer.Interval = 1000
        m_SendEmailTimer.StartTimer()

        Return True
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxStyle.OkOnly, "TimedEmailOrganizer.StartTimer")
        Return False
    End Function

    ''' <summary>
    ''' Kept as a field with WithEvents so its FoldersChosen event reaches the handler below while
    ''' ShowIt runs.
    ''' </summary>
    Private WithEvents m_frmChooseOutlookFoldersWithHistory As frmChooseOutlookFoldersWithHistory

    ''' <summary>
    ''' Shows the history folder form seeded with myRDOFolders and returns the folders left in the
    ''' form's folderList, but only if FoldersChosen fired; otherwise it returns Nothing. The seed
    ''' list is keyed "EntryId:StoreId", so a repeated folder raises a duplicate-key error, which
    ''' reaches the handler and also yields Nothing. Returned entries carry only name, entry ID and
    ''' store ID. After a normal pass the form is terminated and released, so the next call creates
    ''' a new one.
    ''' </summary>
    Private Function PickOutlookFoldersWithHistory(ByRef myRDOSession As RDOSession, ByRef olApp As Microsoft.Office.Interop.Outlook.Application, ByRef showSingleFolderWanted As Boolean, ByVal myRDOFolders As CRDOFolders, ByVal mainCaption As String, ByVal labelCaption As String) As CRDOFolders
        Dim lastLineNumber As Integer
        Dim returnCRDOFolders As New CRDOFolders
        Dim returnCRDOFolder As New CRDOFolder
        Dim folderList As New Dictionary(Of String, ElnetoShared.CFolder)
        On Error GoTo ErrorHandler

        m_userChoosingFolder = False
        lastLineNumber = 2
        Dim aCFolder As ElnetoShared.CFolder
        For j As Integer = 0 To myRDOFolders.Count - 1
            aCFolder = New ElnetoShared.CFolder
            aCFolder.Name = myRDOFolders(j).Name
            aCFolder.EntryId = myRDOFolders(j).EntryId
            aCFolder.StoreId = myRDOFolders(j).StoreId
            folderList.Add(aCFolder.EntryId & ":" & aCFolder.StoreId, aCFolder)
        Next

        lastLineNumber = 4
        If m_frmChooseOutlookFoldersWithHistory Is Nothing Then
            m_frmChooseOutlookFoldersWithHistory = New frmChooseOutlookFoldersWithHistory
        End If
        m_frmChooseOutlookFoldersWithHistory.Application = olApp
        m_frmChooseOutlookFoldersWithHistory.SingleFolderOnly = showSingleFolderWanted
        m_frmChooseOutlookFoldersWithHistory.folderList = folderList
        m_frmChooseOutlookFoldersWithHistory.RDOSession = myRDOSession
        m_frmChooseOutlookFoldersWithHistory.MainLabel = mainCaption & labelCaption
        lastLineNumber = 6

        ' The selection is read from the form's folderList once ShowIt has returned.
        m_frmChooseOutlookFoldersWithHistory.ShowIt()

        For Each kvp As KeyValuePair(Of String, ElnetoShared.CFolder) In m_frmChooseOutlookFoldersWithHistory.folderList
            returnCRDOFolder = New CRDOFolder
            returnCRDOFolder.Name = kvp.Value.Name
            returnCRDOFolder.EntryId = kvp.Value.EntryId
            returnCRDOFolder.StoreId = kvp.Value.StoreId
            returnCRDOFolders.Add(returnCRDOFolder)
            returnCRDOFolder = Nothing
        Next
        lastLineNumber = 8
        ' Without a FoldersChosen event during ShowIt, the folders built above are dropped and the
        ' caller treats the result as a cancel.
        If m_userChoosingFolder Then
            PickOutlookFoldersWithHistory = returnCRDOFolders
        Else
            PickOutlookFoldersWithHistory = Nothing
        End If
        m_frmChooseOutlookFoldersWithHistory.Terminate()
        m_frmChooseOutlookFoldersWithHistory = Nothing
        Exit Function

ErrorHandler:
        Dim errText As String = "Error occurred at line " & lastLineNumber & ".  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.PickOutlookFoldersWithHistory")

    End Function

    ''' <summary>
    ''' The dictionary passed by the event is not used. Only the flag is set, and the selection is
    ''' read from the form's folderList afterwards.
    ''' </summary>
    Private Sub m_frmChooseOutlookFoldersWithHistory_FoldersChosen(ByRef foldersSelected As Dictionary(Of String, CFolder)) Handles m_frmChooseOutlookFoldersWithHistory.FoldersChosen
        On Error GoTo ErrorHandler
        m_userChoosingFolder = True
        Exit Sub
ErrorHandler:
        Dim errText As String = "Error occurred.  Reason: " & Err.Description
        YSUtil_MsgBox(errText, MsgBoxResult.Ok, "TimedEmailOrganizer.FoldersChosen")
    End Sub


End Class
