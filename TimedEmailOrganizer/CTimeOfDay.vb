Public Class CTimeOfDay
  Private TimedRules As New TEOShared.CTimedRules
  Private TimedRule As New TEOShared.CTimedRule
  ''' <summary>
  ''' NextTime is in milliseconds.
  ''' </summary>
  Public Event SetTimer(ByVal NextTime As Integer)

  Public ProcessInfo As New PassProcessStruct

  Public Structure PassProcessStruct
    Dim RdoSession As Redemption.RDOSession
  End Structure

  Public Function DoTimeofDayRules() As Boolean
    Dim RuleCount As Integer
    Dim NextTime As Integer
    Dim dt As Date
    Dim Waiting As Boolean
    Dim WaitingByTime As Boolean
    Dim TimerIsSet As Boolean
    Dim TimerArray As New System.Collections.ObjectModel.Collection(Of Integer)
    Dim TargetTime As Date
    Dim FromTime As Date
    Dim NextDateTime As Date
    Dim TimeOfDayIndex As Integer
    Dim DayBeyondLastTimeOfDay As Date

    On Error GoTo ErrorHandler

    TimedRules = New TEOShared.CTimedRules
    TimedRules.Load("")

    ' Items are zero-based, hence RuleCount - 1.
    For RuleCount = 1 To TimedRules.Count
      TimedRule = TimedRules.Item(RuleCount - 1)
      If TimedRule IsNot Nothing Then
        If TimedRule.Enabled = True Then

          If TimedRule.Condition.HasNotBeenReceivedWithinWanted = True _
          Or TimedRule.Condition.HasNotBeenReceivedByWanted = True Then
            'Check For Has Not Been Received
            Call TEOShared.SharedGlobals.WriteToLog("DoTimeofDayRules", " Check For Has Not Been Received")

            If TimedRule.Condition.HasNotBeenReceivedWithinWanted = True Then
              If IsItWithinTime(NextTime, dt) = True Then
                'Found Message For What We Were Looking For

                TargetTime = dt

                Dim PeriodMinutes As Integer = GetTotalMin()
                ' The window is the period that just ended. For an age of 2 hours and a due time
                ' of 10:00 it runs from 08:00 to 10:00.
                FromTime = dt.AddMinutes(PeriodMinutes * -1)
                Call TEOShared.SharedGlobals.WriteToLog("DoTimeofDayRules.IsItWithinTime", "TargetTime: " & TargetTime.ToString & " FromTime: " & FromTime)
                ' Cleared so that a value left by an earlier rule does not start the catch-up
                ' loop.
                TEOShared.SharedGlobals.m_RepeatActionForRule = 0
                TimedRule.ExecuteHasNotBeenReceived(ProcessInfo.RdoSession, FromTime, TargetTime)
                TimedRule.Condition.HasNotBeenReceivedWithinTime = TargetTime
                If TEOShared.SharedGlobals.m_RepeatActionForRule <> 0 Then
                  ' Catch up one period per pass until the end of the following period lies in the
                  ' future. For example, with 60 minutes, a start of 07:00 and now 10:30, the
                  ' windows 07:00-08:00, 08:00-09:00 and 09:00-10:00 run and the start stays at
                  ' 10:00. A window that has not ended yet is left for a later check.
                  Do Until Waiting Or TimedRule.Condition.HasNotBeenReceivedWithinTime.AddMinutes(GetTotalMin()) > Now
                    PeriodMinutes = GetTotalMin()
                    FromTime = TimedRule.Condition.HasNotBeenReceivedWithinTime
                    TargetTime = TimedRule.Condition.HasNotBeenReceivedWithinTime.AddMinutes(PeriodMinutes)
                    NextDateTime = TargetTime.AddMinutes(PeriodMinutes) '---> False End Time
                    Call TEOShared.SharedGlobals.WriteToLog("DoTimeofDayRules.IsItWithinTime", "TargetTime: " & TargetTime.ToString & " FromTime: " & FromTime)
                    TimedRule.ExecuteHasNotBeenReceived(ProcessInfo.RdoSession, FromTime, TargetTime)
                    TimedRule.Condition.HasNotBeenReceivedWithinTime = TargetTime 'Move Time Ahead
                    If NextDateTime > Now Then
                      Waiting = True
                    Else
                      TimerIsSet = True
                      ' Keeps the form responsive while a long catch-up runs.
                      Application.DoEvents()
                      System.Threading.Thread.Sleep(10)
                    End If
                  Loop
                End If
                ' Marks the rules for saving, so the advanced times persist.
                TimerIsSet = True
                Call TimerArray.Add(5000)
              Else
                Call TEOShared.SharedGlobals.WriteToLog("DoTimeofDayRules.IsItWithinTime", " Not Time For Received Within ")
                Call TimerArray.Add(NextTime)
              End If
            Else
              If IsItByTime(NextTime) = True Then

                TargetTime = TimedRule.Condition.HasNotBeenReceivedByTime
                ' For a by-time of 09:00 and 4 hours the window runs from 05:00 to 09:00.
                FromTime = TargetTime.AddHours(TimedRule.Condition.HasNotBeenReceivedByHours * -1)
                Call TEOShared.SharedGlobals.WriteToLog("DoTimeofDayRules.IsItByTime", "TargetTime: " & TargetTime.ToString & " FromTime: " & FromTime)
                TEOShared.SharedGlobals.m_RepeatActionForRule = 0
                TimedRule.ExecuteHasNotBeenReceived(ProcessInfo.RdoSession, FromTime, TargetTime)
                'Found Message That Hasnt Been Received For The Dated Time

                TimeOfDayIndex = FetchTimeOfDay(TimedRule.Condition.HasNotBeenReceivedByTime)
                ' The index comes from the by-time before it moves, and CInt rounds the hours, up to
                ' 23. So 09:20 becomes 09:00 on the next day, 23:40 becomes 23:00, and the minutes
                ' are not kept.
                TimedRule.Condition.HasNotBeenReceivedByTime = FetchHasNotBeenReceivedByTimeAddOneDay(TimeOfDayIndex)
                If TEOShared.SharedGlobals.m_RepeatActionForRule <> 0 Then
                  ' A by-time still ahead (such as tomorrow's) is left for a later check.
                  Do Until WaitingByTime Or TimedRule.Condition.HasNotBeenReceivedByTime > Now
                    TargetTime = TimedRule.Condition.HasNotBeenReceivedByTime
                    FromTime = TargetTime.AddHours(TimedRule.Condition.HasNotBeenReceivedByHours * -1)
                    Call TEOShared.SharedGlobals.WriteToLog("DoTimeofDayRules.IsItByTime", "TargetTime: " & TargetTime.ToString & " FromTime: " & FromTime)
                    TimedRule.ExecuteHasNotBeenReceived(ProcessInfo.RdoSession, FromTime, TargetTime)
                    TimedRule.Condition.HasNotBeenReceivedByTime = FetchHasNotBeenReceivedByTimeAddOneDay(TimeOfDayIndex)
                    DayBeyondLastTimeOfDay = Now.AddDays(1)
                    ' Stop once the by-time lands on tomorrow, so every missed day up to today has
                    ' run once.
                    If TimedRule.Condition.HasNotBeenReceivedByTime.Date = DayBeyondLastTimeOfDay.Date Then
                      WaitingByTime = True
                    Else
                      TimerIsSet = True
                      Application.DoEvents()
                      System.Threading.Thread.Sleep(10)
                    End If
                  Loop
                End If
                TimerIsSet = True
                Call TimerArray.Add(5000)
              Else
                Call TEOShared.SharedGlobals.WriteToLog("DoTimeofDayRules.IsItByTime", " Not Time For Received By ")
                Call TimerArray.Add(NextTime)
              End If
            End If

            Application.DoEvents()

          End If 'End Check For Has Not Been Received
        End If
      End If
      TimedRule = Nothing
    Next 'RuleCount

    If TimerIsSet = True Then TimedRules.Save("")
    TimedRules = Nothing

    ' 900000 ms is 15 minutes, the longest wait. The smallest entry wins, so a rule that just ran
    ' brings the next check to 5 seconds.
    NextTime = 900000
    For RuleCount = 0 To TimerArray.Count - 1
      If TimerArray.Item(RuleCount) < NextTime Then
        NextTime = TimerArray.Item(RuleCount)
      End If
    Next

    Call TEOShared.SharedGlobals.WriteToLog("DoTimeofDayRules", "Next Time = " & NextTime.ToString)
    RaiseEvent SetTimer(NextTime)


    Return True
' Any error skips the save and retries in one minute. Times advanced before the error are lost.
ErrorHandler:
    Dim TheMessage As String = "Error occurred.  Reason: " & Err.Description
    Call TEOShared.SharedGlobals.YSUtil_MsgBox(TheMessage, MsgBoxResult.Ok, "TimedEmailOrganizer.frmExecuteRules.cmdRun")
    RaiseEvent SetTimer(60000)

    Return False
  End Function

  Private Function IsItWithinTime(ByRef NextTime As Integer, ByRef dt As Date) As Boolean
    Dim AgeUnits As Microsoft.VisualBasic.DateInterval

    NextTime = 900000
    'Set Date Time Here For Has Not Been Received Within
    'Then Add Age And See If It Is Time To Do This Rule
    'Next Time Must Be A Timer Type Calculation 
    AgeUnits = TimedRule.Condition.HasNotBeenReceivedWithinAgeUnits
    Select Case AgeUnits
      Case DateInterval.Minute
        'Received In (10) Minutes
        dt = TimedRule.Condition.HasNotBeenReceivedWithinTime.AddMinutes(TimedRule.Condition.HasNotBeenReceivedWithinAge)
        If Now > dt Then
          Return True
        Else
          NextTime = GetNextTimerTime(dt.TimeOfDay)
        End If
      Case DateInterval.Hour
        'Received In (2) Hours
        dt = TimedRule.Condition.HasNotBeenReceivedWithinTime.AddHours(TimedRule.Condition.HasNotBeenReceivedWithinAge)
        If Now > dt Then
          Return True
        Else
          NextTime = GetNextTimerTime(dt.TimeOfDay)
        End If
      Case DateInterval.Day
        'Received In (2) Days Start 10:45 End 10:45
        dt = TimedRule.Condition.HasNotBeenReceivedWithinTime.AddDays(TimedRule.Condition.HasNotBeenReceivedWithinAge)
        If Now > dt Then
          Return True
        Else
          NextTime = GetNextTimerTime(dt.TimeOfDay)
        End If
      Case DateInterval.Month
        'St: 02/05/2006 09:05:19     End: 02/07/2006 09:05 
        dt = TimedRule.Condition.HasNotBeenReceivedWithinTime.AddMonths(TimedRule.Condition.HasNotBeenReceivedWithinAge)
        If Now > dt Then
          Return True
        Else
          NextTime = GetNextTimerTime(dt.TimeOfDay)
        End If
    End Select
    Return False
  End Function

  ''' <summary>
  ''' Returns 0 for any unit not listed.
  ''' </summary>
  Private Function GetTotalMin() As Integer
    GetTotalMin = 0
    Select Case TimedRule.Condition.HasNotBeenReceivedWithinAgeUnits
      Case DateInterval.Minute
        GetTotalMin = TimedRule.Condition.HasNotBeenReceivedWithinAge
      Case DateInterval.Hour
        GetTotalMin = TimedRule.Condition.HasNotBeenReceivedWithinAge * 60
      Case DateInterval.Day
        GetTotalMin = TimedRule.Condition.HasNotBeenReceivedWithinAge * (60 * 24)
      Case DateInterval.Month
        Dim StartDate As Date = Now
        Dim EndDate As Date = Now.AddMonths(1)
        Dim ts As TimeSpan = (EndDate - StartDate)
        ' Month age uses the length of the month starting now. In a 31-day month one unit is 31 *
        ' 1440 = 44640 minutes.
        GetTotalMin = TimedRule.Condition.HasNotBeenReceivedWithinAge * (60 * 24 * CInt(ts.TotalDays))
    End Select
  End Function

  Private Function IsItByTime(ByRef NextTime As Integer) As Boolean
    Dim ByTimeOfDay As TimeSpan

    ByTimeOfDay = TimedRule.Condition.HasNotBeenReceivedByTime.TimeOfDay

    ' A by-time dated tomorrow means today's check is done. Any other date except today counts as
    ' due straight away.
    If TimedRule.Condition.HasNotBeenReceivedByTime.Date <> Now.AddDays(1).Date Then
      'Time IsNot One Day Beyond End Of Day
      'Check Current Time Against Hour
      If Now.TimeOfDay >= ByTimeOfDay Or TimedRule.Condition.HasNotBeenReceivedByTime.Date <> Now.Date Then
        'TimeIsOrBeenExceeded 
        Return True
      Else
        'Set Precide Time For Next Event
        NextTime = GetNextTimerTime(ByTimeOfDay)
      End If
    Else
      NextTime = GetNextTimerTime(ByTimeOfDay)
    End If

    Return False

  End Function

  Public Function GetNextTimerTime(ByVal ThisTime As TimeSpan) As Integer
    Dim AmountOfTime As TimeSpan

    AmountOfTime = (ThisTime - Now.TimeOfDay)

    ' Only a positive gap under one hour gives a shorter wait. For example, a target of 10:05:30 at
    ' 10:00:00 returns 330000. A negative gap or a longer gap falls back to 15 minutes.
    If AmountOfTime.Days = 0 And AmountOfTime.Hours = 0 And AmountOfTime.TotalSeconds > 0 Then
      If AmountOfTime.TotalSeconds < (60 * 15) Then  '---> 15 Minutes
        Return CInt(AmountOfTime.TotalSeconds * 1000)
      Else
        Return (60 * 15) * 1000  '---> Set For 15-Minutes
      End If
    Else
      Return (60 * 15) * 1000  '---> Set For 15-Minutes
    End If


  End Function

  Private Function FetchHasNotBeenReceivedByTimeAddOneDay(ByVal SelectedIndex As Integer) As Date
    Dim dt As Date
    Dim ctime As Double
    dt = TimedRule.Condition.HasNotBeenReceivedByTime.AddDays(1) 'New Date To Compute
    ctime = dt.TimeOfDay.TotalHours
    dt = dt.AddHours(ctime * -1) 'Clear Out The Old Time
    Return dt.AddHours(SelectedIndex)
  End Function

  Private Function FetchTimeOfDay(ByVal ThisDate As Date) As Integer
    Return Math.Min(CInt(ThisDate.TimeOfDay.TotalHours), 23)
  End Function
End Class
