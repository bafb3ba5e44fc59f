''' <summary>
''' Runs the timed rules on the worker thread that CTimedRules.ExecuteAllRules starts. The rules
''' with a has-not-been-received condition are left to CTimeOfDay.
''' </summary>
Public Class TimedRulesProcessing

    Public Structure Options
        Public engine As ElnetoInterfaceEngine.IEngineAPI
        Public saveWanted As Boolean
        Public success As Boolean
    End Structure

    Public Event WorkingOnRule(ByVal ruleIndex As Integer)

    Public Property TheOptions As Options
    Public Property TimedRules As ArrayList

    Public Sub ProcessRules()
        Dim myOptions As Options = TheOptions
        Try
            Dim myRDOSession As Redemption.RDOSession
            ' Without an engine (UC1's Start Engine) the session logs on by itself.
            If myOptions.engine Is Nothing Then
                myRDOSession = StartRDOSession("TimedRulesProcessing")
            Else
                myRDOSession = CreateObject("SSOutlook.SSRDOSession")
                myRDOSession.MAPIOBJECT = myOptions.engine.olApp.GetNamespace("MAPI").MAPIOBJECT
            End If
            For i As Integer = 0 To TimedRules.Count - 1
                Dim myTimedRule As CTimedRule = TimedRules(i)
                If myTimedRule.Enabled Then
                    RaiseEvent WorkingOnRule(i + 1)
                    If Not (myTimedRule.Condition.HasNotBeenReceivedWithinWanted Or myTimedRule.Condition.HasNotBeenReceivedByWanted) Then
                        myTimedRule.Execute(myRDOSession)
                        ' Execute moves DateLastUsed ahead, which the rules file must keep.
                        myOptions.saveWanted = True
                    End If
                End If
            Next
            myOptions.success = True
        Catch ex As Exception
            YSUtil_MsgBox("Error occurred.  Reason: " & ex.Message, MsgBoxResult.Ok, "TimedEmailOrganizer.ProcessRules")
        End Try
        TheOptions = myOptions
    End Sub

End Class
