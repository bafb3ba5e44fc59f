' Stand-in for the mail client's object model (Microsoft.Office.Interop.Outlook), a host program that
' is not rebuilt here: the enums the project uses, with the client's own names and values (names are
' written to and parsed back from rule descriptions and backups).

Namespace Global.Microsoft.Office.Interop.Outlook

    ''' <summary>
    ''' Enum.Parse fails on any member name not listed here, and ToString of an unlisted value gives
    ''' only its number.
    ''' </summary>
    Public Enum OlRuleConditionType
        olConditionUnknown = 0
        olConditionFrom = 1
        olConditionSubject = 2
        olConditionAccount = 3
        olConditionOnlyToMe = 4
        olConditionTo = 5
        olConditionImportance = 6
        olConditionSensitivity = 7
        olConditionFlaggedForAction = 8
        olConditionCc = 9
        olConditionToOrCc = 10
        olConditionNotTo = 11
        olConditionSentTo = 12
        olConditionBody = 13
        olConditionBodyOrSubject = 14
        olConditionMessageHeader = 15
        olConditionRecipientAddress = 16
        olConditionSenderAddress = 17
        olConditionCategory = 18
        olConditionOOF = 19
        olConditionHasAttachment = 20
        olConditionSizeRange = 21
        olConditionDateRange = 22
        olConditionFormName = 23
        olConditionProperty = 24
        olConditionSenderInAddressBook = 25
        olConditionMeetingInviteOrUpdate = 26
        olConditionLocalMachineOnly = 27
        olConditionOtherMachine = 28
        olConditionAnyCategory = 29
        olConditionFromRssFeed = 30
        olConditionFromAnyRssFeed = 31
    End Enum

    Public Enum OlRuleActionType
        olRuleActionUnknown = 0
        olRuleActionMoveToFolder = 1
        olRuleActionAssignToCategory = 2
        olRuleActionDelete = 3
        olRuleActionDeletePermanently = 4
        olRuleActionCopyToFolder = 5
        olRuleActionForward = 6
        olRuleActionForwardAsAttachment = 7
        olRuleActionRedirect = 8
        olRuleActionServerReply = 9
        olRuleActionTemplate = 10
        olRuleActionFlagForActionInDays = 11
        olRuleActionFlagColor = 12
        olRuleActionFlagClear = 13
        olRuleActionImportance = 14
        olRuleActionSensitivity = 15
        olRuleActionPrint = 16
        olRuleActionPlaySound = 17
        olRuleActionStartApplication = 18
        olRuleActionMarkRead = 19
        olRuleActionRunScript = 20
        olRuleActionStop = 21
        olRuleActionCustomAction = 22
        olRuleActionNewItemAlert = 23
        olRuleActionDesktopAlert = 24
        olRuleActionNotifyRead = 25
        olRuleActionNotifyDelivery = 26
        olRuleActionCcMessage = 27
        olRuleActionDefer = 28
        olRuleActionClearCategories = 30
        olRuleActionMarkAsTask = 41
    End Enum

    Public Enum OlRuleType
        olRuleReceive = 0
        olRuleSend = 1
    End Enum

    ''' <summary>
    ''' The client's enum has many more members than these two.
    ''' </summary>
    Public Enum OlObjectClass
        olMail = 43
        olRule = 115
    End Enum

    Public Enum OlImportance
        olImportanceLow = 0
        olImportanceNormal = 1
        olImportanceHigh = 2
    End Enum

    Public Enum OlMarkInterval
        olMarkToday = 0
        olMarkTomorrow = 1
        olMarkThisWeek = 2
        olMarkNextWeek = 3
        olMarkNoDate = 4
    End Enum

    ''' <summary>
    ''' The client also defines olOriginator = 0, which this stub lacks.
    ''' </summary>
    Public Enum OlMailRecipientType
        olTo = 1
        olCC = 2
        olBCC = 3
    End Enum

    ''' <summary>
    ''' The client defines more entry types than these three.
    ''' </summary>
    Public Enum OlAddressEntryUserType
        olExchangeUserAddressEntry = 0
        olExchangeDistributionListAddressEntry = 1
        olSmtpAddressEntry = 30
    End Enum

    ''' <summary>
    ''' Only four of the client's default folders are named here.
    ''' </summary>
    Public Enum OlDefaultFolders
        olFolderDeletedItems = 3
        olFolderSentMail = 5
        olFolderInbox = 6
        olFolderDrafts = 16
    End Enum

    Public Enum OlInspectorClose
        olSave = 0
        olDiscard = 1
        olPromptForSave = 2
    End Enum

    Public Enum OlBodyFormat
        olFormatUnspecified = 0
        olFormatPlain = 1
        olFormatHTML = 2
        olFormatRichText = 3
    End Enum

End Namespace
