' Holds an ordered list of timed rules, loads it from and saves it to a per-profile XML file, and
' runs all rules on a worker thread. Load builds the file path, and LoadXMLFile parses the file
' through LoadXML_Rules, whose typed GetXnode helpers turn absent or unreadable elements into
' defaults. CheckAndFixFolder re-resolves each stored folder by its path and marks the file for
' rewriting when its ids have changed. After loading, the list is sorted by execution order with
' CSortComparer, and Save renumbers rule ids in list order before writing. ExecuteAllRules hands
' the list to a TimedRulesProcessing instance on a separate thread, keeps the message loop running
' until that thread finishes, relays its progress event, and saves if processing asked for it.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Text
Imports System.IO
Imports VB = Microsoft.VisualBasic
Public Class CTimedRules
	
	'local variable to hold collection
	Private WithEvents m_timedRules As ArrayList
    ''' <summary>
    ''' Distinct monitored folders across all loaded rules, filled by LoadXML_Rules and returned by
    ''' Folders; nothing in this class clears it, so a second load adds to it.
    ''' </summary>
    Private m_uniqueFoldersList As CRDOFolders
    Private m_anyRulesRequirePromptForFolder As Boolean
	''' <summary>
	''' Worker thread that ExecuteAllRules starts to run DoRulesProcessing.
	''' </summary>
	Private _ProcessThread As System.Threading.Thread
    Private WithEvents _TimedRulesProcess As TimedRulesProcessing
    ''' <summary>
    ''' Options handed to the processor and read back when it finishes; ExecuteAllRules takes
    ''' saveWanted and success from here.
    ''' </summary>
    Private _ProcessOptions As TimedRulesProcessing.Options
    ''' <summary>
    ''' Set True before the worker starts and set False by DoRulesProcessing on both the normal and
    ''' the exception path; ExecuteAllRules polls it to learn when the worker is done.
    ''' </summary>
    Private _ProcessBusy As Boolean
	''' <summary>
	''' Progress value that ExecuteAllRules resets to 0 after a run.
	''' </summary>
	Public ruleIndex As Integer
    ''' <summary>
    ''' Cleared by LoadXMLFile before parsing and set True by LoadXML_Rules when any folder id was
    ''' repaired, which makes LoadXMLFile write the file back.
    ''' </summary>
    Private m_SaveRules As Boolean = True
	''' <summary>
	''' Raised with the rule index relayed from the processor, and with 0 when a run ends or fails,
	''' so listeners can reset their progress display.
	''' </summary>
	Public Event WorkingOnRule(ByVal ruleIndex As Integer)
	
    ''' <summary>
    ''' Starts with an empty rule list and an empty shared folder list; rules arrive through Load or
    ''' Add.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        m_timedRules = New ArrayList
        m_uniqueFoldersList = New CRDOFolders
        m_anyRulesRequirePromptForFolder = False

    End Sub
	
	Public ReadOnly Property Count() As Integer
		Get
			' On any error a message box is shown and the property returns 0.
			On Error GoTo ErrorHandler
			
			Count = m_timedRules.Count
			
			On Error GoTo 0
			Exit Property
			
ErrorHandler: 
			YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Count")
		End Get
	End Property
	
	''' <summary>
	''' The index is zero-based, as in the underlying ArrayList; an out-of-range index shows a
	''' message box and returns Nothing instead of throwing.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal index As Integer) As CTimedRule
		Get
			On Error GoTo ErrorHandler
			
			Item = m_timedRules.Item(index)
			
			On Error GoTo 0
			Exit Property
			
ErrorHandler: 
			YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Item")
		End Get
	End Property
	
	''' <summary>
	''' Appends at the end without re-sorting and without checking for a duplicate id; returns True
	''' unless the add raises an error.
	''' </summary>
	Public Function Add(ByVal timedRule As CTimedRule) As Boolean
		On Error GoTo ErrorHandler
		
		Add = False
		
		m_timedRules.Add(timedRule)
		Add = True
		
		On Error GoTo 0
		Exit Function
		
ErrorHandler: 
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Add")
	End Function
	
	''' <summary>
	''' Linear search that returns the first rule whose TimedRuleId matches, or Nothing when none
	''' does; ids change whenever Save renumbers them.
	''' </summary>
	Public Function Find(ByVal timedRuleId As Integer) As CTimedRule
		On Error GoTo ErrorHandler
		
		Dim theTimedRuleSearchedFor As CTimedRule
		Dim anotherTimedRule As CTimedRule
		Dim index As Integer
		
		theTimedRuleSearchedFor = Nothing
		
		' The counter runs from 1 to Count and is shifted down by one because the list is
		' zero-based.
		For index = 1 To m_timedRules.Count
			anotherTimedRule = m_timedRules.Item(index - 1)
			
			If timedRuleId = anotherTimedRule.TimedRuleId Then
				Return anotherTimedRule
			End If
			
			anotherTimedRule = Nothing
			
		Next index
		
		On Error GoTo 0
		Exit Function
		
ErrorHandler: 
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Find")
	End Function
	
	''' <summary>
	''' Removes only the first rule with a matching id and returns True; when no rule matches, the
	''' attempt is still logged and False is returned.
	''' </summary>
	Public Function Remove(ByVal timedRuleId As Integer) As Boolean
		On Error GoTo ErrorHandler
		
		Dim anotherTimedRule As CTimedRule
		Dim index As Integer
		
		Remove = False
		
		WriteToLog("CTimedRules.Remove", "Attempting to remove timed rule " & timedRuleId)
		
		For index = 1 To m_timedRules.Count
			anotherTimedRule = m_timedRules.Item(index - 1)
			
			If timedRuleId = anotherTimedRule.TimedRuleId Then
				' Returning right after RemoveAt matters, because the loop bound was fixed before
				' the list got shorter and another pass would read past its end.
				m_timedRules.RemoveAt(index - 1)
				WriteToLog("CTimedRules.Remove", "Removing timed rule " & timedRuleId & " which is number " & index - 1 & "; New .Count: " & m_timedRules.Count)
				Return True
			End If
			
			anotherTimedRule = Nothing
			
		Next index
		
		On Error GoTo 0
		Exit Function
		
ErrorHandler: 
		YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Remove")
	End Function

    ''' <summary>
    ''' With no path given, the file name is built from the chosen profile in the application
    ''' settings, for example profile "Default" gives "&lt;app data
    ''' folder&gt;TimedEmailOrganizerRules - Default.xml"; Save builds the same name, so the two
    ''' must stay in step.
    ''' </summary>
    Public Function Load(Optional ByVal fullPath As String = "") As Boolean

        Dim ProfileName As String
        Dim xPath As String

        If fullPath = "" Then
            ProfileName = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOChosenProfile", "Default")
            xPath = YSUtil_GetAppDataFolder(False) & "TimedEmailOrganizerRules - " & ProfileName & ".xml"
        Else
            xPath = fullPath
        End If

        Load = LoadXMLFile(xPath)

    End Function

    ''' <summary>
    ''' Returns False for an empty path or a file that does not exist; an error raised while
    ''' parsing, such as a malformed file, reaches the handler below and also leaves the result
    ''' False.
    ''' </summary>
    Private Function LoadXMLFile(Optional ByVal fullPath As String = "") As Boolean

        On Error GoTo ErrorHandler

        LoadXMLFile = False

        Dim OK As Boolean = False

        Select Case fullPath
            Case ""

            Case Else
                If My.Computer.FileSystem.FileExists(fullPath) Then
                    WriteToLog("LoadXMLFile", "Fetching file from " & fullPath)
                    ' Reset before parsing so that only a folder repair made during this load
                    ' triggers the write-back below.
                    m_SaveRules = False
                    OK = LoadXML_Rules(fullPath)
                    ' Writes the file back to the same path so repaired folder ids persist; this
                    ' also renumbers rule ids through Save.
                    If m_SaveRules Then Save(fullPath)
                    WriteToLog("LoadXMLFile", "Read " & m_timedRules.Count & " rules successfully: " & OK)
                Else
                    WriteToLog("LoadXMLFile", "Creating file: " & fullPath)

                End If
        End Select

        Return OK

        On Error GoTo 0
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.LoadXMLFile")
    End Function

    ''' <summary>
    ''' Returns the distinct folders gathered from every rule's monitored list during loading.
    ''' </summary>
    Public Function Folders() As CRDOFolders

        Folders = m_uniqueFoldersList

    End Function

    Public Function AnyRulesRequirePromptForFolder() As Boolean

        AnyRulesRequirePromptForFolder = m_anyRulesRequirePromptForFolder

    End Function

    ''' <summary>
    ''' Each TimedRule element becomes one CTimedRule appended to m_timedRules, reading its identity
    ''' fields, monitored folders, conditions, actions and exceptions in that order. Nothing clears
    ''' the list first, so loading again adds the same rules a second time, and rules appended
    ''' before a failure stay in the list. Returns True after sorting, or False when the FileVersion
    ''' element is absent or an error escapes the per-section handlers.
    ''' </summary>
    Private Function LoadXML_Rules(ByVal FilePath As String) As Boolean

        'This will read settings from an XML file
        Dim XMLDoc As XmlDocument
        Dim FileVersion As String
        Dim Node As XmlNode
        Dim ActionNode As XmlNode
        Dim ConditionsNode As XmlNode
        Dim ExceptionsNode As XmlNode
        Dim TimedRuleNodeList As XmlNodeList
        Dim TimedRule_ As CTimedRule
        Dim i As Integer
        Dim rFolder As CRDOFolder
        Dim subNode As XmlNode
        Dim OurRDOSession As Redemption.RDOSession

        Dim wasFixed As Boolean

        Dim isUnique As Boolean

        Dim OurOutlookNS As Microsoft.Office.Interop.Outlook.NameSpace
        ' A session object created by its ProgID is attached to Outlook's MAPI namespace, so that
        ' CheckAndFixFolder resolves folder paths within the same profile.
        OurOutlookNS = SharedGlobals.m_engine.olApp.GetNamespace("MAPI")
        OurRDOSession = CreateObject("SSOutlook.SSRDOSession")
        OurRDOSession.MAPIOBJECT = OurOutlookNS.MAPIOBJECT

        XMLDoc = New XmlDocument
        ' Loaded outside the Try, so an unreadable or malformed file raises to LoadXMLFile's
        ' handler rather than to the Catch below.
        XMLDoc.Load(FilePath)

        Try
            ' When FileVersion is absent, InnerText is read from Nothing and fails, so the outer
            ' Catch returns False before any rule is read.
            FileVersion = XMLDoc.SelectSingleNode("/TimedRules/FileVersion").InnerText
            TimedRuleNodeList = XMLDoc.SelectNodes("/TimedRules/TimedRule")

            If TimedRuleNodeList.Count > 0 Then

                For Each Node In TimedRuleNodeList

                    TimedRule_ = New CTimedRule

                    With TimedRule_

                        .TimedRuleId = GetXnodeInteger(Node, "TimedRuleId")

                        .Name = GetXnodeString(Node, "Name")

                        .Enabled = GetXnodeBoolean(Node, "Enabled", False)

                        ' Unlike the other flags, this one defaults to True when the element is
                        ' absent, and it is copied onto each monitored folder below.
                        .UseEmailFolderEvents = GetXnodeBoolean(Node, "UseEmailFolderEvents", True)

                        .ExecutionOrder = GetXnodeInteger(Node, "ExecutionOrder")

                        .Tag = GetXnodeString(Node, "Tag")

                        .DateCreated = GetXnodeString(Node, "DateCreated")

                        .DateModified = GetXnodeString(Node, "DateModified")

                        .DateLastUsed = GetXnodeString(Node, "DateLastUsed")

                        'Start - MonitoredFolders

                        Try
                            ' Each child is read by position: the first attribute is EntryId, the
                            ' second StoreId, and the inner text the full folder path. If the
                            ' MonitoredFolders element is absent or a child has fewer than two
                            ' attributes, a message is shown, the list assignment below is
                            ' skipped, and the rule is still loaded.
                            Dim MonitoredFolderNode As XmlNode = Node.SelectSingleNode("MonitoredFolders")
                            Dim MonitoredFolders As New CRDOFolders

                            For i = 0 To MonitoredFolderNode.ChildNodes.Count - 1

                                rFolder = New CRDOFolder
                                subNode = MonitoredFolderNode.ChildNodes.Item(i)
                                rFolder.EntryId = subNode.Attributes.Item(0).InnerText
                                rFolder.StoreId = subNode.Attributes.Item(1).InnerText
                                rFolder.FullPathName = subNode.InnerText
                                rFolder.UseEmailFolderEvents = .UseEmailFolderEvents
                                WriteToDebugLog("ReadFromXML", "Folder " & i + 1 & ": " & rFolder.FullPathName)
                                wasFixed = False
                                ' The rule name is used only in messages; a repair changes
                                ' rFolder's ids in place before it is stored.
                                CheckAndFixFolder(rFolder, OurRDOSession, wasFixed, .Name)
                                If wasFixed Then m_SaveRules = True
                                MonitoredFolders.Add(rFolder)

                                ' The folder goes into the shared list only when Find returns
                                ' False, so each folder appears there once across all rules.
                                isUnique = m_uniqueFoldersList.Find(rFolder)
                                WriteToDebugLog("ReadFromXML", "Folder " & rFolder.FullPathName & " found (for mapping): " & isUnique)
                                If Not isUnique Then m_uniqueFoldersList.Add(rFolder)

                                subNode = Nothing
                                rFolder = Nothing

                            Next

                            .MonitoredFolderList = MonitoredFolders
                            MonitoredFolders = Nothing

                        Catch ex As Exception
                            YSUtil_MsgBox("Error occurred in MonitoredFolders. Reason: " & ex.Message, MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules")
                        End Try

                        Try
                            ' SelectSingleNode returns Nothing rather than throwing when
                            ' Conditions is absent; each reader below then fails inside its own
                            ' Try, shows a message and returns its default.
                            ConditionsNode = Node.SelectSingleNode("Conditions")
                        Catch IgnoreException As Exception
                            YSUtil_MsgBox("Error occurred. Reason: Conditions not found", MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules")
                            Return False
                        End Try

                        ' Each Wanted flag defaults to False when absent; values default to 0, an
                        ' empty string, DateInterval.Year, the current time or Nothing, depending
                        ' on which helper reads them.
                        .Condition.AgeWanted = GetXnodeBoolean(ConditionsNode, "ConditionAgeWanted", False)

                        .Condition.Age = GetXnodeInteger(ConditionsNode, "ConditionAge")

                        .Condition.AgeUnits = GetXnodeDateInterval(ConditionsNode, "ConditionAgeUnits")

                        .Condition.SubjectWanted = GetXnodeBoolean(ConditionsNode, "ConditionSubjectWanted", False)

                        .Condition.Subject = GetXnodeString(ConditionsNode, "ConditionSubject")

                        .Condition.BodyWanted = GetXnodeBoolean(ConditionsNode, "ConditionBodyWanted", False)

                        .Condition.Body = GetXnodeString(ConditionsNode, "ConditionBody")

                        .Condition.EmailFromWanted = GetXnodeBoolean(ConditionsNode, "ConditionEmailFromWanted", False)

                        .Condition.EmailFrom = GetXnodeRecipients(ConditionsNode, "ConditionEmailFrom")

                        .Condition.EmailToOrCCWanted = GetXnodeBoolean(ConditionsNode, "ConditionEmailToOrCCWanted", False)

                        .Condition.EmailToOrCCType = GetXnodeInteger(ConditionsNode, "ConditionEmailToOrCCType")

                        .Condition.EmailToOrCC = GetXnodeRecipients(ConditionsNode, "ConditionEmailToOrCC")

                        .Condition.EmailSentOnBehalfOfWanted = GetXnodeBoolean(ConditionsNode, "ConditionEmailSentOnBehalfOfWanted", False)

                        .Condition.EmailSentOnBehalfOf = GetXnodeRecipients(ConditionsNode, "ConditionEmailSentOnBehalfOf")

                        .Condition.AttachmentNameWanted = GetXnodeBoolean(ConditionsNode, "ConditionAttachmentNameWanted", False)

                        .Condition.AttachmentName = GetXnodeString(ConditionsNode, "ConditionAttachmentName")

                        .Condition.HasAttachmentsWanted = GetXnodeBoolean(ConditionsNode, "ConditionHasAttachmentsWanted", False)

                        .Condition.HasAttachments = GetXnodeInteger(ConditionsNode, "ConditionHasAttachments")

                        .Condition.HasAttachmentsCount = GetXnodeInteger(ConditionsNode, "ConditionHasAttachmentsCount")

                        .Condition.RecipientsCountWanted = GetXnodeBoolean(ConditionsNode, "ConditionRecipientsCountWanted", False)

                        .Condition.RecipientsCount = GetXnodeInteger(ConditionsNode, "ConditionRecipientsCount")

                        .Condition.RecipientsCountNum = GetXnodeInteger(ConditionsNode, "ConditionRecipientsCountNum")

                        .Condition.RecipientsDLCount = GetXnodeBoolean(ConditionsNode, "ConditionRecipientsDLCount", False)

                        .Condition.UnreadWanted = GetXnodeBoolean(ConditionsNode, "ConditionUnreadWanted", False)

                        .Condition.Unread = GetXnodeString(ConditionsNode, "ConditionUnread")

                        .Condition.CategoryWanted = GetXnodeBoolean(ConditionsNode, "ConditionCategoryWanted", False)

                        .Condition.Category = GetXnodeString(ConditionsNode, "ConditionCategory")

                        .Condition.RepliedToWanted = GetXnodeBoolean(ConditionsNode, "ConditionRepliedToWanted", False)

                        .Condition.RepliedTo = GetXnodeString(ConditionsNode, "ConditionRepliedTo")

                        .Condition.LastModificationTimeWanted = GetXnodeBoolean(ConditionsNode, "ConditionLastModificationTimeWanted", False)

                        .Condition.FlagStatusWanted = GetXnodeBoolean(ConditionsNode, "ConditionFlagStatusWanted", False)

                        .Condition.FlagStatus = GetXnodeInteger(ConditionsNode, "ConditionFlagStatus")

                        .Condition.FlagDueDateOverWanted = GetXnodeBoolean(ConditionsNode, "ConditionFlagDueDateOverWanted", False)

                        .Condition.FlagDueDateOverAge = GetXnodeInteger(ConditionsNode, "ConditionFlagDueDateOverAge")

                        .Condition.FlagDueDateOverAgeUnits = GetXnodeDateInterval(ConditionsNode, "ConditionFlagDueDateOverAgeUnits")

                        .Condition.FlagDueDateUnderWanted = GetXnodeBoolean(ConditionsNode, "ConditionFlagDueDateUnderWanted", False)

                        .Condition.FlagDueDateUnderAge = GetXnodeInteger(ConditionsNode, "ConditionFlagDueDateUnderAge")

                        .Condition.FlagDueDateUnderAgeUnits = GetXnodeDateInterval(ConditionsNode, "ConditionFlagDueDateUnderAgeUnits")

                        .Condition.HasNotBeenReceivedWithinWanted = GetXnodeBoolean(ConditionsNode, "ConditionHasNotBeenReceivedWithinWanted", False)

                        .Condition.HasNotBeenReceivedWithinAge = GetXnodeInteger(ConditionsNode, "ConditionHasNotBeenReceivedWithinAge")

                        .Condition.HasNotBeenReceivedWithinAgeUnits = GetXnodeDateInterval(ConditionsNode, "ConditionHasNotBeenReceivedWithinAgeUnits")

                        ' A time that is absent or cannot be parsed becomes the moment of loading,
                        ' through GetXnodeDate.
                        .Condition.HasNotBeenReceivedWithinTime = GetXnodeDate(ConditionsNode, "ConditionHasNotBeenReceivedWithinTime")

                        .Condition.HasNotBeenReceivedByWanted = GetXnodeBoolean(ConditionsNode, "ConditionHasNotBeenReceivedByWanted", False)

                        .Condition.HasNotBeenReceivedByHours = GetXnodeInteger(ConditionsNode, "ConditionHasNotBeenReceivedByHours")

                        .Condition.HasNotBeenReceivedByTime = GetXnodeDate(ConditionsNode, "ConditionHasNotBeenReceivedByTime")

                        Try
                            ' As with Conditions, an absent Actions element leaves Nothing here,
                            ' and the readers below fall back to their defaults.
                            ActionNode = Node.SelectSingleNode("Actions")
                        Catch IgnoreException As Exception
                            YSUtil_MsgBox("Error occurred. Reason: Actions not found", MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules")
                            Return False
                        End Try

                        .Action.NotificationWanted = GetXnodeBoolean(ActionNode, "ActionNotificationWanted", False)

                        .Action.NotificationTitle = GetXnodeString(ActionNode, "ActionNotificationTitle")

                        .Action.NotificationBody = GetXnodeString(ActionNode, "ActionNotificationBody")

                        .Action.CategoryChangeWanted = GetXnodeBoolean(ActionNode, "ActionCategoryChangeWanted", False)

                        .Action.CategoryName = GetXnodeString(ActionNode, "ActionCategoryName")

                        .Action.ReplacementCategoryName = GetXnodeString(ActionNode, "ActionReplacementCategoryName")

                        .Action.ClearAllCategoriesWanted = GetXnodeBoolean(ActionNode, "ActionClearAllCategoriesWanted", False)

                        .Action.ModifySubjectWanted = GetXnodeBoolean(ActionNode, "ActionModifySubjectWanted", False)

                        .Action.ModifySubject = GetXnodeInteger(ActionNode, "ActionModifySubject")

                        .Action.ModifySubjectText = GetXnodeString(ActionNode, "ActionModifySubjectText")

                        .Action.CopyToFoldersWanted = GetXnodeBoolean(ActionNode, "ActionCopyToFoldersWanted", False)

                        Try
                            ' Uses the same position-based layout as MonitoredFolders; these
                            ' folders are checked and repaired but are not added to the shared
                            ' list, and UseEmailFolderEvents is not copied onto them.
                            Dim CopyToFolderNode As XmlNode = ActionNode.SelectSingleNode("ActionCopyToFolders")
                            Dim CopyToFolders As New CRDOFolders

                            For i = 0 To CopyToFolderNode.ChildNodes.Count - 1
                                rFolder = New CRDOFolder
                                subNode = CopyToFolderNode.ChildNodes.Item(i)
                                rFolder.EntryId = subNode.Attributes.Item(0).InnerText
                                rFolder.StoreId = subNode.Attributes.Item(1).InnerText
                                rFolder.FullPathName = subNode.InnerText
                                WriteToDebugLog("ReadFromXML", "Folder " & i + 1 & ": " & rFolder.FullPathName)
                                wasFixed = False
                                CheckAndFixFolder(rFolder, OurRDOSession, wasFixed, .Name)
                                If wasFixed Then m_SaveRules = True
                                CopyToFolders.Add(rFolder)
                                subNode = Nothing
                                rFolder = Nothing
                            Next

                            .Action.CopyToFolders = CopyToFolders
                            CopyToFolders = Nothing

                        Catch ex As Exception
                            YSUtil_MsgBox("Error occurred in ActionCopyToFolders. Reason: " & ex.Message, MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules")
                        End Try

                        .Action.MoveToFoldersWanted = GetXnodeBoolean(ActionNode, "ActionMoveToFoldersWanted", False)
                        Try
                            ' Read the same way as the copy-to list; an error here drops only this
                            ' list, not the rule.
                            Dim MoveToFolderNode As XmlNode = ActionNode.SelectSingleNode("ActionMoveToFolders")
                            Dim MoveToFolders As New CRDOFolders

                            For i = 0 To MoveToFolderNode.ChildNodes.Count - 1

                                rFolder = New CRDOFolder()

                                subNode = MoveToFolderNode.ChildNodes.Item(i)

                                rFolder.EntryId = subNode.Attributes.Item(0).InnerText
                                rFolder.StoreId = subNode.Attributes.Item(1).InnerText
                                rFolder.FullPathName = subNode.InnerText
                                WriteToDebugLog("ReadFromXML", "Folder " & i + 1 & ": " & rFolder.FullPathName)
                                wasFixed = False
                                CheckAndFixFolder(rFolder, OurRDOSession, wasFixed, .Name)
                                If wasFixed Then m_SaveRules = True
                                MoveToFolders.Add(rFolder)

                                subNode = Nothing
                                rFolder = Nothing

                            Next

                            .Action.MoveToFolders = MoveToFolders
                            MoveToFolders = Nothing

                        Catch ex As Exception
                            YSUtil_MsgBox("Error occurred in ActionMoveToFolders. Reason: " & ex.Message, MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules")
                        End Try

                        .Action.PromptForFolderWanted = GetXnodeBoolean(ActionNode, "ActionPromptForFolderWanted", False)

                        .Action.DeleteWanted = GetXnodeBoolean(ActionNode, "ActionDeleteWanted", False)

                        .Action.PermanentlyDeleteWanted = GetXnodeBoolean(ActionNode, "ActionPermanentlyDeleteWanted", False)

                        .Action.ForwardWanted = GetXnodeBoolean(ActionNode, "ActionForwardWanted", False)

                        ' Each recipient list is Nothing when its element is absent and an empty
                        ' collection when the element has no children.
                        .Action.ForwardTo = GetXnodeRecipients(ActionNode, "ActionForwardTo")
                        .Action.ForwardCC = GetXnodeRecipients(ActionNode, "ActionForwardCC")
                        .Action.ForwardBCC = GetXnodeRecipients(ActionNode, "ActionForwardBCC")

                        .Action.ForwardAsAttachmentWanted = GetXnodeBoolean(ActionNode, "ActionForwardAsAttachmentWanted", False)

                        .Action.ForwardAsAttachmentTo = GetXnodeRecipients(ActionNode, "ActionForwardAsAttachmentTo")
                        .Action.ForwardAsAttachmentCC = GetXnodeRecipients(ActionNode, "ActionForwardAsAttachmentCC")
                        .Action.ForwardAsAttachmentBCC = GetXnodeRecipients(ActionNode, "ActionForwardAsAttachmentBCC")
                        .Action.ForwardAsAttachmentSubject = GetXnodeString(ActionNode, "ActionForwardAsAttachmentSubject")
                        .Action.ForwardAsAttachmentBody = GetXnodeString(ActionNode, "ActionForwardAsAttachmentBody")

                        .Action.ReplyWanted = GetXnodeBoolean(ActionNode, "ActionReplyWanted", False)

                        .Action.ReplyBody = GetXnodeString(ActionNode, "ActionReplyBody")

                        .Action.SendEmailWanted = GetXnodeBoolean(ActionNode, "ActionSendEmailWanted", False)

                        .Action.SendEmailTo = GetXnodeRecipients(ActionNode, "ActionSendEmailTo")
                        .Action.SendEmailCC = GetXnodeRecipients(ActionNode, "ActionSendEmailCC")
                        .Action.SendEmailBCC = GetXnodeRecipients(ActionNode, "ActionSendEmailBCC")
                        .Action.SendEmailSubject = GetXnodeString(ActionNode, "ActionSendEmailSubject")
                        .Action.SendEmailBody = GetXnodeString(ActionNode, "ActionSendEmailBody")

                        .Action.MarkAsUnreadWanted = GetXnodeBoolean(ActionNode, "ActionMarkAsReadWanted", False)

                        .Action.MarkAsUnreadValue = GetXnodeBoolean(ActionNode, "ActionMarkAsRead", False)

                        .Action.SetImportanceWanted = GetXnodeBoolean(ActionNode, "ActionSetImportanceWanted", False)

                        .Action.SetImportance = GetXnodeInteger(ActionNode, "ActionSetImportance")

                        .Action.FlagStatusWanted = GetXnodeBoolean(ActionNode, "ActionFlagStatusWanted", False)
                        .Action.FlagStatus = GetXnodeInteger(ActionNode, "ActionFlagStatus")
                        .Action.FlagDueDateWanted = GetXnodeBoolean(ActionNode, "ActionFlagDueDateWanted", False)
                        .Action.FlagDueDateAge = GetXnodeInteger(ActionNode, "ActionFlagDueDateAge")
                        .Action.FlagDueDateAgeUnits = GetXnodeDateInterval(ActionNode, "ActionFlagDueDateAgeUnits")

                        Try
                            ' As with Conditions, an absent Exceptions element leaves Nothing
                            ' here, and the readers below return their defaults.
                            ExceptionsNode = Node.SelectSingleNode("Exceptions")
                        Catch IgnoreException As Exception
                            YSUtil_MsgBox("Error occurred. Reason: Exceptions not found", MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules")
                            Return False
                        End Try

                        .Exception.AgeWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionAgeWanted", False)

                        .Exception.Age = GetXnodeInteger(ExceptionsNode, "ExceptionAge")

                        .Exception.AgeUnits = GetXnodeDateInterval(ExceptionsNode, "ExceptionAgeUnits")

                        .Exception.SubjectWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionSubjectWanted", False)

                        .Exception.Subject = GetXnodeString(ExceptionsNode, "ExceptionSubject")

                        .Exception.BodyWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionBodyWanted", False)

                        .Exception.Body = GetXnodeString(ExceptionsNode, "ExceptionBody")

                        .Exception.EmailFromWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionEmailFromWanted", False)

                        .Exception.EmailFrom = GetXnodeRecipients(ExceptionsNode, "ExceptionEmailFrom")

                        .Exception.EmailToOrCCWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionEmailToOrCCWanted", False)

                        .Exception.EmailToOrCCType = GetXnodeInteger(ExceptionsNode, "ExceptionEmailToOrCCType")

                        .Exception.EmailToOrCC = GetXnodeRecipients(ExceptionsNode, "ExceptionEmailToOrCC")

                        .Exception.EmailSentOnBehalfOfWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionEmailSentOnBehalfOfWanted", False)

                        .Exception.EmailSentOnBehalfOf = GetXnodeRecipients(ExceptionsNode, "ExceptionEmailSentOnBehalfOf")

                        .Exception.AttachmentNameWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionAttachmentNameWanted", False)

                        .Exception.AttachmentName = GetXnodeString(ExceptionsNode, "ExceptionAttachmentName")

                        .Exception.UnreadWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionUnreadWanted", False)

                        .Exception.Unread = GetXnodeBoolean(ExceptionsNode, "ExceptionUnread", False)

                        .Exception.RepliedToWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionRepliedToWanted", False)

                        .Exception.RepliedTo = GetXnodeBoolean(ExceptionsNode, "ExceptionRepliedTo", False)

                        .Exception.LastModificationTimeWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionLastModificationTimeWanted", False)

                        .Exception.FlagStatusWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionFlagStatusWanted", False)

                        .Exception.FlagStatus = GetXnodeInteger(ExceptionsNode, "ExceptionFlagStatus")

                        .Exception.FlagDueDateOverWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionFlagDueDateOverWanted", False)

                        .Exception.FlagDueDateOverAge = GetXnodeInteger(ExceptionsNode, "ExceptionFlagDueDateOverAge")

                        .Exception.FlagDueDateOverAgeUnits = GetXnodeDateInterval(ExceptionsNode, "ExceptionFlagDueDateOverAgeUnits")

                        .Exception.FlagDueDateUnderWanted = GetXnodeBoolean(ExceptionsNode, "ExceptionFlagDueDateUnderWanted", False)

                        .Exception.FlagDueDateUnderAge = GetXnodeInteger(ExceptionsNode, "ExceptionFlagDueDateUnderAge")

                        .Exception.FlagDueDateUnderAgeUnits = GetXnodeDateInterval(ExceptionsNode, "ExceptionFlagDueDateUnderAgeUnits")

                        ' The rule is added only after every section has been read; an early
                        ' return from a section lookup leaves it out.
                        m_timedRules.Add(TimedRule_)
                        TimedRule_ = Nothing

                    End With

                Next

                Dim myComparer As New CSortComparer
                ' ArrayList.Sort is not stable, so rules that share an ExecutionOrder may come out
                ' in any order; Save later numbers the ids in this order.
                m_timedRules.Sort(myComparer)
                myComparer = Nothing

            End If
            
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred. Reason: " & ex.Message, MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules")
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' For each child, the attributes give, by position, the email address, address type and
    ''' address entry id, and the inner text gives the display name. Returns Nothing when the
    ''' element is absent or on any error (after a message), and an empty collection when the
    ''' element has no children.
    ''' </summary>
    Private Function GetXnodeRecipients(ByVal TheNode As XmlNode, XML_Field As String) As CRDORecipients

        Dim recipients As CRDORecipients
        Dim anRDORecipient As CRDORecipient
        Dim subNode As XmlNode

        Try

            recipients = Nothing
            anRDORecipient = Nothing
            Dim fieldNode As XmlNode = TheNode.SelectSingleNode(XML_Field)

            If fieldNode IsNot Nothing Then
                recipients = New CRDORecipients
                For l As Integer = 0 To fieldNode.ChildNodes.Count - 1

                    anRDORecipient = New CRDORecipient
                    subNode = fieldNode.ChildNodes.Item(l)

                    If subNode IsNot Nothing Then
                        anRDORecipient.EmailAddress = subNode.Attributes.Item(0).InnerText
                        anRDORecipient.RecipAddressType = subNode.Attributes.Item(1).InnerText
                        anRDORecipient.AddressEntryId = subNode.Attributes.Item(2).InnerText
                        anRDORecipient.DisplayName = subNode.InnerText

                        WriteToDebugLog("ReadFromXML", "Recipient " & l + 1 & ": " & anRDORecipient.DisplayName)

                        recipients.Add(anRDORecipient)
                    End If

                    anRDORecipient = Nothing
                Next
                Return recipients

            Else
                WriteToDebugLog("ReadFromXML", "Error occurred. Reason: " & XML_Field & " not found")
                Return Nothing
            End If


        Catch ex As Exception
            YSUtil_MsgBox("Error occurred in " & XML_Field & ". Reason: " & ex.Message, MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules.GetXnodeRecipients")
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' CBool accepts "True" or "False" and numeric text, where "0" is False and any other number is
    ''' True. An absent element returns SetTrue; text CBool cannot convert, or a Nothing node, shows
    ''' a message and returns False even when SetTrue is True.
    ''' </summary>
    Private Function GetXnodeBoolean(ByVal TheNode As XmlNode, XML_Field As String, Optional SetTrue As Boolean = False) As Boolean

        Try
            Dim fieldNode As XmlNode = TheNode.SelectSingleNode(XML_Field)
            If fieldNode IsNot Nothing Then
                GetXnodeBoolean = CBool(fieldNode.InnerText)
                WriteToDebugLog("ReadFromXML", fieldNode.Name & ": " & fieldNode.InnerText)
            Else
                If SetTrue Then
                    GetXnodeBoolean = True
                Else
                    GetXnodeBoolean = False
                End If
                WriteToDebugLog("ReadFromXML", "Error occurred. Reason: " & XML_Field & " not found")
            End If
        Catch ex As Exception
            GetXnodeBoolean = False
            YSUtil_MsgBox("Error occurred. Reason: " & XML_Field & " not found", MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules.GetXnodeBoolean")
        End Try

    End Function

    ''' <summary>
    ''' Enum.Parse takes a member name such as "Day"; an absent element gives DateInterval.Year
    ''' silently, and text that does not parse gives DateInterval.Year after a message.
    ''' </summary>
    Private Function GetXnodeDateInterval(ByVal TheNode As XmlNode, XML_Field As String) As DateInterval
        Try
            Dim fieldNode As XmlNode = TheNode.SelectSingleNode(XML_Field)
            If fieldNode IsNot Nothing Then
                ' The parsed value passes through CInt and back to DateInterval, which Option
                ' Strict Off allows.
                GetXnodeDateInterval = CInt([Enum].Parse(GetType(DateInterval), fieldNode.InnerText))
                WriteToDebugLog("ReadFromXML", fieldNode.Name & ": " & fieldNode.InnerText)
            Else
                GetXnodeDateInterval = DateInterval.Year
                WriteToDebugLog("ReadFromXML", "Error occurred. Reason: " & XML_Field & " not found")
            End If
        Catch ex As Exception
            GetXnodeDateInterval = DateInterval.Year
            YSUtil_MsgBox("Error occurred. Reason: " & XML_Field & " not found", MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules.GetXnodeDateInterval")
        End Try

    End Function

    ''' <summary>
    ''' Returns the element's text, or an empty string when the element is absent or the node is
    ''' Nothing; only the Nothing case shows a message.
    ''' </summary>
    Private Function GetXnodeString(ByVal TheNode As XmlNode, XML_Field As String) As String
        Try
            Dim fieldNode As XmlNode = TheNode.SelectSingleNode(XML_Field)
            If fieldNode IsNot Nothing Then
                GetXnodeString = fieldNode.InnerText
                WriteToDebugLog("ReadFromXML", fieldNode.Name & ": " & fieldNode.InnerText)
            Else
                GetXnodeString = ""
                WriteToDebugLog("ReadFromXML", "Error occurred. Reason: " & XML_Field & " not found")
            End If
        Catch ex As Exception
            GetXnodeString = ""
            YSUtil_MsgBox("Error occurred. Reason: " & XML_Field & " not found", MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules.GetXnodeString")
        End Try

    End Function

    ''' <summary>
    ''' CDate parses with the current culture, so a date written under one regional format may fail
    ''' or read differently under another; absent or unparseable values become Now.
    ''' </summary>
    Private Function GetXnodeDate(ByVal TheNode As XmlNode, XML_Field As String) As DateTime
        Try
            Dim fieldNode As XmlNode = TheNode.SelectSingleNode(XML_Field)
            If fieldNode IsNot Nothing Then
                GetXnodeDate = CDate(fieldNode.InnerText)
                WriteToDebugLog("ReadFromXML", fieldNode.Name & ": " & fieldNode.InnerText)
            Else
                GetXnodeDate = Now
                WriteToDebugLog("ReadFromXML", "Error occurred. Reason: " & XML_Field & " not found")
            End If
        Catch ex As Exception
            GetXnodeDate = Now
            YSUtil_MsgBox("Error occurred. Reason: " & XML_Field & " not found", MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules.GetXnodeString")
        End Try

    End Function

    ''' <summary>
    ''' CInt on text rounds halves to the nearest even number, so "2.5" gives 2 and "3.5" gives 4;
    ''' absent, non-numeric or out-of-range text gives 0.
    ''' </summary>
    Private Function GetXnodeInteger(ByVal TheNode As XmlNode, XML_Field As String) As Integer
        Try
            Dim fieldNode As XmlNode = TheNode.SelectSingleNode(XML_Field)
            If fieldNode IsNot Nothing Then

                GetXnodeInteger = CInt(fieldNode.InnerText)
                WriteToDebugLog("ReadFromXML", fieldNode.Name & ": " & fieldNode.InnerText)
            Else
                GetXnodeInteger = 0
                WriteToDebugLog("ReadFromXML", "Error occurred. Reason: " & XML_Field & " not found")
            End If
        Catch ex As Exception
            GetXnodeInteger = 0
            YSUtil_MsgBox("Error occurred. Reason: " & XML_Field & " not found", MsgBoxResult.Ok, "TimedEmailOrganizer.LoadXML_Rules.GetXnodeInteger")
        End Try

    End Function

    ''' <summary>
    ''' Renumbers ids, serializes each rule through its ToXML under a fixed FileVersion of 7.1, and
    ''' writes to saveToPath or, when that is empty, to the per-profile path that Load uses. Returns
    ''' False when the write fails or when any step raises an error.
    ''' </summary>
    Public Function Save(Optional saveToPath As String = "") As Boolean

        On Error GoTo ErrorHandler

        Dim ProfileName As String
        Dim rule As CTimedRule
        Dim i As Integer
        Dim xmlString As String
        Dim xml_file As String

        ' Ids are rewritten as 1 to Count in current list order, so any id a caller kept may now
        ' name another rule; for example, loaded rules with ExecutionOrder 5, 2 and 9 are sorted
        ' first, and the rule with order 2 gets id 1.
        For i = 1 To m_timedRules.Count

            rule = m_timedRules.Item(i - 1)
            rule.TimedRuleId = i

            rule = Nothing

        Next

        ' The document is built by string concatenation, so each rule's ToXML must yield
        ' well-formed XML for the file to load again.
        xmlString = "<?xml version=""1.0"" encoding=""utf-8"" ?>" & vbNewLine
        xmlString = xmlString & "<TimedRules>" & vbNewLine
        xmlString = xmlString & vbTab & "<FileVersion>7.1</FileVersion>" & vbNewLine

        For i = 1 To m_timedRules.Count

            rule = m_timedRules.Item(i - 1)

            xmlString = xmlString & rule.ToXML

            rule = Nothing

        Next

        xmlString = xmlString & "</TimedRules>"

        If saveToPath = "" Then

            ProfileName = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "RDOChosenProfile", "Default")

            xml_file = YSUtil_GetAppDataFolder(False) & "TimedEmailOrganizerRules - " & ProfileName & ".xml"

        Else
            xml_file = saveToPath
        End If

        If Not WriteToXMLFile(xmlString, xml_file) Then Return False

        Return True
        Exit Function

ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.Save")
    End Function


    ''' <summary>
    ''' Creates the parent folder when it is missing, then overwrites the file, since append is
    ''' False. Returns True on success; on any error it closes the writer if one was opened, shows a
    ''' warning and returns False. An empty saveToPath skips the folder step and fails when the file
    ''' is opened.
    ''' </summary>
    Private Function WriteToXMLFile(ByVal xmlContent As String, Optional ByVal saveToPath As String = "") As Boolean

        On Error GoTo ErrorHandler

        WriteToXMLFile = False

        Dim Directory As String
        Dim FilePath As String = saveToPath

        If saveToPath <> "" Then
            Directory = System.IO.Path.GetDirectoryName(saveToPath)

            If Not System.IO.Directory.Exists(Directory) Then
                System.IO.Directory.CreateDirectory(Directory)
            End If
        End If

        ' The full XML goes to the debug log before each write.
        WriteToDebugLog("WriteToXMLFile", "Saving to file " & FilePath & ": " & vbCrLf & xmlContent)
        Dim append As Boolean = False

        Dim objWriter As StreamWriter

        objWriter = My.Computer.FileSystem.OpenTextFileWriter(FilePath, append)
        objWriter.Write(xmlContent)
        objWriter.Flush()
        objWriter.Close()
        objWriter.Dispose()

        Return True

        On Error GoTo 0
        Exit Function

ErrorHandler:
        If objWriter IsNot Nothing Then objWriter.Close()
        YSUtil_MsgBox("Warning: Could not write to file '" & FilePath & "'.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.WriteToXMLFile")
        Err.Clear()

    End Function
	
	''' <summary>
	''' Runs all rules on a separate thread while this thread keeps processing window messages, and
	''' blocks until the worker finishes, then returns the success flag that processing set.
	''' ProcessIndex records the step reached and appears in the error message; for example, 8 means
	''' the failure came while waiting.
	''' </summary>
	Public Function ExecuteAllRules(ByVal Engine As ElnetoInterfaceEngine.IEngineAPI, Optional calledFromTimer As Boolean = False) As Boolean
        On Error GoTo ErrorHandler

        Dim ProcessIndex As Integer = 2

        ExecuteAllRules = False

        ' Reset before each run so that a previous run's flags cannot carry into this one.
        _ProcessOptions.engine = Engine
        _ProcessOptions.saveWanted = False
        _ProcessOptions.success = False

        ProcessIndex = 4
        _ProcessBusy = True
        _ProcessThread = New Threading.Thread(AddressOf DoRulesProcessing)
        _ProcessThread.Start()

        ProcessIndex = 6
        ' Polls every 100 ms, and DoEvents handles pending window messages between polls.
        Do While _ProcessBusy
            ProcessIndex = 8

            System.Windows.Forms.Application.DoEvents()
            System.Threading.Thread.Sleep(100)
        Loop

        ProcessIndex = 10
        If _ProcessOptions.saveWanted Then
            If calledFromTimer Then
                ' The setting is read as a string with default "True" and converted to Boolean
                ' under Option Strict Off; when it converts to False, a timer-started run skips
                ' the save.
                If GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerCanSaveRules", "True") Then
                    Save()
                Else
                    WriteToLog("ExecuteAllRules", "Warning: Timer is skipping saving rules because they were overwritten by user while the timer was running")
                End If
            Else
                Save()
            End If

            ' Cleared after every run that wanted a save, so later timer runs skip saving until
            ' something sets the value back to True.
            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerCanSaveRules", False)

        End If
		
		' Resets progress to 0 for listeners once the run is over.
		ruleIndex = 0
		RaiseEvent WorkingOnRule(0)

        Return _ProcessOptions.success

        On Error GoTo 0
        GoTo Finished

ErrorHandler:
		RaiseEvent WorkingOnRule(0)
		YSUtil_MsgBox("Error occurred at line " & ProcessIndex & ".  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.ExecuteAllRules")

Finished:
	End Function

    ''' <summary>
    ''' Runs on the worker thread. The options are read back after ProcessRules so that saveWanted
    ''' and success reach ExecuteAllRules. _ProcessBusy is cleared on both paths, because otherwise
    ''' the wait loop in ExecuteAllRules would never end.
    ''' </summary>
    Private Sub DoRulesProcessing()

        _TimedRulesProcess = New TimedRulesProcessing

        Try
            With _TimedRulesProcess
                .TheOptions = _ProcessOptions
                .TimedRules = m_timedRules
                .ProcessRules()
                _ProcessOptions = .TheOptions
                _ProcessBusy = False
            End With
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "TimedEmailOrganizer.DoPDFWork_1")
            _ProcessBusy = False
        End Try

    End Sub

    ''' <summary>
    ''' Passes the processor's progress event on to this class's listeners unchanged.
    ''' </summary>
    Private Sub _TimedRulesProcess_WorkingOnRule(ruleIndex As Integer) Handles _TimedRulesProcess.WorkingOnRule

        RaiseEvent WorkingOnRule(ruleIndex)

    End Sub

    ''' <summary>
    ''' Resolves the stored path through the session and returns True only when both EntryID and
    ''' StoreID match. When the path resolves to different ids, the folder passed in is updated in
    ''' place and WasFixed is set. An empty or unresolved path shows two warnings, and an error
    ''' during lookup reaches the handler, which warns that the folder is missing when none was
    ''' obtained and then returns False.
    ''' </summary>
    Private Function CheckAndFixFolder(ByRef CheckedRDOFolder As CRDOFolder, myRDOSession As Redemption.RDOSession, ByRef WasFixed As Boolean, Name As String) As Boolean

        On Error GoTo ErrorHandler

        Dim ApplicationTitle As String = YSUtil_GetAppTitle()
        Dim FullPathName As String = CheckedRDOFolder.FullPathName
        Dim rFolder As Redemption.RDOFolder

        ' Each full path is looked up only the first time it appears in m_CheckedFolderList. A
        ' later appearance, in this rule or another one, returns False without a lookup and leaves
        ' WasFixed and the folder's ids as they are; a repaired path is dropped from the list, so its
        ' later copies are looked up and repaired too.
        If Not m_CheckedFolderList.Contains(FullPathName) Then
            m_CheckedFolderList.Add(FullPathName)

            ' An empty path skips the lookup and is reported as missing below.
            If FullPathName.Length <> 0 Then

                rFolder = myRDOSession.GetFolderFromPath(FullPathName)

                If rFolder IsNot Nothing Then

                    ' Both ids must match; the same EntryID with a different StoreID still counts
                    ' as a repair.
                    If rFolder.EntryID = CheckedRDOFolder.EntryId And rFolder.StoreID = CheckedRDOFolder.StoreId Then
                        WriteToDebugLog("CheckAndFixFolder", "Folder " & FullPathName & " in rule " & Name & " found.")
                        Return True
                    Else

                        ' Only the repaired case sets WasFixed. A caller must reset it to False
                        ' before each call, because this function never sets it back.
                        YSUtil_MsgBox("Folder " & FullPathName & " in rule " & Name & " fixed.", MsgBoxResult.Ok, "TimedEmailOrganizer.CheckAndFixFolder")
                        CheckedRDOFolder.EntryId = rFolder.EntryID
                        CheckedRDOFolder.StoreId = rFolder.StoreID
                        WasFixed = True
                        m_CheckedFolderList.Remove(FullPathName)

                    End If

                End If
            Else
                rFolder = Nothing
            End If

            If rFolder Is Nothing Then
                YSUtil_MsgBox("Folder " & FullPathName & " in rule " & Name & " missing.", MsgBoxResult.Ok, "TimedEmailOrganizer.CheckAndFixFolder")
                MessageBox.Show("Folder " & FullPathName & " in rule " & Name & " missing.", "Folder Path Not found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If

        Return False

        On Error GoTo 0

        Exit Function

ErrorHandler:

        If rFolder Is Nothing Then
            YSUtil_MsgBox("Folder " & FullPathName & " in rule " & Name & " missing.", MsgBoxResult.Ok, "TimedEmailOrganizer.CheckAndFixFolder")
            MessageBox.Show("Folder " & FullPathName & " in rule " & Name & " missing.", "Folder Path Not found", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CheckAndFixFolder")

        Return False

    End Function

    ''' <summary>
    ''' Orders rules by ascending ExecutionOrder for ArrayList.Sort; for example, orders 3 and 5
    ''' compare as -1, so 3 runs first, and equal orders compare as 0.
    ''' </summary>
    Friend Class CSortComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

            On Error GoTo ErrorHandler

            ' Converted implicitly under Option Strict Off; an item that is not a CTimedRule
            ' raises an error, which shows a message and makes Compare return 0.
            Dim ruleX As CTimedRule = x
            Dim ruleY As CTimedRule = y

            If ruleX.ExecutionOrder < ruleY.ExecutionOrder Then
                Return -1
            ElseIf ruleX.ExecutionOrder = ruleY.ExecutionOrder Then
                Return 0
            Else
                Return 1
            End If

            On Error GoTo 0
            Exit Function

ErrorHandler:
            YSUtil_MsgBox("Error occurred. Reason: " & Err.Description, MsgBoxResult.Ok, "TimedEmailOrganizer.CTimedRules.CSortComparer.Compare")
        End Function

    End Class

End Class
