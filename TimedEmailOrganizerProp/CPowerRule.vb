' Wraps a live Outlook rule, passing each standard Rule member straight through to it, and adds
' validation and merging on top. Invalid walks the rule's enabled actions and flags categories,
' recipients or folders that cannot be found, leaving the last reason in m_invalidDescription.
' AppendConditions folds another rule's conditions into this one, but only after
' AreConditionsRestorable and AreConditionsIdentical both agree. It uses AppendTextToList for
' string-array conditions and AppendRecipientsToList for recipient conditions. Errors in these
' methods are caught locally and shown through YSUtil_MsgBox rather than thrown, so callers see
' failure only as a False or partial result, or not at all from Execute.
Option Compare Text

Imports System.Collections.ObjectModel
Imports Microsoft.Office.Interop
Imports ElnetoShared

<Serializable()> _
Partial Public Class CPowerRule
    Implements Outlook.Rule

    ''' <summary>
    ''' The wrapped Outlook rule that every pass-through member reads and writes, so changes made
    ''' here act on that live object rather than on a copy held by this class.
    ''' </summary>
    Private m_olRule As Outlook.Rule
    ''' <summary>
    ''' Holds the reason from the most recent failing check in Invalid; it is only written on
    ''' failure, so it is meaningful only after Invalid has returned True.
    ''' </summary>
    Private m_invalidDescription As String
    Private m_folderShortName As String
    Private m_folderLongName As String
    ''' <summary>
    ''' When True the display uses short folder names; the constructor sets it from a stored setting
    ''' and the UseFolderShortNames property can change it later.
    ''' </summary>
    Private m_useFolderShortNames As Boolean
    ''' <summary>
    ''' Backing list for ContactNames; the constructor creates it empty, so ContactNames never meets
    ''' a Nothing list.
    ''' </summary>
    Private m_contactsList As Specialized.StringCollection

    Private m_allowableConditions As Collection(Of Object)
    Private m_allowableActions As Collection(Of Object)
    Private m_allowableExceptions As Collection(Of Object)
    Private m_ruleACEList As Collection(Of String)
    '-------------------------------------------------
    Public Sub New(ByVal olRule As Outlook.Rule)
        ' Declared Integer, so the string read by GetSetting is converted implicitly; a stored
        ' value that is not numeric would raise a conversion error here.
        Dim doFullPaths As Integer

        ' Set the initial value for the "viewing style" full
        doFullPaths = Microsoft.VisualBasic.GetSetting(YSUtil_GetAppTitle(), "TimedEmailOrganizer", "DisplayFullFolderPaths", "0")
        ' Any nonzero stored value means full paths, so "1" gives m_useFolderShortNames = False,
        ' while the default "0" keeps short names.
        If doFullPaths Then
            m_useFolderShortNames = False
        Else
            m_useFolderShortNames = True
        End If
        ' The given rule is stored as is and not checked; a Nothing rule makes every pass-through
        ' member below fail when used.
        m_olRule = olRule
        m_contactsList = New Specialized.StringCollection
    End Sub
    'the following are all properties of the .NET Outlook Rule object
    Public ReadOnly Property Actions() As Outlook.RuleActions Implements Outlook._Rule.Actions
        Get
            ' From here through Session each member forwards to m_olRule, so reads and writes go
            ' straight to the underlying Outlook rule.
            Return m_olRule.Actions
        End Get
    End Property
    Public ReadOnly Property Application() As Outlook.Application Implements Outlook._Rule.Application
        Get
            Return m_olRule.Application
        End Get
    End Property
    Public ReadOnly Property [Class]() As Outlook.OlObjectClass Implements Outlook._Rule.[Class]
        Get
            Return m_olRule.Class
        End Get
    End Property
    Public ReadOnly Property Conditions() As Outlook.RuleConditions Implements Outlook._Rule.Conditions
        Get
            Return m_olRule.Conditions
        End Get
    End Property
    Public Property Enabled() As Boolean Implements Outlook._Rule.Enabled
        Get
            Return m_olRule.Enabled
        End Get
        Set(ByVal value As Boolean)
            ' Only changes the rule object in memory; in the Outlook object model, rule changes
            ' persist only once the owning Rules collection is saved.
            m_olRule.Enabled = value
        End Set
    End Property
    Public ReadOnly Property Exceptions() As Outlook.RuleConditions Implements Outlook._Rule.Exceptions
        Get
            Return m_olRule.Exceptions
        End Get
    End Property
    Public Sub Execute(Optional ByVal ShowProgress As Object = Nothing, Optional ByVal Folder As Object = Nothing, Optional ByVal IncludeSubfolders As Object = Nothing, Optional ByVal RuleExecuteOption As Object = Nothing) Implements Outlook._Rule.Execute

        ' Any failure in the wrapped Execute is caught here and never reaches the caller, who
        ' cannot tell from this Sub whether the rule ran.
        On Error GoTo errorHandler
        m_olRule.Execute(ShowProgress, Folder, IncludeSubfolders, RuleExecuteOption)
        Exit Sub
errorHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.CPowerRule.Execute")
        ' Folder is read late-bound as an Object, so .Name is only touched when a folder was
        ' passed; a Nothing folder shows as an empty name.
        Call YSUtil_MsgBox("Error occurred while running rule '" & m_olRule.Name & "' on folder '" & If(Folder Is Nothing, "", Folder.Name) & "'", , "TimedEmailOrganizer.CPowerRule.Execute")
    End Sub
    Public Property ExecutionOrder() As Integer Implements Outlook._Rule.ExecutionOrder
        Get
            Return m_olRule.ExecutionOrder
        End Get
        Set(ByVal value As Integer)
            ' Changing the order only reorders this rule among the others in memory; it has the
            ' same persistence rule as Enabled.
            m_olRule.ExecutionOrder = value
        End Set
    End Property
    Public ReadOnly Property IsLocalRule() As Boolean Implements Outlook._Rule.IsLocalRule
        Get
            Return m_olRule.IsLocalRule
        End Get
    End Property
    Public Property Name() As String Implements Outlook._Rule.Name
        Get
            Return m_olRule.Name
        End Get
        Set(ByVal value As String)
            m_olRule.Name = value
        End Set
    End Property
    Public ReadOnly Property Parent() As Object Implements Outlook._Rule.Parent
        Get
            Return m_olRule.Parent
        End Get
    End Property
    Public ReadOnly Property RuleType() As Outlook.OlRuleType Implements Outlook._Rule.RuleType
        Get
            Return m_olRule.RuleType
        End Get
    End Property
    Public ReadOnly Property Session() As Outlook.NameSpace Implements Outlook._Rule.Session
        Get
            Return m_olRule.Session
        End Get
    End Property
    '-------------------------------------------------
    Public Function InvalidDescription() As String
        Return m_invalidDescription
    End Function
    ''' <summary>
    ''' Returns the stored field regardless of UseFolderShortNames; the flag does not switch which
    ''' name this property gives.
    ''' </summary>
    Public ReadOnly Property FolderShortName() As String
        Get
            Return m_folderShortName
        End Get
    End Property
    Public ReadOnly Property FolderLongName() As String
        Get
            Return m_folderLongName
        End Get
    End Property
    Public Property UseFolderShortNames() As Boolean
        Get
            Return m_useFolderShortNames
        End Get
        Set(ByVal value As Boolean)
            m_useFolderShortNames = value
        End Set
    End Property
    ''' <summary>
    ''' Joins the contact names with "; " between entries, so {"Ann", "Bob"} gives "Ann; Bob", one
    ''' name gives just that name, and an empty list gives "".
    ''' </summary>
    Public ReadOnly Property ContactNames() As String
        Get
            Dim thisName As String = ""
            Dim ii As Integer

            For ii = 0 To m_contactsList.Count - 1
                ' The separator is added before every entry except the first, so no trailing "; "
                ' is left at the end.
                If ii > 0 Then
                    thisName = thisName & "; "
                End If
                thisName = thisName & m_contactsList.Item(ii)
            Next
            Return thisName
        End Get
    End Property
    '-------------------------------------------------
    Public Function Invalid() As Boolean
        ' Starts False and is only ever set to True, so a single failing action makes the whole
        ' result True.
        Dim invalidBool As Boolean
        Dim iAction As Outlook.RuleAction
        Dim iAssignCategory As Outlook.AssignToCategoryRuleAction
        Dim iCc As Outlook.SendRuleAction
        Dim iCopyToFolder As Outlook.MoveOrCopyRuleAction
        Dim iForward As Outlook.SendRuleAction
        Dim iForwardAsAttachment As Outlook.SendRuleAction
        Dim iMove As Outlook.MoveOrCopyRuleAction
        Dim iRedirect As Outlook.SendRuleAction
        Dim index As Integer
        Dim numActions As String
        Dim olActions As Outlook.RuleActions
        Dim recips As Outlook.Recipients
        Dim resolvedBool As Boolean
        Dim searchString As String
        Dim theCategoryNames As String()
        Dim theField As String
        Dim theStringLocation As Integer
        Dim theStringSearchOption As Integer
        Dim theUserCategories As Outlook.Categories
        Dim theUserCategory As Outlook.Category
        Dim theUserCategoryFound As Boolean
        Dim ucIndex As Integer
        Dim ucCount As Integer

        On Error GoTo errorHandler
        invalidBool = False

        ' Outlook rule collections are indexed from 1, which is why the loop below runs from 1 to
        ' Count.
        olActions = m_olRule.Actions()
        ' The count is held in a String and converted back with CInt for the loop bound; a rule
        ' with no actions skips the loop and Invalid returns False.
        numActions = olActions.Count

        'loop through the actions of the rule and check each enabled one
        For index = 1 To CInt(numActions)
            ' Only the action type is read from the indexed item; each branch then fetches the
            ' typed action from the RuleActions collection to reach its type-specific members.
            iAction = olActions(index)
            If iAction.Enabled = True Then
                If iAction.ActionType = Outlook.OlRuleActionType.olRuleActionAssignToCategory Then
                    iAssignCategory = olActions.AssignToCategory
                    If iAssignCategory.Enabled = True Then
                        theCategoryNames = iAssignCategory.Categories()
                        ' theField is the text built from the assigned category names; it is both
                        ' the search target below and the name quoted in the warning.
                        theField = FetchTextFromList(theCategoryNames, False)
                        theUserCategories = m_olRule.Session.Categories
                        theUserCategoryFound = False
                        searchString = theField
                        ' Text comparison makes the search case-insensitive, so a user category
                        ' "work" still matches an assigned "Work".
                        theStringSearchOption = CompareMethod.Text
                        ucCount = theUserCategories.Count
                        ' With no user categories at all the loop runs zero times,
                        ' theUserCategoryFound stays False, and the warning is always raised.
                        For ucIndex = 1 To ucCount
                            theUserCategory = theUserCategories.Item(ucIndex)
                            ' searchString holds each assigned name in single quotes, so the quoted
                            ' category name matches a whole name only. One match among several
                            ' assigned names is enough to pass.
                            theStringLocation = InStr(searchString, "'" & theUserCategory.Name & "'", CType(theStringSearchOption, CompareMethod))
                            If theStringLocation > 0 Then
                                theUserCategoryFound = True
                                ' Jumping to DoneCategoriesSearch skips the not-found check, so
                                ' the first matching user category ends the search.
                                GoTo DoneCategoriesSearch
                            End If
                        Next
                        If theUserCategoryFound = False Then
                            invalidBool = True
                            ' Invalid still returns True for this case; only the description text
                            ' tells a missing category apart from the harder failures below.
                            m_invalidDescription = "There is no '" & theField & "' category. This is a warning only, not an error."
                        End If
DoneCategoriesSearch:
                    End If
                    ' Clearing the typed action variable after each branch only drops this
                    ' method's reference; it does not alter the rule.
                    iAssignCategory = Nothing
                ElseIf iAction.ActionType = Outlook.OlRuleActionType.olRuleActionCcMessage Then
                    iCc = olActions.CC
                    If iCc.Enabled = True Then
                        ' CC, Forward, ForwardAsAttachment and Redirect all use the same check: a
                        ' missing Recipients collection or a failed ResolveAll marks the rule
                        ' invalid.
                        recips = iCc.Recipients
                        If recips Is Nothing Then
                            invalidBool = True
                            m_invalidDescription = "Could not resolve the recipients"
                        Else
                            ' ResolveAll returns False when at least one recipient in the
                            ' collection cannot be resolved, so one bad address fails the whole
                            ' action.
                            resolvedBool = recips.ResolveAll()
                            If resolvedBool = False Then
                                invalidBool = True
                                m_invalidDescription = "Could not resolve the recipients"
                            End If
                        End If
                    End If
                    iCc = Nothing
                ElseIf iAction.ActionType = Outlook.OlRuleActionType.olRuleActionCopyToFolder Then
                    iCopyToFolder = olActions.CopyToFolder
                    Dim iFolder As Outlook.MAPIFolder
                    If iCopyToFolder.Enabled = True Then
                        ' A copy action is judged only by whether its target folder reads back as
                        ' Nothing; the folder's contents and access are not checked.
                        iFolder = iCopyToFolder.Folder
                        If iFolder Is Nothing Then
                            invalidBool = True
                            m_invalidDescription = "Invalid folder"
                        End If
                        iFolder = Nothing
                    End If
                    iCopyToFolder = Nothing
                ElseIf iAction.ActionType = Outlook.OlRuleActionType.olRuleActionForward Then
                    iForward = olActions.Forward
                    If iForward.Enabled = True Then
                        recips = iForward.Recipients
                        If recips Is Nothing Then
                            invalidBool = True
                            m_invalidDescription = "Could not resolve the recipients"
                        Else
                            resolvedBool = recips.ResolveAll()
                            If resolvedBool = False Then
                                invalidBool = True
                                m_invalidDescription = "Could not resolve the recipients"
                            End If
                        End If
                    End If
                    iForward = Nothing
                ElseIf iAction.ActionType = Outlook.OlRuleActionType.olRuleActionForwardAsAttachment Then
                    iForwardAsAttachment = olActions.ForwardAsAttachment
                    If iForwardAsAttachment.Enabled = True Then
                        recips = iForwardAsAttachment.Recipients
                        If recips Is Nothing Then
                            invalidBool = True
                            m_invalidDescription = "Could not resolve the recipients"
                        Else
                            resolvedBool = recips.ResolveAll()
                            If resolvedBool = False Then
                                invalidBool = True
                                m_invalidDescription = "Could not resolve the recipients"
                            End If
                        End If
                    End If
                    iForwardAsAttachment = Nothing
                ElseIf iAction.ActionType = Outlook.OlRuleActionType.olRuleActionMoveToFolder Then
                    iMove = olActions.MoveToFolder
                    If iMove.Enabled = True Then
                        Dim iFolder As Outlook.MAPIFolder
                        ' Same test as the copy branch, applied to the move action's target
                        ' folder.
                        iFolder = iMove.Folder
                        If iFolder Is Nothing Then
                            invalidBool = True
                            m_invalidDescription = "Invalid folder"
                        End If
                        iFolder = Nothing
                    End If
                    iMove = Nothing
                ElseIf iAction.ActionType = Outlook.OlRuleActionType.olRuleActionRedirect Then
                    iRedirect = olActions.Redirect
                    If iRedirect.Enabled = True Then
                        recips = iRedirect.Recipients
                        If recips Is Nothing Then
                            invalidBool = True
                            m_invalidDescription = "Could not resolve the recipients"
                        Else
                            resolvedBool = recips.ResolveAll()
                            If resolvedBool = False Then
                                invalidBool = True
                                m_invalidDescription = "Could not resolve the recipients"
                            End If
                        End If
                    End If
                    iRedirect = Nothing
                End If
            End If
        Next
        ' Returning here keeps the normal path out of the error handler below.
        Return invalidBool
errorHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.CPowerRule.Invalid")
        ' After an error the result covers only actions checked before the failing one; later
        ' actions are never examined.
        Return invalidBool

    End Function
    ''' <summary>
    ''' Merges the enabled conditions of another rule into this rule's live conditions and returns
    ''' True only if every enabled condition could be merged.
    ''' </summary>
    Public Function AppendConditions(ByVal theGivenConditions As Outlook.RuleConditions) As Boolean
        Dim iCondition As Outlook.RuleCondition
        Dim iIndex As Integer
        Dim befconditions As Outlook.RuleConditions
        Dim isRestorable As Boolean
        Dim olAddressList As Outlook.AddressList
        Dim olOtherAddressList As Outlook.AddressList
        Dim numConditions As Integer
        Dim currTextRuleCondition As Outlook.TextRuleCondition
        Dim workList() As String
        Dim currCategoryConditions As Outlook.CategoryRuleCondition
        Dim currAddressRuleCondition As Outlook.AddressRuleCondition
        'need to find a specified condition in this rule object and update

        On Error GoTo errorHandler

        ' Holds this rule's own Conditions, so each assignment below edits the wrapped rule in
        ' memory.
        befconditions = m_olRule.Conditions
        ' Both gates must pass before anything is changed; if either fails, the method returns
        ' False without touching this rule.
        isRestorable = AreConditionsRestorable(theGivenConditions)
        If isRestorable Then
            ' Because the enabled condition types must already match one for one, the loop only
            ' extends conditions this rule already has and never adds a new kind.
            isRestorable = AreConditionsIdentical(theGivenConditions)
            If isRestorable Then
                numConditions = theGivenConditions.Count
                For iIndex = 1 To numConditions
                    iCondition = theGivenConditions.Item(iIndex)
                    ' Disabled conditions in the given rule are ignored and leave this rule's
                    ' matching condition as it is.
                    If iCondition.Enabled() = True Then
                        'the following condition must be true, then append data
                        If iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionAccount Then
                            befconditions.Account.Enabled = True
                            ' Account, FormName and Importance hold single values, so the given
                            ' value replaces this rule's value instead of being merged.
                            befconditions.Account.Account = theGivenConditions.Account.Account
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionAnyCategory Then
                            ' Conditions with no data of their own, such as AnyCategory, CC,
                            ' HasAttachment or OnlyToMe, only need to stay enabled.
                            befconditions.AnyCategory.Enabled = True
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionBody Then
                            befconditions.Body.Enabled = True
                            ' With no existing text the given array is taken as is; otherwise the
                            ' lists are concatenated, so {"invoice"} plus {"receipt"} becomes
                            ' {"invoice", "receipt"}, with duplicates kept.
                            If befconditions.Body.Text Is Nothing Then
                                befconditions.Body.Text = theGivenConditions.Body.Text
                            Else
                                currTextRuleCondition = befconditions.Body
                                workList = CType(currTextRuleCondition.Text, String())
                                AppendTextToList(workList, CType(theGivenConditions.Body.Text, String()))
                                ' AppendTextToList replaces workList through ByRef, and the
                                ' extended array is assigned back to the condition property here.
                                currTextRuleCondition.Text = workList
                            End If
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionBodyOrSubject Then
                            befconditions.BodyOrSubject.Enabled = True
                            If befconditions.BodyOrSubject.Text Is Nothing Then
                                befconditions.BodyOrSubject.Text = theGivenConditions.BodyOrSubject.Text
                            Else
                                currTextRuleCondition = befconditions.BodyOrSubject
                                workList = CType(currTextRuleCondition.Text, String())
                                AppendTextToList(workList, CType(theGivenConditions.BodyOrSubject.Text, String()))
                                currTextRuleCondition.Text = workList
                            End If
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionCategory Then
                            befconditions.Category.Enabled = True
                            If befconditions.Category.Categories Is Nothing Then
                                ' Category names merge by the same empty-or-append rule as the
                                ' text conditions.
                                befconditions.Category.Categories = theGivenConditions.Category.Categories
                            Else
                                currCategoryConditions = befconditions.Category
                                workList = CType(currCategoryConditions.Categories, String())
                                AppendTextToList(workList, CType(theGivenConditions.Category.Categories, String()))
                                currCategoryConditions.Categories = workList
                            End If
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionCc Then
                            befconditions.CC.Enabled = True
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionDateRange Then
                            'goto for breakout
                            isRestorable = False
                            ' Condition types without a merge rule set isRestorable to False and
                            ' leave the loop; this and the similar branches below end the whole
                            ' merge.
                            GoTo breakoutOfForLoop
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFlaggedForAction Then
                            'goto for breakout
                            isRestorable = False
                            GoTo breakoutOfForLoop
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFormName Then
                            befconditions.FormName.Enabled = True
                            befconditions.FormName.FormName = theGivenConditions.FormName.FormName
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFrom Then
                            befconditions.From.Enabled = True
                            ' Sender recipients are added one by one through
                            ' AppendRecipientsToList, which also tries to resolve each new entry.
                            AppendRecipientsToList(befconditions.From.Recipients, theGivenConditions.From.Recipients)
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFromAnyRssFeed Then
                            befconditions.FromAnyRSSFeed.Enabled = True
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionFromRssFeed Then
                            'goto for breakout
                            isRestorable = False
                            GoTo breakoutOfForLoop
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionHasAttachment Then
                            befconditions.HasAttachment.Enabled = True
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionImportance Then
                            befconditions.Importance.Enabled = True
                            befconditions.Importance.Importance = theGivenConditions.Importance.Importance
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionLocalMachineOnly Then
                            befconditions.OnLocalMachine.Enabled = True
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionMeetingInviteOrUpdate Then
                            befconditions.MeetingInviteOrUpdate.Enabled = True
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionMessageHeader Then
                            befconditions.MessageHeader.Enabled = True
                            If befconditions.MessageHeader.Text Is Nothing Then
                                befconditions.MessageHeader.Text = theGivenConditions.MessageHeader.Text
                            Else
                                currTextRuleCondition = befconditions.MessageHeader
                                workList = CType(currTextRuleCondition.Text, String())
                                AppendTextToList(workList, CType(theGivenConditions.MessageHeader.Text, String()))
                                currTextRuleCondition.Text = workList
                            End If
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionNotTo Then
                            befconditions.NotTo.Enabled = True
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionOnlyToMe Then
                            befconditions.OnlyToMe.Enabled = True
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionOOF Then
                            'goto for breakout
                            isRestorable = False
                            GoTo breakoutOfForLoop
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionOtherMachine Then
                            ' Conditions of the OtherMachine type are passed over without a change
                            ' and without failing the merge.
                            GoTo continueInLoop
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionProperty Then
                            'goto for breakout
                            isRestorable = False
                            GoTo breakoutOfForLoop
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionRecipientAddress Then
                            befconditions.RecipientAddress.Enabled = True
                            If befconditions.RecipientAddress.Address Is Nothing Then
                                ' Recipient and sender addresses merge by the same empty-or-append
                                ' rule as the text conditions.
                                befconditions.RecipientAddress.Address = theGivenConditions.RecipientAddress.Address
                            Else
                                currAddressRuleCondition = befconditions.RecipientAddress
                                workList = CType(currAddressRuleCondition.Address, String())
                                AppendTextToList(workList, CType(theGivenConditions.RecipientAddress.Address, String()))
                                currAddressRuleCondition.Address = workList
                            End If
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSenderAddress Then
                            befconditions.SenderAddress.Enabled = True
                            If befconditions.SenderAddress.Address Is Nothing Then
                                befconditions.SenderAddress.Address = theGivenConditions.SenderAddress.Address
                            Else
                                currAddressRuleCondition = befconditions.SenderAddress
                                workList = CType(currAddressRuleCondition.Address, String())
                                AppendTextToList(workList, CType(theGivenConditions.SenderAddress.Address, String()))
                                currAddressRuleCondition.Address = workList
                            End If
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSenderInAddressBook Then
                            If befconditions.SenderInAddressList.AddressList IsNot Nothing Then
                                ' Only the entry at item(0) of each address list is compared, by
                                ' name; under Option Compare Text "GAL" and "gal" count as equal.
                                olAddressList = CType(befconditions.SenderInAddressList.AddressList.item(0), Outlook.AddressList)
                                olOtherAddressList = CType(theGivenConditions.SenderInAddressList.AddressList.item(0), Outlook.AddressList)
                                If olAddressList.Name <> olOtherAddressList.Name Then
                                    'goto for breakout
                                    isRestorable = False
                                    ' Two different address lists cannot be combined, so a name
                                    ' mismatch ends the merge as not restorable.
                                    GoTo breakoutOfForLoop
                                End If
                                befconditions.SenderInAddressList.Enabled = True
                            Else
                                befconditions.SenderInAddressList.Enabled = True
                                ' With no address list of its own, this rule takes the given
                                ' rule's address list whole.
                                befconditions.SenderInAddressList.AddressList = theGivenConditions.SenderInAddressList.AddressList

                            End If
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSensitivity Then
                            'goto for breakout
                            isRestorable = False
                            GoTo breakoutOfForLoop
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSentTo Then
                            befconditions.SentTo.Enabled = True
                            AppendRecipientsToList(befconditions.SentTo.Recipients, theGivenConditions.SentTo.Recipients)
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSizeRange Then
                            'goto for breakout
                            isRestorable = False
                            GoTo breakoutOfForLoop
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionSubject Then
                            befconditions.Subject.Enabled = True
                            If befconditions.Subject.Text Is Nothing Then
                                befconditions.Subject.Text = theGivenConditions.Subject.Text
                            Else
                                currTextRuleCondition = befconditions.Subject
                                workList = CType(currTextRuleCondition.Text, String())
                                AppendTextToList(workList, CType(theGivenConditions.Subject.Text, String()))
                                currTextRuleCondition.Text = workList
                            End If
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionTo Then
                            befconditions.ToMe.Enabled = True
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionToOrCc Then
                            befconditions.ToOrCc.Enabled = True
                        ElseIf iCondition.ConditionType = Outlook.OlRuleConditionType.olConditionUnknown Then
                            'goto for breakout
                            isRestorable = False
                            GoTo breakoutOfForLoop
                        End If
                    End If
continueInLoop:
                Next
            End If
' Reaching this label does not undo edits already made to earlier conditions in the loop.
breakoutOfForLoop:
        End If
        befconditions = Nothing
        ' True only when both gates passed and the loop finished without a breakout.
        Return isRestorable
errorHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.CPowerRule.AreConditionsRestorable")
        ' An error returns False, but any condition changes made before the error stay on the
        ' rule.
        Return False
    End Function
    ''' <summary>
    ''' Appends every entry of theGivenTextList to the end of theOriginalTextList; ByRef is needed
    ''' because Array.Resize hands back a new array that must reach the caller.
    ''' </summary>
    Private Sub AppendTextToList(ByRef theOriginalTextList As String(), ByVal theGivenTextList As String())
        Dim ii As Integer
        Dim jj As Integer
        Dim kk As Integer

        On Error GoTo errorHandler
        ' jj is the first free slot after resizing; with original {"a", "b"} and given {"c"}, jj =
        ' 2 and kk = 3, giving {"a", "b", "c"}.
        jj = theOriginalTextList.Length
        ' If theGivenTextList is Nothing, reading its Length fails here before the resize, so the
        ' caller's array is left unchanged and only a message is shown.
        kk = theOriginalTextList.Length + theGivenTextList.Length
        Array.Resize(theOriginalTextList, kk)
        For ii = 0 To theGivenTextList.Length - 1
            theOriginalTextList(jj + ii) = theGivenTextList(ii)
        Next
        Exit Sub
errorHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.CPowerRule.AppendTextToList")

    End Sub
    ''' <summary>
    ''' Adds each recipient of the given list to the original list by name, then tries stronger ways
    ''' to resolve it whenever the plain name does not resolve.
    ''' </summary>
    Private Sub AppendRecipientsToList(ByVal theOriginalRecipientList As Outlook.Recipients, ByVal theGivenRecipientList As Outlook.Recipients)
        Dim jj As Integer
        Dim currRecip As Outlook.Recipient
        Dim currName As String
        Dim currType As String
        Dim currAddress As String
        Dim newRecip As Outlook.Recipient
        Dim oneOffEntryID As String
        Dim currAddressEntry As Outlook.AddressEntry
        Dim currRes As Boolean
        Dim rdoSession As Redemption.RDOSession
        Dim olSession As Outlook.NameSpace

        'add the new recips into the old recip list
        On Error GoTo errorHandler
        ' Recipients are indexed from 1; an empty given list adds nothing.
        For jj = 1 To theGivenRecipientList.Count
            currRecip = theGivenRecipientList.Item(jj)
            currName = currRecip.Name
            ' The new entry is created from the display name only, so resolving it depends on that
            ' name matching an address book entry.
            newRecip = theOriginalRecipientList.Add(currName)
            If newRecip.Resolved = False Then
                currRes = newRecip.Resolve

                If currRes = False Then
                    ' SMTP is the assumed type when the source recipient has no address entry to
                    ' read a type from.
                    currType = "SMTP"
                    If currRecip.AddressEntry IsNot Nothing Then
                        currType = currRecip.AddressEntry.Type
                    End If
                    ' An Exchange-type recipient gets a second plain Resolve attempt; under Option
                    ' Compare Text the type test ignores case.
                    If currType = "EX" Then
                        currRes = newRecip.Resolve
                    End If
                    If currRecip.AddressEntry IsNot Nothing Then
                        ' Copying the source recipient's address entry onto the new entry ties it
                        ' to the same address before resolving again.
                        newRecip.AddressEntry = currRecip.AddressEntry
                        currRes = newRecip.Resolve
                    End If
                    If currRes = False Then
                        olSession = Me.m_olRule.Session
                        ' Last resort: an RDO session is created and given the Outlook session's
                        ' MAPI object, so both work on the same logged-on profile.
                        rdoSession = CreateObject("SSOutlook.SSRDOSession")
                        rdoSession.MAPIOBJECT = olSession.MAPIOBJECT
                        currAddress = currRecip.Address
                        ' A one-off entry ID is built from the name, the type found above and the
                        ' source address, then turned back into an Outlook AddressEntry.
                        oneOffEntryID = rdoSession.CreateOneOffEntryID(currName, currType, currAddress)
                        currAddressEntry = olSession.GetAddressEntryFromID(oneOffEntryID)
                        newRecip.AddressEntry = currAddressEntry
                        ' Recipients that still fail to resolve stay in the list unresolved;
                        ' nothing here removes them.
                        If newRecip.Resolved = False Then
                            currRes = newRecip.Resolve
                        End If
                        olSession = Nothing
                        rdoSession = Nothing
                        currAddressEntry = Nothing
                    End If
                End If
            End If
            currRecip = Nothing
            newRecip = Nothing
        Next
        Exit Sub
errorHandler:
        ' An error ends the loop early; recipients already added stay in the original list.
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.CPowerRule.AppendRecipientsToList")

    End Sub

    ''' <summary>
    ''' Returns True only when the enabled condition types of this rule and of the given conditions
    ''' match in count and in position.
    ''' </summary>
    Public Function AreConditionsIdentical(ByVal theGivenConditions As Outlook.RuleConditions) As Boolean
        Dim AreEnabledConditionsIdentical As Boolean = False
        Dim befConditionList As Collection(Of Outlook.OlRuleConditionType)
        Dim theGivenConditionList As Collection(Of Outlook.OlRuleConditionType)
        Dim befCondition As Outlook.OlRuleConditionType
        Dim theGivenCondition As Outlook.OlRuleConditionType
        Dim ii As Integer

        ' EnabledConditionsList is called with Nothing for one list and with the given conditions
        ' for the other, and the two results are compared.
        On Error GoTo errorHandler
        'get a befcondition list of only those enabled
        befConditionList = EnabledConditionsList(Nothing)

        'get a thegiven list of only those enabled
        theGivenConditionList = EnabledConditionsList(theGivenConditions)

        'Now ready to check that they are identical
        'first check that they have the same number of entries
        'then check the entries are identical
        If befConditionList.Count = theGivenConditionList.Count Then
            ' The function name is used as the result variable, so setting it True here and False
            ' on a mismatch sets the final return value.
            AreConditionsIdentical = True
            ' The comparison is positional, so {Subject, From} against {Subject, From} gives True,
            ' while {From, Subject} fails at index 0 even though the same types are present.
            For ii = 0 To befConditionList.Count - 1
                befCondition = befConditionList(ii)
                theGivenCondition = theGivenConditionList(ii)
                If befCondition <> theGivenCondition Then
                    AreConditionsIdentical = False
                    Exit For

                End If
            Next
        Else
            ' Counts that differ, such as two enabled types against one, return False at once
            ' without comparing entries.
            Return AreEnabledConditionsIdentical
        End If
        Return AreConditionsIdentical
errorHandler:
        Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.CPowerRule.AreConditionsIdentical")
        ' AreEnabledConditionsIdentical is never changed from False, so any error during the
        ' comparison returns False.
        Return AreEnabledConditionsIdentical

    End Function

End Class
