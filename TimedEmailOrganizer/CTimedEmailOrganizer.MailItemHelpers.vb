Imports TEOShared
Imports TEOShared.SharedGlobals

Partial Public Class CTimedEmailOrganizer

    ' The rule that button 2 creates, kept until frmEditTimedRule is done with it.
    Private m_timedRule As CTimedRule

    ' "MailItem" for a mail item; otherwise the item's own type name.
    Private Function OutlookTypeName(ByVal item As Object) As String
        If TypeOf item Is Microsoft.Office.Interop.Outlook.MailItem Then Return "MailItem"
        Return TypeName(item)
    End Function

    ' After Send and File: when AddressEntryAdjustmentWanted is set, the recipients of the sent
    ' mail are resolved, so each one has an address entry to complete addresses from.
    Private Sub PerformAutoCompleteAddition(ByVal myRDOMailItem As Redemption.RDOMail)
        On Error GoTo E_Handler
        If GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "AddressEntryAdjustmentWanted", CStr(False)) Then
            myRDOMailItem.Recipients.ResolveAll()
            WriteToLog("PerformAutoCompleteAddition", myRDOMailItem.Recipients.Count & " recipients resolved")
        End If
        Exit Sub
E_Handler:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, , "TimedEmailOrganizer.PerformAutoCompleteAddition")
    End Sub

End Class
