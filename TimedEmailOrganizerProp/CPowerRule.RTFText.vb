Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO
Imports System.Xml.Serialization
Imports System.Collections.ObjectModel
Imports SperryShared.CYSUtil
Imports RichTextBoxLinks

Partial Public Class CPowerRule
    Implements Outlook.Rule

    ''' <summary>
    ''' Adds a display of Conditions, Actions, and Exceptions to an existing Rich Text Box.
    ''' </summary>
    ''' <param name="rtfExRuleAsText">A reference to the Rich Text Box to append text to.</param>
    ''' <returns>True if completed without problems, false if problems.</returns>
    ''' -------------------------------------------------------------------
    Public Function RTFText(ByVal rtfExRuleAsText As RichTextBoxEx) As Boolean
        ' Any error from here on jumps to ErrorHandler, shows the reason and returns False. The
        ' list may then be only partly rebuilt.
        On Error GoTo ErrorHandler
        RTFText = False
        Dim strLine As String
        If RuleType = Outlook.OlRuleType.olRuleReceive Then
            strLine = "When a message is received, " & vbCrLf
        Else
            strLine = "When a message is sent, " & vbCrLf
        End If
        ' Insert at the caret so the text adds to what the box already holds.
        rtfExRuleAsText.SelectedText = strLine
        Call Me.ConditionsAsRTF(rtfExRuleAsText, False)
        Call Me.ActionsAsRTF(rtfExRuleAsText, False)
        Call Me.ExceptionsAsRTF(rtfExRuleAsText, False)
        ' Rebuilt on every call, so earlier entries never pile up. The rule type comes first, then
        ' codes such as "Condition::5" for an enum value of 5.
        m_ruleACEList = Nothing
        m_ruleACEList = New Collection(Of String)
        m_ruleACEList.Add(Me.RuleType.ToString)
        Dim cndType As Outlook.OlRuleConditionType
        Dim actType As Outlook.OlRuleActionType
        ' Exceptions are stored as condition types, so they share that enum.
        Dim execType As Outlook.OlRuleConditionType
        Dim i As Integer
        For i = 0 To m_allowableConditions.Count - 1
            cndType = CType(m_allowableConditions(i), Outlook.OlRuleConditionType)
            m_ruleACEList.Add("Condition::" & CStr(CType(cndType, Int32)))
        Next
        For i = 0 To m_allowableActions.Count - 1
            actType = CType(m_allowableActions(i), Outlook.OlRuleActionType)
            m_ruleACEList.Add("Action::" & CStr(CType(actType, Int32)))
        Next
        For i = 0 To m_allowableExceptions.Count - 1
            execType = CType(m_allowableExceptions(i), Outlook.OlRuleConditionType)
            m_ruleACEList.Add("Exception::" & CStr(CType(execType, Int32)))
        Next
        ' Return here so the error message at ErrorHandler only appears on failure.
        Return True
ErrorHandler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description,
               MsgBoxResult.Ok, "TimedEmailOrganizer.CPowerRule.RTFText")
        Return RTFText
    End Function
End Class
