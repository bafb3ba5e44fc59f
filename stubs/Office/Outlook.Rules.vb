' Stand-in for the mail client's object model (Microsoft.Office.Interop.Outlook), a host program that
' is not rebuilt here: the client's own mail rules. Store.GetRules gives the store's rules, kept in
' memory for the life of the process. Like the client, every rule carries one object for each kind of
' condition, exception and action, all disabled until set, so a rule can be described, backed up,
' restored and cleaned.

Namespace Global.Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' RulesClass.ForStore keeps one rule list per StoreID in a shared, locked dictionary. Each
    ''' RuleClass builds its Conditions and Exceptions as two separate RuleConditionsClass objects
    ''' and its Actions as one RuleActionsClass. Those actions keep a reference to the rule, so
    ''' MoveOrCopyRuleActionClass can ask the rule's session, through its store, whether the target
    ''' folder still exists. ExecutionOrder is only the rule's place in that list, so Create, Remove
    ''' and setting it shift the order of other rules. Unlike the client, Save writes and checks
    ''' nothing, and Execute always throws.
    ''' </summary>
    Public Interface _Rule
        ReadOnly Property Actions As RuleActions
        ReadOnly Property Application As Application
        ReadOnly Property [Class] As OlObjectClass
        ReadOnly Property Conditions As RuleConditions
        Property Enabled As Boolean
        ReadOnly Property Exceptions As RuleConditions
        Sub Execute(Optional ShowProgress As Object = Nothing, Optional Folder As Object = Nothing, Optional IncludeSubfolders As Object = Nothing, Optional RuleExecuteOption As Object = Nothing)
        Property ExecutionOrder As Integer
        ReadOnly Property IsLocalRule As Boolean
        Property Name As String
        ReadOnly Property Parent As Object
        ReadOnly Property RuleType As OlRuleType
        ReadOnly Property Session As [NameSpace]
    End Interface

    Public Interface Rule
        Inherits _Rule
    End Interface

    Public Interface Rules
        ReadOnly Property Count As Integer
        Function Item(Index As Object) As Rule
        Function Create(Name As String, RuleType As OlRuleType) As Rule
        Sub Remove(Index As Object)
        Sub Save(Optional ShowProgress As Object = Nothing)
    End Interface

    Public Interface RuleCondition
        Property Enabled As Boolean
        ReadOnly Property ConditionType As OlRuleConditionType
    End Interface

    Public Interface AccountRuleCondition : Inherits RuleCondition
        Property Account As Account
    End Interface

    Public Interface TextRuleCondition : Inherits RuleCondition
        Property Text As Object
    End Interface

    Public Interface CategoryRuleCondition : Inherits RuleCondition
        Property Categories As Object
    End Interface

    Public Interface FormNameRuleCondition : Inherits RuleCondition
        Property FormName As Object
    End Interface

    Public Interface ToOrFromRuleCondition : Inherits RuleCondition
        ReadOnly Property Recipients As Recipients
    End Interface

    Public Interface FromRssFeedRuleCondition : Inherits RuleCondition
        Property FromRssFeed As Object
    End Interface

    Public Interface ImportanceRuleCondition : Inherits RuleCondition
        Property Importance As OlImportance
    End Interface

    Public Interface AddressRuleCondition : Inherits RuleCondition
        Property Address As Object
    End Interface

    Public Interface SenderInAddressListRuleCondition : Inherits RuleCondition
        Property AddressList As Object
    End Interface

    Public Interface RuleConditions
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(Index As Integer) As RuleCondition
        ReadOnly Property Account As AccountRuleCondition
        ReadOnly Property AnyCategory As RuleCondition
        ReadOnly Property Body As TextRuleCondition
        ReadOnly Property BodyOrSubject As TextRuleCondition
        ReadOnly Property Category As CategoryRuleCondition
        ReadOnly Property CC As RuleCondition
        ReadOnly Property FormName As FormNameRuleCondition
        ReadOnly Property [From] As ToOrFromRuleCondition
        ReadOnly Property FromAnyRSSFeed As RuleCondition
        ReadOnly Property FromRssFeed As FromRssFeedRuleCondition
        ReadOnly Property HasAttachment As RuleCondition
        ReadOnly Property Importance As ImportanceRuleCondition
        ReadOnly Property MeetingInviteOrUpdate As RuleCondition
        ReadOnly Property MessageHeader As TextRuleCondition
        ReadOnly Property NotTo As RuleCondition
        ReadOnly Property OnLocalMachine As RuleCondition
        ReadOnly Property OnlyToMe As RuleCondition
        ReadOnly Property OnOtherMachine As RuleCondition
        ReadOnly Property RecipientAddress As AddressRuleCondition
        ReadOnly Property SenderAddress As AddressRuleCondition
        ReadOnly Property SenderInAddressList As SenderInAddressListRuleCondition
        ReadOnly Property SentTo As ToOrFromRuleCondition
        ReadOnly Property Subject As TextRuleCondition
        ReadOnly Property ToMe As RuleCondition
        ReadOnly Property ToOrCc As RuleCondition
    End Interface

    Public Interface RuleAction
        Property Enabled As Boolean
        ReadOnly Property ActionType As OlRuleActionType
    End Interface

    Public Interface AssignToCategoryRuleAction : Inherits RuleAction
        Property Categories As Object
    End Interface

    Public Interface SendRuleAction : Inherits RuleAction
        ReadOnly Property Recipients As Recipients
    End Interface

    Public Interface MoveOrCopyRuleAction : Inherits RuleAction
        Property Folder As MAPIFolder
    End Interface

    Public Interface MarkAsTaskRuleAction : Inherits RuleAction
        Property FlagTo As String
        Property MarkInterval As OlMarkInterval
    End Interface

    Public Interface NewItemAlertRuleAction : Inherits RuleAction
        Property Text As String
    End Interface

    Public Interface PlaySoundRuleAction : Inherits RuleAction
        Property FilePath As String
    End Interface

    Public Interface RuleActions
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(Index As Integer) As RuleAction
        ReadOnly Property AssignToCategory As AssignToCategoryRuleAction
        ReadOnly Property CC As SendRuleAction
        ReadOnly Property ClearCategories As RuleAction
        ReadOnly Property CopyToFolder As MoveOrCopyRuleAction
        ReadOnly Property Delete As RuleAction
        ReadOnly Property DeletePermanently As RuleAction
        ReadOnly Property DesktopAlert As RuleAction
        ReadOnly Property Forward As SendRuleAction
        ReadOnly Property ForwardAsAttachment As SendRuleAction
        ReadOnly Property MarkAsTask As MarkAsTaskRuleAction
        ReadOnly Property MoveToFolder As MoveOrCopyRuleAction
        ReadOnly Property NewItemAlert As NewItemAlertRuleAction
        ReadOnly Property NotifyDelivery As RuleAction
        ReadOnly Property NotifyRead As RuleAction
        ReadOnly Property PlaySound As PlaySoundRuleAction
        ReadOnly Property Redirect As SendRuleAction
        ReadOnly Property [Stop] As RuleAction
    End Interface

    ' The rules of one store. One object per store for the whole process, so rules added or
    ' removed stay until the process ends; Save has nothing further to write.
    Public Class RulesClass
        Implements Rules
        ''' <summary>
        ''' Keyed by StoreID and shared by the whole process, so unsaved edits stay visible to every
        ''' later ForStore call for that store. The client's GetRules returns the rules as last
        ''' saved, and edits not followed by Save are lost there.
        ''' </summary>
        Private Shared ReadOnly s_byStore As New Dictionary(Of String, RulesClass)
        Friend ReadOnly List As New List(Of RuleClass)
        Public ReadOnly Property Store As StoreClass

        Private Sub New(owner As StoreClass)
            Store = owner
        End Sub

        Friend Shared Function ForStore(owner As StoreClass) As RulesClass
            SyncLock s_byStore
                Dim rules As RulesClass = Nothing
                If Not s_byStore.TryGetValue(owner.StoreID, rules) Then
                    rules = New RulesClass(owner)
                    s_byStore(owner.StoreID) = rules
                End If
                Return rules
            End SyncLock
        End Function

        Public ReadOnly Property Count As Integer Implements Rules.Count
            Get
                Return List.Count
            End Get
        End Property

        ' A 1-based position or a rule name.
        Public Function Item(Index As Object) As Rule Implements Rules.Item
            ' A missing name raises ArgumentException and a bad position raises
            ' ArgumentOutOfRangeException here, where the client raises a COM error.
            If TypeOf Index Is String Then
                Dim found = List.FirstOrDefault(Function(r) String.Equals(r.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                If found Is Nothing Then Throw New ArgumentException("There is no rule named '" & CStr(Index) & "'.")
                Return found
            End If
            Return List(CInt(Index) - 1)
        End Function

        ' A new enabled rule, last in execution order, with every condition and action disabled.
        Public Function Create(Name As String, RuleType As OlRuleType) As Rule Implements Rules.Create
            Dim rule As New RuleClass(Me, Name, RuleType)
            List.Add(rule)
            Return rule
        End Function

        Public Sub Remove(Index As Object) Implements Rules.Remove
            List.Remove(CType(Item(Index), RuleClass))
        End Sub

        ''' <summary>
        ''' The client's Save writes the rules to the store and raises an error when a rule cannot
        ''' be saved. This stub writes nothing and checks nothing, so an enabled action left without
        ''' its data still passes.
        ''' </summary>
        Public Sub Save(Optional ShowProgress As Object = Nothing) Implements Rules.Save
        End Sub
    End Class

    Public Class RuleClass
        Implements Rule
        Private ReadOnly m_rules As RulesClass

        Friend Sub New(rules As RulesClass, ruleName As String, type As OlRuleType)
            m_rules = rules
            Name = ruleName
            RuleType = type
            Enabled = True
            Conditions = New RuleConditionsClass()
            Exceptions = New RuleConditionsClass()
            Actions = New RuleActionsClass(Me)
        End Sub

        Friend ReadOnly Property SessionClass As NameSpaceClass
            Get
                Return m_rules.Store.Session
            End Get
        End Property

        Public ReadOnly Property Actions As RuleActions Implements _Rule.Actions
        Public ReadOnly Property Conditions As RuleConditions Implements _Rule.Conditions
        Public ReadOnly Property Exceptions As RuleConditions Implements _Rule.Exceptions
        Public Property Enabled As Boolean Implements _Rule.Enabled
        Public Property Name As String Implements _Rule.Name
        Public ReadOnly Property RuleType As OlRuleType Implements _Rule.RuleType

        Public ReadOnly Property Application As Application Implements _Rule.Application
            Get
                Return SessionClass.Application
            End Get
        End Property

        Public ReadOnly Property [Class] As OlObjectClass Implements _Rule.Class
            Get
                Return OlObjectClass.olRule
            End Get
        End Property

        Public ReadOnly Property Parent As Object Implements _Rule.Parent
            Get
                Return m_rules
            End Get
        End Property

        Public ReadOnly Property Session As [NameSpace] Implements _Rule.Session
            Get
                Return SessionClass
            End Get
        End Property

        ' The position in the store's rules (1-based); setting it moves the rule there.
        Public Property ExecutionOrder As Integer Implements _Rule.ExecutionOrder
            Get
                Return m_rules.List.IndexOf(Me) + 1
            End Get
            Set(value As Integer)
                m_rules.List.Remove(Me)
                m_rules.List.Insert(Math.Max(0, Math.Min(value - 1, m_rules.List.Count)), Me)
            End Set
        End Property

        ' Client-side: limited to this computer, or alerting the user here.
        Public ReadOnly Property IsLocalRule As Boolean Implements _Rule.IsLocalRule
            Get
                Return Conditions.OnLocalMachine.Enabled OrElse Actions.DesktopAlert.Enabled OrElse Actions.NewItemAlert.Enabled OrElse Actions.PlaySound.Enabled
            End Get
        End Property

        ''' <summary>
        ''' The client's Rule.Execute applies the rule to the items of a folder. This stub always
        ''' throws NotSupportedException, whatever the arguments.
        ''' </summary>
        Public Sub Execute(Optional ShowProgress As Object = Nothing, Optional Folder As Object = Nothing, Optional IncludeSubfolders As Object = Nothing, Optional RuleExecuteOption As Object = Nothing) Implements _Rule.Execute
            Throw New NotSupportedException("Running a rule on demand is not available in this mail client.")
        End Sub
    End Class

    Public Class RuleConditionClass
        Implements RuleCondition
        Friend m_type As OlRuleConditionType
        Public Property Enabled As Boolean Implements RuleCondition.Enabled

        Public ReadOnly Property ConditionType As OlRuleConditionType Implements RuleCondition.ConditionType
            Get
                Return m_type
            End Get
        End Property
    End Class

    Public Class AccountRuleConditionClass : Inherits RuleConditionClass : Implements AccountRuleCondition
        Public Property Account As Account Implements AccountRuleCondition.Account
    End Class

    Public Class TextRuleConditionClass : Inherits RuleConditionClass : Implements TextRuleCondition
        Public Property Text As Object Implements TextRuleCondition.Text
    End Class

    Public Class CategoryRuleConditionClass : Inherits RuleConditionClass : Implements CategoryRuleCondition
        Public Property Categories As Object Implements CategoryRuleCondition.Categories
    End Class

    Public Class FormNameRuleConditionClass : Inherits RuleConditionClass : Implements FormNameRuleCondition
        Public Property FormName As Object Implements FormNameRuleCondition.FormName
    End Class

    Public Class FromRssFeedRuleConditionClass : Inherits RuleConditionClass : Implements FromRssFeedRuleCondition
        Public Property FromRssFeed As Object Implements FromRssFeedRuleCondition.FromRssFeed
    End Class

    Public Class ImportanceRuleConditionClass : Inherits RuleConditionClass : Implements ImportanceRuleCondition
        Public Property Importance As OlImportance Implements ImportanceRuleCondition.Importance
    End Class

    Public Class AddressRuleConditionClass : Inherits RuleConditionClass : Implements AddressRuleCondition
        Public Property Address As Object Implements AddressRuleCondition.Address
    End Class

    Public Class SenderInAddressListRuleConditionClass : Inherits RuleConditionClass : Implements SenderInAddressListRuleCondition
        Public Property AddressList As Object Implements SenderInAddressListRuleCondition.AddressList
    End Class

    Public Class ToOrFromRuleConditionClass : Inherits RuleConditionClass : Implements ToOrFromRuleCondition
        Public ReadOnly Property Recipients As Recipients = New RecipientsClass() Implements ToOrFromRuleCondition.Recipients
    End Class

    ' One object per condition kind, in the order of OlRuleConditionType.
    Public Class RuleConditionsClass
        Implements RuleConditions
        Private ReadOnly m_items As New List(Of RuleConditionClass)

        Public Sub New()
            [From] = Add(New ToOrFromRuleConditionClass, OlRuleConditionType.olConditionFrom)
            Subject = Add(New TextRuleConditionClass, OlRuleConditionType.olConditionSubject)
            Account = Add(New AccountRuleConditionClass, OlRuleConditionType.olConditionAccount)
            OnlyToMe = Add(New RuleConditionClass, OlRuleConditionType.olConditionOnlyToMe)
            ToMe = Add(New RuleConditionClass, OlRuleConditionType.olConditionTo)
            Importance = Add(New ImportanceRuleConditionClass, OlRuleConditionType.olConditionImportance)
            Add(New RuleConditionClass, OlRuleConditionType.olConditionSensitivity)
            Add(New RuleConditionClass, OlRuleConditionType.olConditionFlaggedForAction)
            CC = Add(New RuleConditionClass, OlRuleConditionType.olConditionCc)
            ToOrCc = Add(New RuleConditionClass, OlRuleConditionType.olConditionToOrCc)
            NotTo = Add(New RuleConditionClass, OlRuleConditionType.olConditionNotTo)
            SentTo = Add(New ToOrFromRuleConditionClass, OlRuleConditionType.olConditionSentTo)
            Body = Add(New TextRuleConditionClass, OlRuleConditionType.olConditionBody)
            BodyOrSubject = Add(New TextRuleConditionClass, OlRuleConditionType.olConditionBodyOrSubject)
            MessageHeader = Add(New TextRuleConditionClass, OlRuleConditionType.olConditionMessageHeader)
            RecipientAddress = Add(New AddressRuleConditionClass, OlRuleConditionType.olConditionRecipientAddress)
            SenderAddress = Add(New AddressRuleConditionClass, OlRuleConditionType.olConditionSenderAddress)
            Category = Add(New CategoryRuleConditionClass, OlRuleConditionType.olConditionCategory)
            Add(New RuleConditionClass, OlRuleConditionType.olConditionOOF)
            HasAttachment = Add(New RuleConditionClass, OlRuleConditionType.olConditionHasAttachment)
            Add(New RuleConditionClass, OlRuleConditionType.olConditionSizeRange)
            Add(New RuleConditionClass, OlRuleConditionType.olConditionDateRange)
            FormName = Add(New FormNameRuleConditionClass, OlRuleConditionType.olConditionFormName)
            Add(New RuleConditionClass, OlRuleConditionType.olConditionProperty)
            SenderInAddressList = Add(New SenderInAddressListRuleConditionClass, OlRuleConditionType.olConditionSenderInAddressBook)
            MeetingInviteOrUpdate = Add(New RuleConditionClass, OlRuleConditionType.olConditionMeetingInviteOrUpdate)
            OnLocalMachine = Add(New RuleConditionClass, OlRuleConditionType.olConditionLocalMachineOnly)
            OnOtherMachine = Add(New RuleConditionClass, OlRuleConditionType.olConditionOtherMachine)
            AnyCategory = Add(New RuleConditionClass, OlRuleConditionType.olConditionAnyCategory)
            FromRssFeed = Add(New FromRssFeedRuleConditionClass, OlRuleConditionType.olConditionFromRssFeed)
            FromAnyRSSFeed = Add(New RuleConditionClass, OlRuleConditionType.olConditionFromAnyRssFeed)
        End Sub

        Private Function Add(Of T As RuleConditionClass)(condition As T, type As OlRuleConditionType) As T
            condition.m_type = type
            m_items.Add(condition)
            Return condition
        End Function

        Public ReadOnly Property Count As Integer Implements RuleConditions.Count
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As RuleCondition Implements RuleConditions.Item
            Get
                Return m_items(Index - 1)
            End Get
        End Property

        Public ReadOnly Property Account As AccountRuleCondition Implements RuleConditions.Account
        Public ReadOnly Property AnyCategory As RuleCondition Implements RuleConditions.AnyCategory
        Public ReadOnly Property Body As TextRuleCondition Implements RuleConditions.Body
        Public ReadOnly Property BodyOrSubject As TextRuleCondition Implements RuleConditions.BodyOrSubject
        Public ReadOnly Property Category As CategoryRuleCondition Implements RuleConditions.Category
        Public ReadOnly Property CC As RuleCondition Implements RuleConditions.CC
        Public ReadOnly Property FormName As FormNameRuleCondition Implements RuleConditions.FormName
        Public ReadOnly Property [From] As ToOrFromRuleCondition Implements RuleConditions.From
        Public ReadOnly Property FromAnyRSSFeed As RuleCondition Implements RuleConditions.FromAnyRSSFeed
        Public ReadOnly Property FromRssFeed As FromRssFeedRuleCondition Implements RuleConditions.FromRssFeed
        Public ReadOnly Property HasAttachment As RuleCondition Implements RuleConditions.HasAttachment
        Public ReadOnly Property Importance As ImportanceRuleCondition Implements RuleConditions.Importance
        Public ReadOnly Property MeetingInviteOrUpdate As RuleCondition Implements RuleConditions.MeetingInviteOrUpdate
        Public ReadOnly Property MessageHeader As TextRuleCondition Implements RuleConditions.MessageHeader
        Public ReadOnly Property NotTo As RuleCondition Implements RuleConditions.NotTo
        Public ReadOnly Property OnLocalMachine As RuleCondition Implements RuleConditions.OnLocalMachine
        Public ReadOnly Property OnlyToMe As RuleCondition Implements RuleConditions.OnlyToMe
        Public ReadOnly Property OnOtherMachine As RuleCondition Implements RuleConditions.OnOtherMachine
        Public ReadOnly Property RecipientAddress As AddressRuleCondition Implements RuleConditions.RecipientAddress
        Public ReadOnly Property SenderAddress As AddressRuleCondition Implements RuleConditions.SenderAddress
        Public ReadOnly Property SenderInAddressList As SenderInAddressListRuleCondition Implements RuleConditions.SenderInAddressList
        Public ReadOnly Property SentTo As ToOrFromRuleCondition Implements RuleConditions.SentTo
        Public ReadOnly Property Subject As TextRuleCondition Implements RuleConditions.Subject
        Public ReadOnly Property ToMe As RuleCondition Implements RuleConditions.ToMe
        Public ReadOnly Property ToOrCc As RuleCondition Implements RuleConditions.ToOrCc
    End Class

    Public Class RuleActionClass
        Implements RuleAction
        Friend m_type As OlRuleActionType
        Friend m_rule As RuleClass
        Public Property Enabled As Boolean Implements RuleAction.Enabled

        Public ReadOnly Property ActionType As OlRuleActionType Implements RuleAction.ActionType
            Get
                Return m_type
            End Get
        End Property
    End Class

    Public Class AssignToCategoryRuleActionClass : Inherits RuleActionClass : Implements AssignToCategoryRuleAction
        Public Property Categories As Object Implements AssignToCategoryRuleAction.Categories
    End Class

    Public Class MarkAsTaskRuleActionClass : Inherits RuleActionClass : Implements MarkAsTaskRuleAction
        Public Property FlagTo As String Implements MarkAsTaskRuleAction.FlagTo
        Public Property MarkInterval As OlMarkInterval Implements MarkAsTaskRuleAction.MarkInterval
    End Class

    Public Class NewItemAlertRuleActionClass : Inherits RuleActionClass : Implements NewItemAlertRuleAction
        Public Property Text As String Implements NewItemAlertRuleAction.Text
    End Class

    Public Class PlaySoundRuleActionClass : Inherits RuleActionClass : Implements PlaySoundRuleAction
        Public Property FilePath As String Implements PlaySoundRuleAction.FilePath
    End Class

    Public Class SendRuleActionClass : Inherits RuleActionClass : Implements SendRuleAction
        Public ReadOnly Property Recipients As Recipients = New RecipientsClass() Implements SendRuleAction.Recipients
    End Class

    Public Class MoveOrCopyRuleActionClass : Inherits RuleActionClass : Implements MoveOrCopyRuleAction
        Private m_folder As MAPIFolder

        ' Nothing once the target folder no longer exists in the store.
        Public Property Folder As MAPIFolder Implements MoveOrCopyRuleAction.Folder
            Get
                If m_folder Is Nothing OrElse m_rule.SessionClass.FindFolder(m_folder.EntryID) Is Nothing Then Return Nothing
                Return m_folder
            End Get
            Set(value As MAPIFolder)
                m_folder = value
            End Set
        End Property
    End Class

    ' One object per action kind, in the order of OlRuleActionType.
    Public Class RuleActionsClass
        Implements RuleActions
        Private ReadOnly m_items As New List(Of RuleActionClass)
        Private ReadOnly m_rule As RuleClass

        Public Sub New(rule As RuleClass)
            m_rule = rule
            MoveToFolder = Add(New MoveOrCopyRuleActionClass, OlRuleActionType.olRuleActionMoveToFolder)
            AssignToCategory = Add(New AssignToCategoryRuleActionClass, OlRuleActionType.olRuleActionAssignToCategory)
            Delete = Add(New RuleActionClass, OlRuleActionType.olRuleActionDelete)
            DeletePermanently = Add(New RuleActionClass, OlRuleActionType.olRuleActionDeletePermanently)
            CopyToFolder = Add(New MoveOrCopyRuleActionClass, OlRuleActionType.olRuleActionCopyToFolder)
            Forward = Add(New SendRuleActionClass, OlRuleActionType.olRuleActionForward)
            ForwardAsAttachment = Add(New SendRuleActionClass, OlRuleActionType.olRuleActionForwardAsAttachment)
            Redirect = Add(New SendRuleActionClass, OlRuleActionType.olRuleActionRedirect)
            For Each other In {OlRuleActionType.olRuleActionServerReply, OlRuleActionType.olRuleActionTemplate, OlRuleActionType.olRuleActionFlagForActionInDays,
                               OlRuleActionType.olRuleActionFlagColor, OlRuleActionType.olRuleActionFlagClear, OlRuleActionType.olRuleActionImportance,
                               OlRuleActionType.olRuleActionSensitivity, OlRuleActionType.olRuleActionPrint}
                Add(New RuleActionClass, other)
            Next
            PlaySound = Add(New PlaySoundRuleActionClass, OlRuleActionType.olRuleActionPlaySound)
            Add(New RuleActionClass, OlRuleActionType.olRuleActionStartApplication)
            Add(New RuleActionClass, OlRuleActionType.olRuleActionMarkRead)
            Add(New RuleActionClass, OlRuleActionType.olRuleActionRunScript)
            [Stop] = Add(New RuleActionClass, OlRuleActionType.olRuleActionStop)
            Add(New RuleActionClass, OlRuleActionType.olRuleActionCustomAction)
            NewItemAlert = Add(New NewItemAlertRuleActionClass, OlRuleActionType.olRuleActionNewItemAlert)
            DesktopAlert = Add(New RuleActionClass, OlRuleActionType.olRuleActionDesktopAlert)
            NotifyRead = Add(New RuleActionClass, OlRuleActionType.olRuleActionNotifyRead)
            NotifyDelivery = Add(New RuleActionClass, OlRuleActionType.olRuleActionNotifyDelivery)
            CC = Add(New SendRuleActionClass, OlRuleActionType.olRuleActionCcMessage)
            Add(New RuleActionClass, OlRuleActionType.olRuleActionDefer)
            ClearCategories = Add(New RuleActionClass, OlRuleActionType.olRuleActionClearCategories)
            MarkAsTask = Add(New MarkAsTaskRuleActionClass, OlRuleActionType.olRuleActionMarkAsTask)
        End Sub

        Private Function Add(Of T As RuleActionClass)(action As T, type As OlRuleActionType) As T
            action.m_type = type
            action.m_rule = m_rule
            m_items.Add(action)
            Return action
        End Function

        Public ReadOnly Property Count As Integer Implements RuleActions.Count
            Get
                Return m_items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As RuleAction Implements RuleActions.Item
            Get
                Return m_items(Index - 1)
            End Get
        End Property

        Public ReadOnly Property AssignToCategory As AssignToCategoryRuleAction Implements RuleActions.AssignToCategory
        Public ReadOnly Property CC As SendRuleAction Implements RuleActions.CC
        Public ReadOnly Property ClearCategories As RuleAction Implements RuleActions.ClearCategories
        Public ReadOnly Property CopyToFolder As MoveOrCopyRuleAction Implements RuleActions.CopyToFolder
        Public ReadOnly Property Delete As RuleAction Implements RuleActions.Delete
        Public ReadOnly Property DeletePermanently As RuleAction Implements RuleActions.DeletePermanently
        Public ReadOnly Property DesktopAlert As RuleAction Implements RuleActions.DesktopAlert
        Public ReadOnly Property Forward As SendRuleAction Implements RuleActions.Forward
        Public ReadOnly Property ForwardAsAttachment As SendRuleAction Implements RuleActions.ForwardAsAttachment
        Public ReadOnly Property MarkAsTask As MarkAsTaskRuleAction Implements RuleActions.MarkAsTask
        Public ReadOnly Property MoveToFolder As MoveOrCopyRuleAction Implements RuleActions.MoveToFolder
        Public ReadOnly Property NewItemAlert As NewItemAlertRuleAction Implements RuleActions.NewItemAlert
        Public ReadOnly Property NotifyDelivery As RuleAction Implements RuleActions.NotifyDelivery
        Public ReadOnly Property NotifyRead As RuleAction Implements RuleActions.NotifyRead
        Public ReadOnly Property PlaySound As PlaySoundRuleAction Implements RuleActions.PlaySound
        Public ReadOnly Property Redirect As SendRuleAction Implements RuleActions.Redirect
        Public ReadOnly Property [Stop] As RuleAction Implements RuleActions.Stop
    End Class

End Namespace
