' Classifies one employee's attendance date and reconciles punches that belong to the day before.
' processDate picks a ShiftProcessMode and passes it to ProcessShifts. The choice depends on
' whether FindTimeStamps succeeds, the vPWO value, CheckValidShift, holidays, weekly off days, the
' ReProFlag/LProFlag reprocess flags and leave. CheckTimeRecord works on the shared tblTimeLog: it
' closes yesterday's open record with the next punch, or writes yesterday's records for a shift
' whose out time falls on the next day, runs shift analysis for that day and removes every punch
' it used. Code that reads tblTimeLog afterwards therefore sees only punches not yet assigned.
' Failures come back as False with vErrorFlag and vErrorLog set and the message sent to objerr.
Partial Public Class cls24HoursSimpleProcess

    ''' <summary>
    ''' Every path ends in exactly one ProcessShifts call. The one extra step is SendNotification,
    ''' which follows the Absent call when vPWO is 1 and the shift check fails. Precedence differs
    ''' between the two main branches: with punches, holidays and off days win over leave; without
    ''' punches, leave wins over holidays and off days.
    ''' </summary>
    Private Sub processDate(ByVal pd As DateTime, ByVal vPWO As Integer)
        ' Read once per call. A value of 1 shows a punched holiday as PresentOnHoliday; any other
        ' value treats that day as an ordinary TimeStamp day.
        Dim vHoliDayShowFlag As Integer = objFenrotoDataHalper.GetHolidayShowFlag
        ' A True result leads to the branches for a day with punches. False falls through to the
        ' leave, holiday, off day and absent chain at the end.
        If FindTimeStamps(pd) = True Then
            ' vPWO 1 is the only setting where a failed shift check changes the outcome for a
            ' punched day: it becomes Absent.
            If vPWO = 1 Then
                ' When the shift is valid the checks run in a fixed order: holiday first, then the
                ' branch's weekly off day, then leave.
                If CheckValidShift(pd) = True Then
                    If CheckHoliday(pd) = True Then
                        If vHoliDayShowFlag = 1 Then
                            ProcessShifts(ShiftProcessMode.PresentOnHoliday)
                        Else
                            ProcessShifts(ShiftProcessMode.TimeStamp)
                        End If
                    Else
                        ' Uses the BranchId field, not a branch passed in, so the off-day calendar
                        ' comes from the class state.
                        If CheckWeekdayHoliday(pd, BranchId) = True Then
                            ProcessShifts(ShiftProcessMode.PresentOnWorkOff)
                        Else
                            ' Leave is looked up only during a reprocess or LProFlag run. In a
                            ' normal run a punched working day always becomes TimeStamp, even if
                            ' leave exists for it. Both integer tests are always evaluated, since
                            ' Or does not short-circuit, which is harmless here.
                            If ReProFlag = 1 Or LProFlag = 1 Then
                                'ReProcess
                                If FindValidEarnLeave(pd, EmpID) = True Then
                                    'ProcessEL
                                    ProcessShifts(ShiftProcessMode.Leave)
                                Else
                                    ' Earned leave is tried first, then other leave. Both map to
                                    ' the same Leave mode, so the order only matters for which
                                    ' lookup answers first.
                                    If FindValidLeave(pd, EmpID) = True Then
                                        ProcessShifts(ShiftProcessMode.Leave)
                                    Else
                                        ProcessShifts(ShiftProcessMode.TimeStamp)
                                    End If
                                End If
                            Else
                                'Process
                                ProcessShifts(ShiftProcessMode.TimeStamp)
                            End If
                        End If
                    End If
                Else
                    'No valid Shift
                    ProcessShifts(ShiftProcessMode.Absent)
                    ' Runs after the Absent mode has been processed, so the notification follows
                    ' the absence being recorded.
                    SendNotification(EmpID, pd)
                End If
            ElseIf vPWO = 2 Then
                ' For vPWO 2, CheckValidShift is still called, but both of its outcomes lead into
                ' the same holiday, off-day and leave checks, so it does not change the mode
                ' chosen.
                If CheckValidShift(pd) = True Then
                    If CheckHoliday(pd) = True Then
                        If vHoliDayShowFlag = 1 Then
                            ProcessShifts(ShiftProcessMode.PresentOnHoliday)
                        Else
                            ProcessShifts(ShiftProcessMode.TimeStamp)
                        End If
                    Else
                        If CheckWeekdayHoliday(pd, BranchId) = True Then
                            ProcessShifts(ShiftProcessMode.PresentOnWorkOff)
                        Else
                            If ReProFlag = 1 Or LProFlag = 1 Then
                                'ReProcess
                                If FindValidEarnLeave(pd, EmpID) = True Then
                                    'ProcessEL
                                    ProcessShifts(ShiftProcessMode.Leave)
                                Else
                                    If FindValidLeave(pd, EmpID) = True Then
                                        ProcessShifts(ShiftProcessMode.Leave)
                                    Else
                                        ProcessShifts(ShiftProcessMode.TimeStamp)
                                    End If
                                End If
                            Else
                                'Process
                                ProcessShifts(ShiftProcessMode.TimeStamp)
                            End If
                        End If
                    End If
                Else
                    ' Repeats the valid-shift logic exactly, so for vPWO 2 an invalid shift is
                    ' classified like a valid one.
                    If CheckHoliday(pd) = True Then
                        If vHoliDayShowFlag = 1 Then
                            ProcessShifts(ShiftProcessMode.PresentOnHoliday)
                        Else
                            ProcessShifts(ShiftProcessMode.TimeStamp)
                        End If
                    Else
                        If CheckWeekdayHoliday(pd, BranchId) = True Then
                            ProcessShifts(ShiftProcessMode.PresentOnWorkOff)
                        Else
                            If ReProFlag = 1 Or LProFlag = 1 Then
                                'ReProcess
                                If FindValidEarnLeave(pd, EmpID) = True Then
                                    'ProcessEL
                                    ProcessShifts(ShiftProcessMode.Leave)
                                Else
                                    If FindValidLeave(pd, EmpID) = True Then
                                        ProcessShifts(ShiftProcessMode.Leave)
                                    Else
                                        ProcessShifts(ShiftProcessMode.TimeStamp)
                                    End If
                                End If
                            Else
                                'Process
                                ProcessShifts(ShiftProcessMode.TimeStamp)
                            End If
                        End If
                    End If
                End If
            Else
                ' Any vPWO other than 1 or 2, including 0, skips CheckValidShift entirely and goes
                ' straight to the holiday, off-day and leave checks.
                If CheckHoliday(pd) = True Then
                    If vHoliDayShowFlag = 1 Then
                        ProcessShifts(ShiftProcessMode.PresentOnHoliday)
                    Else
                        ProcessShifts(ShiftProcessMode.TimeStamp)
                    End If
                Else
                    If CheckWeekdayHoliday(pd, BranchId) = True Then
                        ProcessShifts(ShiftProcessMode.PresentOnWorkOff)
                    Else
                        If ReProFlag = 1 Or LProFlag = 1 Then
                            'ReProcess
                            If FindValidEarnLeave(pd, EmpID) = True Then
                                'ProcessEL
                                ProcessShifts(ShiftProcessMode.Leave)
                            Else
                                If FindValidLeave(pd, EmpID) = True Then
                                    ProcessShifts(ShiftProcessMode.Leave)
                                Else
                                    ProcessShifts(ShiftProcessMode.TimeStamp)
                                End If
                            End If
                        Else
                            'Process
                            ProcessShifts(ShiftProcessMode.TimeStamp)
                        End If
                    End If
                End If
            End If
        Else
            ' Without punches, leave is checked whatever the reprocess flags are, and it takes
            ' precedence over holidays and off days.
            If FindValidEarnLeave(pd, EmpID) = True Then
                'ProcessEL
                ProcessShifts(ShiftProcessMode.Leave)
            Else
                If FindValidLeave(pd, EmpID) = True Then
                    ProcessShifts(ShiftProcessMode.Leave)
                Else
                    ' An unpunched holiday becomes Holiday regardless of vHoliDayShowFlag. That
                    ' flag only affects days that have punches.
                    If CheckHoliday(pd) = True Then
                        'ProcessHoliday
                        ProcessShifts(ShiftProcessMode.Holiday)
                    Else
                        'Check Weekday holiday
                        If CheckWeekdayHoliday(pd, BranchId) = True Then
                            'process Work off
                            ProcessShifts(ShiftProcessMode.WorkOff)
                        Else
                            'ProcessAbsent
                            ProcessShifts(ShiftProcessMode.Absent)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the reconciliation finishes, including the early exit for a missing
    ''' register row and the case where the plus-day flag is not 1. It returns False when
    ''' VisibilityHrs is 0, when a lookup returns Nothing, or when any exception occurs. vRBranchId
    ''' selects the processed records; BranchId sets the visibility window and most analysis runs;
    ''' cBranchId is used for the register and variable-shift lookups.
    ''' </summary>
    Private Function CheckTimeRecord(ByVal vEmpId As Integer, ByVal vProDate As Date, ByVal vRBranchId As Integer) As Boolean
        Try
            ClearErrors()

            Dim cBranchId As Integer = GetBranchIdByEmpId(vEmpId)
            ' A zero branch id aborts only when vErrorFlag is set, through the throw into the
            ' Catch. Without the flag, the method goes on with cBranchId as 0, and that value
            ' reaches GetAttendanceRegId and GetVariableShiftBranchId later.
            If cBranchId = 0 Then
                If vErrorFlag = True Then
                    Throw New Exception(vErrorLog)
                End If
            End If

            'Get Noeffect visibility Hours(VisibilityHrs) 
            Dim VisibilityHrs As Integer = objFenrotoDataHalper.GetVisibilityHours(BranchId)
            'check Noeffect visibility hours(VisibilityHrs)
            If VisibilityHrs = 0 Then
                ' A zero window stops the check with False whether the lookup failed or the stored
                ' value really is 0. Only a failed lookup is copied into vErrorLog and logged.
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetVisibilityHours:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If

            ' Records already processed for this date at the requesting branch. Dates go to the
            ' helper as yyyy-MM-dd strings.
            Dim tblLastProcessedTR As DataTable = objFenrotoDataHalper.GetProcessedRecordsByABranch(vEmpId, vProDate.ToString("yyyy-MM-dd"), vRBranchId)
            If tblLastProcessedTR Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : getProcessedRecords:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If

            ' With nothing processed today, the method reconciles yesterday first. Otherwise it
            ' only trims tblTimeLog against today's latest processed record (the Else at the end).
            If tblLastProcessedTR.Rows.Count = 0 Then

                ' Looks up yesterday's pairs at the requesting branch. If the latest one still has
                ' no out time, today's punches can close it.
                Dim tblinPair As DataTable = objFenrotoDataHalper.GetInComPairBranch(vEmpId, vProDate.AddDays(-1).ToString("yyyy-MM-dd"), vRBranchId)
                If tblinPair Is Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetInComPair:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If

                If tblinPair.Rows.Count > 0 Then
                    Dim dvinPair As New DataView(tblinPair)
                    ' After an ascending sort on OutTime the last row is the one with the latest
                    ' out time. Open records carry the 1900-01-01 marker and sort first, so the
                    ' chosen row is open only when every row is open.
                    dvinPair.Sort = "OutTime ASC"
                    tblinPair = dvinPair.ToTable
                    Dim I As Integer = tblinPair.Rows.Count - 1
                    ' Columns are read by position (0 record id for UpdateTM, 1 shift, 2 duty
                    ' value, 3 date, 4 in, 5 out), so the helper's column order must not change.
                    Dim vAttid As Integer = Convert.ToInt32(tblinPair.Rows(I).Item(0).ToString)
                    Dim vShiftID As Integer = Convert.ToInt32(tblinPair.Rows(I).Item(1).ToString)
                    Dim vDutyHrs As Integer = Convert.ToInt32(tblinPair.Rows(I).Item(2).ToString)
                    ' Formatting to a string and assigning back to Date relies on implicit
                    ' conversion. It drops the time from vAttDate and the seconds from the in and
                    ' out times.
                    Dim vAttDate As Date = Convert.ToDateTime(tblinPair.Rows(I).Item(3).ToString).ToString("yyyy-MM-dd")
                    Dim vInDateTime As Date = Convert.ToDateTime(tblinPair.Rows(I).Item(4).ToString).ToString("yyyy-MM-dd HH:mm")
                    Dim vOutDateTime As Date = Convert.ToDateTime(tblinPair.Rows(I).Item(5).ToString).ToString("yyyy-MM-dd HH:mm")
                    ' 1900-01-01 00:00 is the marker for a missing out time, here and in every
                    ' save below.
                    If vOutDateTime.ToString("yyyy-MM-dd HH:mm") = "1900-01-01 00:00" Then
                        ' Candidate out punches lie between the in time and the in time plus
                        ' VisibilityHrs. For example, an in time of 22:00 with VisibilityHrs 12
                        ' looks at punches up to 10:00 the next day.
                        Dim VSelRows() As DataRow = tblTimeLog.Select("TimeStamp>='" & vInDateTime.ToString("yyyy-MM-dd HH:mm") & "' And TimeStamp<='" & vInDateTime.AddHours(VisibilityHrs).ToString("yyyy-MM-dd HH:mm") & "'")
                        ' Starts at the marker and ends as the earliest punch that is strictly
                        ' later than the in time. If it stays at the marker, nothing is updated.
                        Dim vOutTime As DateTime = New Date(1900, 1, 1, 0, 0, 0)
                        If VSelRows.Length > 0 Then
                            For Each drVselRow As DataRow In VSelRows
                                Dim vTimestamp As Date = Convert.ToDateTime(drVselRow("TimeStamp")).ToString("yyyy-MM-dd HH:mm")
                                ' The fixed-width strings sort the same way the times do. A punch
                                ' in the same minute as the in time is skipped, so the in punch
                                ' cannot also serve as the out punch. With in 22:00 and punches at
                                ' 22:00, 06:10 and 06:12, the out time becomes 06:10.
                                If vInDateTime.ToString("yyyy-MM-dd HH:mm") < vTimestamp.ToString("yyyy-MM-dd HH:mm") Then
                                    If vOutTime.ToString("yyyy-MM-dd HH:mm") = "1900-01-01 00:00" Then
                                        vOutTime = vTimestamp
                                    Else
                                        If vTimestamp < vOutTime Then
                                            vOutTime = vTimestamp
                                        End If
                                    End If
                                End If
                            Next
                            If vOutTime.ToString("yyyy-MM-dd HH:mm") <> "1900-01-01 00:00" Then
                                ' Closes the open record with the 0 and 1 flag values that
                                ' SaveTimeRecord also gets below for a closed pair.
                                Dim pResult As Boolean = objFenrotoDataHalper.UpdateTM(vAttid, vInDateTime, vOutTime, 0, 1)
                                If pResult = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :CheckTimeRecord UpdateTM :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                    End If
                                    Return False
                                End If
                                ' A normal run analyses the closed record's date in normal mode; a
                                ' reprocess or LProFlag run uses "Reprocess" mode. Here the fifth
                                ' constructor argument is the duty value from the pair.
                                If ReProFlag <> 1 And LProFlag <> 1 Then
                                    Dim objShiftAnalysis As New clsShiftAnalysis(vAccountId, EmpID, vAttDate.ToString("yyyy/MM/dd"), BranchId, vDutyHrs, "", AuxLog)
                                    Dim bCalResult1 As Boolean = objShiftAnalysis.ShiftAnalysisTM()
                                    If bCalResult1 = False Then
                                        If objShiftAnalysis.ErrorFlag = True Then
                                            vErrorFlag = True
                                            vErrorLog = objShiftAnalysis.ErrorLog
                                            objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord ShiftAnalysisTM1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                        End If
                                        Return False
                                    End If
                                Else
                                    ' Account 232 passes the employee's own branch (cBranchId)
                                    ' instead of BranchId. The two reprocess calls are otherwise
                                    ' the same.
                                    If vAccountId = 232 Then
                                        Dim objReShiftAnalysis As New clsShiftAnalysis(vAccountId, EmpID, vAttDate.ToString("yyyy/MM/dd"), cBranchId, vDutyHrs, "Reprocess", AuxLog)
                                        Dim bReCalResult1 As Boolean = objReShiftAnalysis.ShiftAnalysisTM()
                                        If bReCalResult1 = False Then
                                            If objReShiftAnalysis.ErrorFlag = True Then
                                                vErrorFlag = True
                                                vErrorLog = objReShiftAnalysis.ErrorLog
                                                objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                            End If
                                            Return False
                                        End If
                                    Else
                                        Dim objReShiftAnalysis As New clsShiftAnalysis(vAccountId, EmpID, vAttDate.ToString("yyyy/MM/dd"), BranchId, vDutyHrs, "Reprocess", AuxLog)
                                        Dim bReCalResult1 As Boolean = objReShiftAnalysis.ShiftAnalysisTM()
                                        If bReCalResult1 = False Then
                                            If objReShiftAnalysis.ErrorFlag = True Then
                                                vErrorFlag = True
                                                vErrorLog = objReShiftAnalysis.ErrorLog
                                                objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                            End If
                                            Return False
                                        End If
                                    End If

                                End If

                                ' Removes punches from the out time up to three minutes after it,
                                ' so repeated punches at clock-out are not counted as today's. An
                                ' out time of 06:10 removes punches from 06:10 through 06:13.
                                Dim DrVselmRows() As DataRow = tblTimeLog.Select("TimeStamp>='" & vOutTime.ToString("yyyy-MM-dd HH:mm") & "' And TimeStamp<='" & vOutTime.AddMinutes(3).ToString("yyyy-MM-dd HH:mm") & "'")
                                For delcnt As Integer = 0 To DrVselmRows.Length - 1
                                    tblTimeLog.Rows.Remove(DrVselmRows(delcnt))
                                Next

                            End If
                        End If
                    End If
                Else
                    ' Runs when yesterday has no pair to close. It still finds the latest record
                    ' across yesterday and today and removes the punches just after its out time.
                    Dim tblTRCurDate As DataTable = objFenrotoDataHalper.GetTRByPrCrDateBranch(vEmpId, vProDate.AddDays(-1).ToString("yyyy-MM-dd"), vProDate.ToString("yyyy-MM-dd"), vRBranchId)
                    If tblTRCurDate Is Nothing Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetTRByPrCrDate:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If
                    If tblTRCurDate.Rows.Count > 0 Then
                        Dim dvCurDate As New DataView(tblTRCurDate)
                        dvCurDate.Sort = "OutTime ASC"
                        tblTRCurDate = dvCurDate.ToTable
                        Dim vIndx As Integer = tblTRCurDate.Rows.Count - 1
                        Dim vAttId As Integer = Convert.ToInt32(tblTRCurDate.Rows(vIndx).Item(0).ToString)
                        Dim vShiftId As Integer = Convert.ToInt32(tblTRCurDate.Rows(vIndx).Item(1).ToString)
                        Dim vDutySlots As Integer = Convert.ToInt32(tblTRCurDate.Rows(vIndx).Item(2).ToString)
                        Dim vAttDate As Date = Convert.ToDateTime(tblTRCurDate.Rows(vIndx).Item(3).ToString).ToString("yyyy-MM-dd")
                        Dim vInDateTime As Date = Convert.ToDateTime(tblTRCurDate.Rows(vIndx).Item(4).ToString).ToString("yyyy-MM-dd HH:mm")
                        Dim vOutDateTime As Date = Convert.ToDateTime(tblTRCurDate.Rows(vIndx).Item(5).ToString).ToString("yyyy-MM-dd HH:mm")
                        ' Same three-minute removal as above, applied to the out time of the
                        ' latest existing record.
                        Dim VSelRows() As DataRow = tblTimeLog.Select("TimeStamp>='" & vOutDateTime.ToString("yyyy-MM-dd HH:mm") & "' And TimeStamp<='" & vOutDateTime.AddMinutes(3).ToString("yyyy-MM-dd HH:mm") & "'")
                        For delcnt As Integer = 0 To VSelRows.Length - 1
                            tblTimeLog.Rows.Remove(VSelRows(delcnt))
                        Next
                    End If

                End If
                ' This block runs whether or not a pair was closed above. vDailyDate is yesterday
                ' with the time stripped.
                Dim vDailyDate As Date = vProDate.Date.AddDays(-1)
                Dim vEmpshiftPlusDayOutTime As Integer = objFenrotoDataHalper.CheckEmpShiftPlusDay(vEmpId, vDailyDate.Date)
                ' A zero result with the helper's error flag set is raised to the Catch. A zero
                ' without the flag, or any value other than 1, skips the block and returns True.
                If vEmpshiftPlusDayOutTime = 0 Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If

                ' With the flag at 1, yesterday's punches are gathered from yesterday's shift in
                ' time up to today's shift out time.
                If vEmpshiftPlusDayOutTime = 1 Then
                    Dim tblSys As DataTable = objFenrotoDataHalper.GetSysParams
                    If tblSys Is Nothing Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    Dim vInSlot As Integer = 0
                    Dim vOutSlot As Integer = 0
                    ' These loops keep the last row's values, and InSlot and OutSlot stay 0 when
                    ' the table has no rows.
                    For Each drs As DataRow In tblSys.Rows
                        vInSlot = Convert.ToInt32(drs("InSlot"))
                        vOutSlot = Convert.ToInt32(drs("OutSlot"))
                    Next
                    ' The register row is looked up at the employee's own branch, not the
                    ' requesting one.
                    Dim vAttendanceRegID As Integer = objFenrotoDataHalper.GetAttendanceRegId(vEmpId, vDailyDate.ToString("yyyy/MM/dd"), cBranchId)
                    ' Zero without ErrorFlag means yesterday has no register row at this branch (as
                    ' after a transfer), and nothing more is done for yesterday. A missing shift row
                    ' throws, and the Catch turns that into a False result.
                    If vAttendanceRegID = 0 Then
                        If objFenrotoDataHalper.ErrorFlag Then Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        Return True
                    End If

                    ' The shift id comes from the last row, or stays 0 when the branch has no
                    ' variable shift rows.
                    Dim tblVariableshift As DataTable = objFenrotoDataHalper.GetVariableShiftBranchId(cBranchId)
                    If tblVariableshift Is Nothing Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    Dim vEmpshift As Integer = 0
                    For Each drshft As DataRow In tblVariableshift.Rows
                        vEmpshift = Convert.ToInt32(drshft("ShiftId"))
                    Next
                    Dim tblempshift As DataTable = objFenrotoDataHalper.GetEmpShiftByEmpId(vEmpId, vDailyDate.Date)
                    If tblempshift Is Nothing Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    ' With no shift rows both times stay at midnight, which makes the window run
                    ' from midnight yesterday to midnight today plus OutSlot.
                    Dim vFirstInTime As DateTime = New Date(1900, 1, 1)
                    Dim vFirstOutTime As DateTime = New Date(1900, 1, 1)
                    For Each drempshift As DataRow In tblempshift.Rows
                        vFirstInTime = Convert.ToDateTime(drempshift("InTime"))
                        vFirstOutTime = Convert.ToDateTime(drempshift("OutTime"))
                    Next
                    ' Example: in 22:00, out 06:00 and OutSlot 30 give a window from 22:00
                    ' yesterday to 06:30 today. Seconds of the shift times are dropped.
                    Dim vStartDate As New Date(vDailyDate.Year, vDailyDate.Month, vDailyDate.Day, vFirstInTime.Hour, vFirstInTime.Minute, 0)
                    Dim vNextDate As Date = vDailyDate.AddDays(1)
                    Dim vEndDate As New Date(vNextDate.Year, vNextDate.Month, vNextDate.Day, vFirstOutTime.Hour, vFirstOutTime.Minute, 0)
                    vEndDate = vEndDate.AddMinutes(vOutSlot)
                    Dim drSelRows() As DataRow = tblTimeLog.Select("TimeStamp>='" & vStartDate.ToString("yyyy-MM-dd HH:mm") & "' AND TimeStamp<='" & vEndDate.ToString("yyyy-MM-dd HH:mm") & "'")
                    If drSelRows.Length > 0 Then
                        ' The register row is updated with 1 as soon as at least one punch falls
                        ' in the window, before any time record is saved.
                        Dim bRes As Boolean = objFenrotoDataHalper.UpdateAttendanceRegisterByATtID(vAttendanceRegID, 1)
                        If bRes = False Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        ' A single punch becomes an open record: that punch as the in time and the
                        ' 1900-01-01 marker as the out time.
                        If drSelRows.Length = 1 Then
                            Dim dtTimeStamp As DateTime = New Date(1900, 1, 1)
                            Dim dtEmptyTimeStamp As DateTime = New Date(1900, 1, 1)
                            For Each dr As DataRow In drSelRows
                                dtTimeStamp = Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy-MM-dd HH:mm:ss")
                            Next
                            ' Records are saved under BranchId, while the register id came from
                            ' cBranchId.
                            Dim blnTCRes As Boolean = objFenrotoDataHalper.SaveTimeRecord(vEmpId, vAttendanceRegID, vEmpshift, vDailyDate, dtTimeStamp, dtEmptyTimeStamp, 9, 0, BranchId)
                            If blnTCRes = False Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                        Else
                            ' Punches are paired in the order Select returns them. The first one
                            ' is an in; every later punch that counts alternates between out and
                            ' in.
                            Dim InPunch As New ArrayList
                            Dim OutPunch As New ArrayList
                            Dim aCount As Integer = 0
                            Dim PrevPunchTime As DateTime = New Date(1900, 1, 1)
                            Dim bNewDurFlag As Boolean = False
                            Dim bSaveFlag As Boolean = False
                            For Each dr As DataRow In drSelRows
                                Dim dtTimeStamp As DateTime = Convert.ToDateTime(dr("TimeStamp")).ToString("yyyy-MM-dd HH:mm:ss")
                                If aCount = 0 Then
                                    PrevPunchTime = dtTimeStamp.ToString("yyyy-MM-dd HH:mm:ss")
                                    InPunch.Add(dtTimeStamp.ToString("yyyy-MM-dd HH:mm:ss"))
                                    bNewDurFlag = False
                                    bSaveFlag = True
                                Else
                                    ' The gap is measured from the last accepted punch, and a
                                    ' dropped punch does not move PrevPunchTime. With a 5-minute
                                    ' threshold, punches at 22:00, 22:03, 06:00, 06:02 and 06:20
                                    ' give in 22:00, out 06:00 and in 06:20.
                                    If dtTimeStamp.Subtract(PrevPunchTime).TotalMinutes > IGNORE_COUNT Then
                                        PrevPunchTime = dtTimeStamp.ToString("yyyy-MM-dd HH:mm:ss")
                                        'save
                                        If bNewDurFlag = True Then
                                            InPunch.Add(dtTimeStamp.ToString("yyyy-MM-dd HH:mm:ss"))
                                            bNewDurFlag = False
                                            bSaveFlag = True
                                        Else
                                            OutPunch.Add(dtTimeStamp.ToString("yyyy-MM-dd HH:mm:ss"))
                                            bNewDurFlag = True
                                            bSaveFlag = False
                                        End If
                                    End If
                                End If
                                aCount = aCount + 1
                            Next
                            ' Because the first accepted punch is an in and the kinds alternate,
                            ' InPunch holds either as many entries as OutPunch or one more. So
                            ' only the last in can lack an out.
                            Dim cunt As Integer = InPunch.Count
                            For incr As Integer = 0 To InPunch.Count - 1
                                Dim vInTime As Date
                                Dim vOutTime As Date

                                ' Example: punches 22:00, 02:00 and 02:30 give InPunch [22:00,
                                ' 02:30] and OutPunch [02:00], saved as one closed record and one
                                ' open record.
                                If incr <> cunt - 1 Then
                                    vInTime = Convert.ToDateTime(InPunch(incr).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                                    vOutTime = Convert.ToDateTime(OutPunch(incr).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                                Else
                                    If InPunch.Count = OutPunch.Count Then
                                        vInTime = Convert.ToDateTime(InPunch(incr).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                                        vOutTime = Convert.ToDateTime(OutPunch(incr).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                                    Else
                                        vInTime = Convert.ToDateTime(InPunch(incr).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                                        vOutTime = New Date(1900, 1, 1, 0, 0, 0)
                                    End If
                                End If
                                ' An open record is saved with the 1900-01-01 out time and flags
                                ' 9/0. A closed pair is saved with 0/1. The single-punch case
                                ' above uses the same 9/0 argument order as this call.
                                Dim vaddDuty As Integer = 9
                                Dim vAddMode As Integer = 0
                                If vOutTime.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then
                                    vaddDuty = 0
                                    vAddMode = 1
                                End If
                                ' Each pair is saved as its own record under the same register id,
                                ' shift and day. The first failed save is raised to the Catch.
                                Dim blnTCRes As Boolean = objFenrotoDataHalper.SaveTimeRecord(vEmpId, vAttendanceRegID, vEmpshift, vDailyDate, vInTime, vOutTime, vaddDuty, vAddMode, BranchId)
                                If blnTCRes = False Then
                                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                End If
                            Next
                        End If

                    End If
                    ' Shift analysis for yesterday runs even when no punch fell in the window. AddStart,
                    ' like the reprocess runs, has analysed yesterday already, so it redoes it in Reprocess mode.
                    If ReProFlag <> 1 And LProFlag <> 1 And AddStartFlag <> 1 Then
                        ' Here the fifth constructor argument is the register id, where the
                        ' earlier analysis passed the duty value from the pair.
                        Dim objShiftAnalysis As New clsShiftAnalysis(vAccountId, vEmpId, vDailyDate.ToString("yyyy/MM/dd"), BranchId, vAttendanceRegID, "", AuxLog)
                        Dim bCalResult1 As Boolean = objShiftAnalysis.ShiftAnalysisTM()
                        If bCalResult1 = False Then
                            If objShiftAnalysis.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objShiftAnalysis.ErrorLog
                                objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord ShiftAnalysisTM1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            End If
                            Return False
                        End If
                    Else
                        Dim objReShiftAnalysis1 As New clsShiftAnalysis(vAccountId, vEmpId, vDailyDate.ToString("yyyy/MM/dd"), BranchId, vAttendanceRegID, "Reprocess", AuxLog)
                        Dim bReCalResult1 As Boolean = objReShiftAnalysis1.ShiftAnalysisTM()
                        If bReCalResult1 = False Then
                            If objReShiftAnalysis1.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objReShiftAnalysis1.ErrorLog
                                objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            End If
                            Return False
                        End If
                    End If
                    ' Window punches leave tblTimeLog only after the saves and the analysis
                    ' succeed. An earlier failure returns with them still in the log.
                    If drSelRows.Length > 0 Then
                        For dtcount As Integer = 0 To drSelRows.Length - 1
                            tblTimeLog.Rows.Remove(drSelRows(dtcount))
                        Next
                    End If

                End If
            Else
                ' The same ascending sort on OutTime, so the last row is today's record with the
                ' latest out time.
                Dim dvLastPro As New DataView(tblLastProcessedTR)
                dvLastPro.Sort = "OutTime ASC"
                tblLastProcessedTR = dvLastPro.ToTable
                Dim vIndex As Integer = 0
                Dim vAttDate As DateTime = New Date(1900, 1, 1, 0, 0, 0)
                Dim vInTime As DateTime = New Date(1900, 1, 1, 0, 0, 0)
                Dim vOutTime As DateTime = New Date(1900, 1, 1, 0, 0, 0)
                If tblLastProcessedTR.Rows.Count > 0 Then
                    Dim I As Integer = tblLastProcessedTR.Rows.Count - 1
                    ' This table has a different layout from the pair tables: 0 id, 2 date, 3 in,
                    ' 4 out.
                    vIndex = Convert.ToInt32(tblLastProcessedTR.Rows(I).Item(0).ToString)
                    vAttDate = Convert.ToDateTime(tblLastProcessedTR.Rows(I).Item(2).ToString).ToString("yyyy-MM-dd")
                    vInTime = Convert.ToDateTime(tblLastProcessedTR.Rows(I).Item(3).ToString).ToString("yyyy-MM-dd HH:mm")
                    vOutTime = Convert.ToDateTime(tblLastProcessedTR.Rows(I).Item(4).ToString).ToString("yyyy-MM-dd HH:mm")
                End If
                ' If the latest record is closed, every punch up to and including its out time is
                ' removed. A latest out time of 17:05 removes all punches at or before 17:05.
                If vOutTime.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then
                    Dim drVselmRows() As DataRow = tblTimeLog.Select("TimeStamp<='" & vOutTime.ToString("yyyy-MM-dd HH:mm") & "'")
                    For delcnt As Integer = 0 To drVselmRows.Length - 1
                        tblTimeLog.Rows.Remove(drVselmRows(delcnt))
                    Next
                Else
                    ' If the latest record is still open, only punches before its in time are
                    ' removed. The in punch and later punches stay in the log.
                    Dim drVselmRows() As DataRow = tblTimeLog.Select("TimeStamp<'" & vInTime.ToString("yyyy-MM-dd HH:mm") & "'")
                    For delcnt As Integer = 0 To drVselmRows.Length - 1
                        tblTimeLog.Rows.Remove(drVselmRows(delcnt))
                    Next
                End If
            End If
            Return True
        Catch ex As Exception
            ' Covers the deliberate throws above as well as any conversion or lookup error. Each
            ' one is logged and reported as False.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : CheckTimeRecord:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
            Return False
        End Try
    End Function

End Class
