' Turns one employee's raw punches for the current process date into stored in/out pairs and
' attendance register updates, one shift at a time. ProcessShifts picks a path by mode.
' Punch-based modes take each row of rowAvailableShifts, or the default shift from
' GetDefaultShift, build that shift's time window, let TimeSorter fill lstInOutTimes from
' tblTimeLog, and then call SaveTimeRecord with a status string. No-punch modes empty the list and
' call SaveTimeRecord directly. LeaveSaveTimeRecord writes a day's status to the register, then
' either saves or updates pairs and reruns shift analysis, or validates the register and
' recalculates deducted and earned hours for the week. The methods share instance state
' (structCurrentShift, strucTimeRecord, lstInOutTimes, CurrentProcessDate, EmpID and the
' vErrorFlag/vErrorLog pair), so the shift must be loaded before TimeSorter runs, and most
' failures are reported through those flags and objerr rather than thrown out.
Imports TimeManager.Branches
Imports TimeManager.Shifts
Imports TimeManager.Departments
Imports TimeManager.Employees
Imports TimeManager.Security
Imports TimeManager.Reports
Imports TimeManager.TimeAttendance
Imports TimeManager.Settings
Imports TimeManager.Organization
Imports TimeManager.Data
Imports TimeManager.Employees.clsEmployee
Imports TimeManager.ControlPanel
Imports TimeManager.Overtime
Imports TimeManager.Leaves
Imports TimeManager.Leaves.clsLeave
Imports TimeManager.Utilities
Imports TimeManager.ExceptionsManager
Imports TimeManager.ESSTimeAttendance
Imports TimeManager.Management
Imports TimeManager.SMS
Imports TimeManager.TimeAttendance.clsAttendanceSummary
Imports TimeManager.AttendanceProcess.clsProcessTimeandAttendance
Imports TimeManager

Partial Public Class cls24HoursSimpleProcess

#Region "Declarations"

    'Shift Declarations

    'Time record Declarations

#End Region

    ''' <summary>
    ''' Returns True when the steps succeed and False otherwise; on failure a helper's ErrorFlag and
    ''' ErrorLog are copied into vErrorFlag/vErrorLog and logged, and exceptions are caught and
    ''' reported the same way. The names OnWorkOff, OnHoliday, OnLeave and Absent choose the
    ''' no-punch path. Any other vStatus is treated as a worked day whose pairs are already in
    ''' lstInOutTimes.
    ''' </summary>
    Private Function LeaveSaveTimeRecord(ByVal vStatus As String) As Boolean
        Dim ResultId As Boolean = False
        Try
            ClearErrors()

            Dim AttStatusId As Integer = GetAttendaceStatusID(vStatus)
            Dim EmpBranchId As Integer = GetBranchIdByEmpId(EmpID)
            ' A branch id of 0 stops the run. When vErrorFlag is already set the method returns
            ' without a second log entry; otherwise it logs an invalid-branch message itself.
            If EmpBranchId = 0 Then
                If vErrorFlag = True Then
                    Return False
                Else
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :LeaveSaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", vAccountId)
                    Return False
                End If
            End If
            ' The register is updated first and then read back below with the same employee, date,
            ' status and branch, so the id lookup depends on this call having succeeded.
            ResultId = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttStatusId, EmpBranchId)

            ' A False result without ErrorFlag still stops processing, only without a log entry;
            ' the same pattern recurs for each helper call below.
            If ResultId = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :LeaveSaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If

                Return False
            End If
            '14-01-2014 
            Dim AttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttStatusId, EmpBranchId)
            ' 0 means no register row matched; every later step needs this id, so the method stops
            ' here.
            If AttRegId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :LeaveSaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If

                Return False
            End If

            ' Leave, holiday, work-off and absent days carry no punches, so they take the register
            ' and hours path below instead of saving in/out pairs.
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then

                'this is because if registration did not exist earlier, in/out will also not. so SaveTimeRecordReprocess will return false coz the transaction did not exist or updated
                If lstInOutTimes.Count > 0 Then
                    For Each obj As PE2RETimeRecord In lstInOutTimes
                        Dim PE2Shift_id As Integer = obj.Shift_id
                        Dim PE2Date As Date = obj.RecDate
                        Dim PE2intime As Date = obj.InTime
                        Dim Pe2outtime As Date = obj.OutTime

                        ' A stored pair counts as existing only if shift id, date, in time and out
                        ' time all match to the second in these string forms. A pair whose out
                        ' time changed since the last run therefore finds no match and is saved as
                        ' a new record.
                        Dim ExistingInOuts() As DataRow = tblProcessedRecords.Select("Shift_id='" & PE2Shift_id & "' And Date='" & PE2Date.ToString("yyyy-MM-dd") & "' And InTime='" & PE2intime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & Pe2outtime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        If ExistingInOuts.Length = 0 Then
                            ' New pairs go against the register id from above with the constant 2
                            ' and the class-level BranchId, not the EmpBranchId looked up at the
                            ' start.
                            Dim result As Boolean = objFenrotoDataHalper.SaveTimeRecordReprocess(EmpID, AttRegId, obj.Shift_id, obj.RecDate, obj.InTime, obj.OutTime, obj.Defaulter, obj.Approved, 2, BranchId)
                            If result = False Then
                                If objFenrotoDataHalper.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :LeaveSaveTimeRecord SaveTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                End If

                                Return False
                            End If
                        Else
                            ' Every matching stored row is updated by its id with the values 0 and
                            ' 11; one failed update returns False at once, leaving the rows
                            ' updated earlier in this loop as they are.
                            For Each row As DataRow In ExistingInOuts
                                Dim TransId As Integer = row.Item("id")
                                Dim ress As Boolean = objFenrotoDataHalper.UpdateTimeRecordReprocess(TransId, 0, 11)
                                If ress = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :LeaveSaveTimeRecord UpdateTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                    End If

                                    Return False
                                End If
                            Next
                        End If

                    Next

                    ' Shift analysis runs once, after all pairs are written, in Reprocess mode for
                    ' this register id, so it sees the records saved or updated in the loop above.
                    ' It is skipped when lstInOutTimes is empty.
                    Dim ObjAnalysis As New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), BranchId, AttRegId, "Reprocess", AuxLog)
                    Dim boolAnalysis As Boolean = ObjAnalysis.ShiftAnalysisTM
                    If boolAnalysis = False Then
                        If ObjAnalysis.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = ObjAnalysis.ErrorLog
                            objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        End If

                        Return False
                    End If
                End If


                ' The configured first day of the week comes back as a day name; an empty string
                ' ends the run with False, logged only through the flag and log fields.
                Dim DayOfWeek As String = objFenrotoDataHalper.GetDayOfWeek
                If DayOfWeek = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog

                    End If

                    Return False
                End If

                ' 1900-01-01 is the unset value in this class; both ends are replaced on every
                ' path below.
                Dim WeekStartDate As Date = New Date(1900, 1, 1, 0, 0, 0)
                Dim WeekEndDate As Date = New Date(1900, 1, 1, 0, 0, 0)

                ' ToString("dddd") gives the full day name in the current culture, so the match
                ' below is a plain name comparison with the configured value.
                Dim CurrentDayOfWeek As String = CurrentProcessDate.ToString("dddd")

                ' When the process date falls on the configured start day, the week is that date
                ' plus six days; for example, a Monday process date with a Monday start gives that
                ' Monday through the following Sunday. Otherwise the start comes from
                ' GetReDayIndex and GetEndDateOfWeek, and the end is six days later.
                If CurrentDayOfWeek = DayOfWeek Then
                    WeekStartDate = CurrentProcessDate.Date
                    WeekEndDate = CurrentProcessDate.Date.AddDays(6)
                Else
                    Dim CurrentDayOfWeekIndex As Integer = GetReDayIndex(DayOfWeek)
                    WeekStartDate = GetEndDateOfWeek(CurrentDayOfWeekIndex, CurrentProcessDate.Date)
                    WeekEndDate = WeekStartDate.AddDays(6)
                End If

                ' Leave days are recalculated from the process date to the end of the computed
                ' week. A False result with ErrorFlag set throws, which the Catch turns into a
                ' logged False. A False result without the flag is ignored and the method still
                ' returns True.
                Dim blnResult As Boolean = objDeduHour.ReCalculateLeaveDay(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), WeekEndDate.ToString("yyyy-MM-dd"))

                If blnResult = False Then
                    If objDeduHour.ErrorFlag = True Then
                        Throw New Exception(objDeduHour.ErrorLog)
                    End If

                End If

            Else

                ' Same lookup with the same arguments as AttRegId; the id found here feeds the
                ' validity check and register update, while the hour deduction below uses
                ' AttRegId.
                Dim AttRegisterId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttStatusId, EmpBranchId)

                If AttRegisterId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If

                    Return False
                End If

                ' A failed check with ErrorFlag set returns False. A failed check without the flag
                ' skips the register update and carries on to the hour steps.
                Dim tmpTMValid As Boolean = objFenrotoDataHalper.CheckAttTMValid(AttRegisterId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
                If tmpTMValid = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        Return False
                    End If
                Else

                    ' Only a register that passed the check is updated, with the value 1 for the
                    ' process date and branch; a False result stops processing only when the
                    ' helper flagged an error.
                    ResultId = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), 1, EmpBranchId)

                    If ResultId = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            Return False
                        End If
                    End If

                End If

                ' When AuxLog is 1 all the hour steps are skipped, so such a run only touches the
                ' register.
                If AuxLog <> 1 Then

                    ' Cut-over date. The weekly total-hours reprocessing and the storing of
                    ' contracted hours below run only for process dates on or after it, while the
                    ' deduction call runs for every date.
                    Dim ImplementDeductHoursDate As New Date(2016, 4, 1)
                    Dim DayOfWeek As String = objFenrotoDataHalper.GetDayOfWeek
                    If DayOfWeek = String.Empty Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog

                        End If

                        Return False
                    End If

                    ' Same week-window rule as the worked-day path; here both ends are used,
                    ' because ReporcessAttDate takes the week start and end.
                    Dim WeekStartDate As Date = New Date(1900, 1, 1, 0, 0, 0)
                    Dim WeekEndDate As Date = New Date(1900, 1, 1, 0, 0, 0)

                    Dim CurrentDayOfWeek As String = CurrentProcessDate.ToString("dddd")

                    If CurrentDayOfWeek = DayOfWeek Then
                        WeekStartDate = CurrentProcessDate.Date
                        WeekEndDate = CurrentProcessDate.Date.AddDays(6)
                    Else
                        Dim CurrentDayOfWeekIndex As Integer = GetReDayIndex(DayOfWeek)
                        WeekStartDate = GetEndDateOfWeek(CurrentDayOfWeekIndex, CurrentProcessDate.Date)
                        WeekEndDate = WeekStartDate.AddDays(6)
                    End If

                    Dim objDeductHours As New clsDeductTHourEHour(vAccountId)
                    ' Deduction runs for every no-punch status before the cut-over check, against
                    ' AttRegId and with an empty final argument.
                    Dim DeductResult As Boolean = objDeductHours.DeductTotalHoursEarnHour(EmpID, AttRegId, CurrentProcessDate.ToString("yyyy-MM-dd"), "")

                    If DeductResult = False Then

                        If objDeductHours.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objDeductHours.ErrorLog
                            objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function :LeaveSaveTimeRecord DeductTotalHoursEarnHour 1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        End If

                        Return False
                    End If

                    If CurrentProcessDate.Date >= ImplementDeductHoursDate.Date Then
                        Dim objAttendanceTotalHours As New clsShiftTotalHoursProcess(vAccountId)
                        Dim DateNothing As New Date(1900, 1, 1, 0, 0, 0)
                        ' DateNothing is the 1900 sentinel that TimeSorter also uses for a missing
                        ' out time; it is passed in the time slot along with the week bounds and
                        ' the branch looked up at the start.
                        Dim ReProcessResult As Boolean = objAttendanceTotalHours.ReporcessAttDate(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), "Reprocess", DateNothing.ToString("yyyy-MM-dd HH:mm:ss"), WeekStartDate.ToString("yyyy-MM-dd"), WeekEndDate.ToString("yyyy-MM-dd"), EmpBranchId)

                        If ReProcessResult = False Then
                            If objAttendanceTotalHours.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objAttendanceTotalHours.ErrorLog
                                objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function :LeaveSaveTimeRecord ReporcessAttDate   :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            End If
                            Return False
                        End If
                    End If

                    'Store contracted hours
                    If CurrentProcessDate.Date >= ImplementDeductHoursDate.Date Then
                        ' Only leave days store hours. Account 218 stores earned hours through
                        ' StoreEarnHoursOnLeave, and every other account stores contracted earned
                        ' hours. A failure with ErrorFlag set throws into the Catch; without the
                        ' flag the method returns False unlogged.
                        If vStatus = "OnLeave" Then
                            If vAccountId = 218 Then
                                Dim objStoreContractedHours As New clsDeductTHourEHour(vAccountId)
                                Dim StoreResult As Boolean = objStoreContractedHours.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), EmpBranchId)
                                If StoreResult = False Then
                                    If objStoreContractedHours.ErrorFlag Then Throw New Exception(objStoreContractedHours.ErrorLog)
                                    Return False
                                End If
                            Else
                                Dim objStoreContractedHours As New clsDeductTHourEHour(vAccountId)
                                Dim StoreResult As Boolean = objStoreContractedHours.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), EmpBranchId, "")
                                If StoreResult = False Then
                                    If objStoreContractedHours.ErrorFlag Then Throw New Exception(objStoreContractedHours.ErrorLog)
                                    Return False
                                End If
                            End If

                        End If

                    End If

                End If

            End If
            ' Also reached when ReCalculateLeaveDay or CheckAttTMValid returned False without an
            ' error flag.
            Return True
        Catch ex As Exception
            ' Exceptions from any helper, including those thrown on purpose above, end up here and
            ' are reported like returned failures.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : LeaveSaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits the punches in tblTimeLog that fall inside the window into alternating in and out
    ''' times and appends one record per pair to lstInOutTimes, stamped with CurRecDate and the id
    ''' of structCurrentShift. Both ends of the window are inclusive. It appends rather than clears,
    ''' so callers empty the list first. Exceptions set vErrorFlag/vErrorLog and are logged, and
    ''' pairs added before the failure stay in the list.
    ''' </summary>
    Private Sub TimeSorter(ByVal InStartDate As Date, ByVal OutEndDate As Date, ByVal CurRecDate As Date)
        Try

            ' Ascending order matters, because the alternation below assumes each punch is later
            ' than the one before.
            Dim rowTimeLog() As DataRow = tblTimeLog.Select("TimeStamp >='" & InStartDate.ToString("yyyy-MM-dd HH:mm:ss") & "' And TimeStamp <='" & OutEndDate.ToString("yyyy-MM-dd HH:mm:ss") & "'", "TimeStamp ASC")

            Dim arrTimeLogIn As New ArrayList
            Dim arrTimeLogOut As New ArrayList

            ' in case there is only one time record then its In time and there is no out time
            Dim IsInTime As Boolean = True
            ' Time of the last punch that was kept. Later punches are measured from it, not from
            ' the previous raw punch, so a run of close punches does not keep sliding the window
            ' forward.
            Dim ignoreTime As Date
            Dim thereisanin As Boolean = False
            ' Relies on Integer starting at 0, so the first row in the window is taken as the
            ' first In.
            Dim i As Integer
            For Each row As DataRow In rowTimeLog
                ' The round trip through the formatted string drops fractions of a second, keeping
                ' times at the same precision as the strings compared in LeaveSaveTimeRecord.
                Dim aTime As Date = Convert.ToDateTime(row.Item("TimeStamp")).ToString("yyyy-MM-dd HH:mm:ss")


                'this is the first log
                If i = 0 Then
                    ' The first punch in the window is always an In, whatever came before the
                    ' window.
                    ignoreTime = aTime.ToString("yyyy-MM-dd HH:mm:ss")
                    arrTimeLogIn.Add(aTime.ToString("yyyy-MM-dd HH:mm:ss"))
                    IsInTime = False
                    thereisanin = True
                Else

                    'check whether next time log is to be ignored
                    If aTime.Subtract(ignoreTime).TotalMinutes > IGNORE_COUNT Then
                        'this value will be used to ignore next time log
                        ignoreTime = aTime.ToString("yyyy-MM-dd HH:mm:ss")

                        'Check it is an In time or Out time
                        If IsInTime Then
                            arrTimeLogIn.Add(aTime.ToString("yyyy-MM-dd HH:mm:ss"))
                            IsInTime = False
                            thereisanin = True
                        Else
                            ' Example: for punches at 08:00, 08:02 and 17:00, where two minutes is
                            ' within IGNORE_COUNT and nine hours is beyond it, the result is In
                            ' 08:00, with 08:02 dropped, then Out 17:00. A later punch within
                            ' IGNORE_COUNT of 17:00 would be dropped the same way.
                            arrTimeLogOut.Add(aTime.ToString("yyyy-MM-dd HH:mm:ss"))
                            IsInTime = True
                            thereisanin = False
                        End If

                    End If
                End If
                i = i + 1

            Next

            ' Since punches alternate starting with an In, the in list holds as many entries as
            ' the out list or exactly one more, so only the last pair can lack an out. If the
            ' window had no punches, both lists are empty and nothing is added.
            Dim intIndex As Integer = arrTimeLogIn.Count
            For intNewCount As Integer = 0 To arrTimeLogIn.Count - 1
                Dim objInTime As Date
                Dim objOutTime As Date

                ' for last value
                If intNewCount = intIndex - 1 Then
                    ' check whether same number of count for both the array
                    If arrTimeLogIn.Count = arrTimeLogOut.Count Then
                        objInTime = DateTime.Parse(arrTimeLogIn.Item(intNewCount).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                        objOutTime = DateTime.Parse(arrTimeLogOut.Item(intNewCount).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                    Else
                        objInTime = DateTime.Parse(arrTimeLogIn.Item(intNewCount).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                        ' Unmatched last In gets the 1900 sentinel as its out time. Example: ins
                        ' at 08:00 and 13:00 with one out at 12:00 give the pairs 08:00 to 12:00
                        ' and 13:00 with no out.
                        objOutTime = New Date(1900, 1, 1, 0, 0, 0)
                    End If
                Else
                    objInTime = DateTime.Parse(arrTimeLogIn.Item(intNewCount).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                    objOutTime = DateTime.Parse(arrTimeLogOut.Item(intNewCount).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                End If

                ' An open pair is marked Defaulter 9 and Approved 0, a closed pair Defaulter 0 and
                ' Approved 1; the test compares the formatted out time with the sentinel string.
                Dim Defaulter As Integer = 9
                Dim Approved As Integer = 0

                If objOutTime.ToString("yyyy-MM-dd HH:mm:ss") <> "1900-01-01 00:00:00" Then
                    Defaulter = 0
                    Approved = 1
                End If

                ' strucTimeRecord is reset and refilled for each pair. Late, early and overtime
                ' start at zero, and both set-flags are True even when the out time is the
                ' sentinel.
                strucTimeRecord = Nothing
                With strucTimeRecord
                    .Defaulter = Defaulter
                    .Approved = Approved
                    .InTime = objInTime.ToString("yyyy-MM-dd HH:mm:ss")
                    .OutTime = objOutTime.ToString("yyyy-MM-dd HH:mm:ss")
                    .LateTime = 0
                    .EarlyTime = 0
                    .OverTime = 0
                    .RecDate = CurRecDate
                    .IsInTimeSet = True
                    .IsOutTimeSet = True
                    ' Ties each pair to the shift loaded by ProcessShifts, so structCurrentShift
                    ' must be set before this method runs.
                    .Shift_id = structCurrentShift.id

                End With
                lstInOutTimes.Add(strucTimeRecord)
            Next



        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : TimeSorter :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try

    End Sub
    'Procesing Shifts Here
    Private Sub ProcessShifts(ByVal Mode As ShiftProcessMode)

        ' Exactly one branch runs for the mode, and a mode not listed does nothing. TimeStamp,
        ' PresentOnHoliday, PresentOnWorkOff and Defaulter sort punches per shift and save them
        ' under their own status. Absent, Leave, Holiday and WorkOff save only the record date
        ' with an empty list.
        If Mode = ShiftProcessMode.TimeStamp Then
            ' Each available shift is handled in turn; lstInOutTimes is cleared before each one,
            ' so every SaveTimeRecord call sees only that shift's pairs.
            For Each rowShift As DataRow In rowAvailableShifts
                '<<<<<<<<<<<<<<start loading current shift>>>>>>>>>
                structCurrentShift = Nothing
                With structCurrentShift
                    .id = rowShift("ShiftId")
                    .InTime = rowShift("InTime")
                    .OutTime = rowShift("OutTime")
                    .PlusDay = rowShift("PlusDay")
                    .IsProcessed = False
                End With

                'Shift TimeBoundries
                Dim ShiftStartBoundry As New Date
                Dim ShiftEndBoundry As New Date

                ' The window starts at the process date plus the shift's in hour and minute.
                ' Seconds are ignored, and any time of day already in CurrentProcessDate would
                ' move both ends.
                ShiftStartBoundry = CurrentProcessDate
                ShiftStartBoundry = ShiftStartBoundry.AddHours(structCurrentShift.InTime.Hour)
                ShiftStartBoundry = ShiftStartBoundry.AddMinutes(structCurrentShift.InTime.Minute)

                ' PlusDay 1 moves the end to the next day. Example: a 22:00 to 06:00 shift with
                ' PlusDay 1 on process date D spans D 22:00 to D+1 06:00. With PlusDay 0 the same
                ' times would put the end before the start, and TimeSorter would select no
                ' punches.
                If structCurrentShift.PlusDay = 1 Then
                    ShiftEndBoundry = CurrentProcessDate.AddDays(1)
                Else
                    ShiftEndBoundry = CurrentProcessDate
                End If

                ShiftEndBoundry = ShiftEndBoundry.AddHours(structCurrentShift.OutTime.Hour)
                ShiftEndBoundry = ShiftEndBoundry.AddMinutes(structCurrentShift.OutTime.Minute)

                lstInOutTimes.Clear()
                ' CurrentProcessDate is the record date even when the window crosses midnight.
                TimeSorter(ShiftStartBoundry, ShiftEndBoundry, CurrentProcessDate)

                SaveTimeRecord("Present")


            Next

        ElseIf Mode = ShiftProcessMode.Absent Then

            ' Days without punches save only the record date and an empty pair list. Absent is
            ' stored under its own status, apart from WorkOff.
            strucTimeRecord = Nothing
            With strucTimeRecord
                .RecDate = CurrentProcessDate
            End With
            lstInOutTimes.Clear()
            SaveTimeRecord("Absent")
        ElseIf Mode = ShiftProcessMode.Leave Then
            ' Leave, holiday and work-off follow the Absent pattern and differ only in the status
            ' string; these strings match the four names LeaveSaveTimeRecord treats as no-punch
            ' days.
            strucTimeRecord = Nothing
            With strucTimeRecord
                .RecDate = CurrentProcessDate
            End With
            lstInOutTimes.Clear()
            SaveTimeRecord("OnLeave")
        ElseIf Mode = ShiftProcessMode.Holiday Then

            strucTimeRecord = Nothing
            With strucTimeRecord
                .RecDate = CurrentProcessDate
            End With
            lstInOutTimes.Clear()
            SaveTimeRecord("OnHoliday")

        ElseIf Mode = ShiftProcessMode.WorkOff Then

            strucTimeRecord = Nothing
            With strucTimeRecord
                .RecDate = CurrentProcessDate
            End With
            lstInOutTimes.Clear()
            SaveTimeRecord("OnWorkOff")

        ElseIf Mode = ShiftProcessMode.PresentOnHoliday Then
            ' Same window and sorting as the TimeStamp branch; only the status passed to
            ' SaveTimeRecord differs.
            For Each rowShift As DataRow In rowAvailableShifts
                '<<<<<<<<<<<<<<start loading current shift>>>>>>>>>
                structCurrentShift = Nothing
                With structCurrentShift
                    .id = rowShift("ShiftId")
                    .InTime = rowShift("InTime")
                    .OutTime = rowShift("OutTime")
                    .PlusDay = rowShift("PlusDay")
                    .IsProcessed = False
                End With

                'Shift TimeBoundries
                Dim ShiftStartBoundry As New Date
                Dim ShiftEndBoundry As New Date

                ShiftStartBoundry = CurrentProcessDate
                ShiftStartBoundry = ShiftStartBoundry.AddHours(structCurrentShift.InTime.Hour)
                ShiftStartBoundry = ShiftStartBoundry.AddMinutes(structCurrentShift.InTime.Minute)

                If structCurrentShift.PlusDay = 1 Then
                    ShiftEndBoundry = CurrentProcessDate.AddDays(1)
                Else
                    ShiftEndBoundry = CurrentProcessDate
                End If

                ShiftEndBoundry = ShiftEndBoundry.AddHours(structCurrentShift.OutTime.Hour)
                ShiftEndBoundry = ShiftEndBoundry.AddMinutes(structCurrentShift.OutTime.Minute)

                lstInOutTimes.Clear()
                ' Replacing the list after clearing it still leaves TimeSorter an empty list to
                ' append to.
                lstInOutTimes = New List(Of PE2RETimeRecord)
                TimeSorter(ShiftStartBoundry, ShiftEndBoundry, CurrentProcessDate)

                SaveTimeRecord("PresentOnHoliday")


            Next
        ElseIf Mode = ShiftProcessMode.PresentOnWorkOff Then

            ' Same per-shift window and sorting again, saved under the PresentOnWorkOff status.
            For Each rowShift As DataRow In rowAvailableShifts
                '<<<<<<<<<<<<<<start loading current shift>>>>>>>>>
                structCurrentShift = Nothing
                With structCurrentShift
                    .id = rowShift("ShiftId")
                    .InTime = rowShift("InTime")
                    .OutTime = rowShift("OutTime")
                    .PlusDay = rowShift("PlusDay")
                    .IsProcessed = False
                End With

                'Shift TimeBoundries
                Dim ShiftStartBoundry As New Date
                Dim ShiftEndBoundry As New Date

                ShiftStartBoundry = CurrentProcessDate
                ShiftStartBoundry = ShiftStartBoundry.AddHours(structCurrentShift.InTime.Hour)
                ShiftStartBoundry = ShiftStartBoundry.AddMinutes(structCurrentShift.InTime.Minute)

                If structCurrentShift.PlusDay = 1 Then
                    ShiftEndBoundry = CurrentProcessDate.AddDays(1)
                Else
                    ShiftEndBoundry = CurrentProcessDate
                End If

                ShiftEndBoundry = ShiftEndBoundry.AddHours(structCurrentShift.OutTime.Hour)
                ShiftEndBoundry = ShiftEndBoundry.AddMinutes(structCurrentShift.OutTime.Minute)

                lstInOutTimes.Clear()
                lstInOutTimes = New List(Of PE2RETimeRecord)
                TimeSorter(ShiftStartBoundry, ShiftEndBoundry, CurrentProcessDate)

                SaveTimeRecord("PresentOnWorkOff")


            Next

        ElseIf Mode = ShiftProcessMode.Defaulter Then

            ' No shift rows are used here: the employee's default shift is loaded into
            ' structCurrentShift, and a single window is built from it.
            TakeDefaultShift()

            'Shift TimeBoundries
            Dim ShiftStartBoundry As New Date
            Dim ShiftEndBoundry As New Date

            ShiftStartBoundry = CurrentProcessDate
            ShiftStartBoundry = ShiftStartBoundry.AddHours(structCurrentShift.InTime.Hour)
            ShiftStartBoundry = ShiftStartBoundry.AddMinutes(structCurrentShift.InTime.Minute)

            If structCurrentShift.PlusDay = 1 Then
                ShiftEndBoundry = CurrentProcessDate.AddDays(1)
            Else
                ShiftEndBoundry = CurrentProcessDate
            End If

            ShiftEndBoundry = ShiftEndBoundry.AddHours(structCurrentShift.OutTime.Hour)
            ShiftEndBoundry = ShiftEndBoundry.AddMinutes(structCurrentShift.OutTime.Minute)


            lstInOutTimes.Clear()
            lstInOutTimes = New List(Of PE2RETimeRecord)
            TimeSorter(ShiftStartBoundry, ShiftEndBoundry, CurrentProcessDate)

            SaveTimeRecord("Defaulter")

        End If
    End Sub

    ''' <summary>
    ''' Overwrites the shared structCurrentShift. If the lookup failed, the current shift becomes
    ''' whatever GetDefaultShift returned unfilled, and the Defaulter path carries on with it.
    ''' </summary>
    Private Sub TakeDefaultShift()
        structCurrentShift = Nothing
        structCurrentShift = GetDefaultShift()


    End Sub

    ''' <summary>
    ''' Reads the employee's default shift. When several rows come back each one overwrites the
    ''' fields, so the last row wins. When the query returns Nothing, has no rows or throws, no
    ''' field is set and the return value stays in its initial state. Errors go to
    ''' vErrorFlag/vErrorLog and objerr and are never rethrown.
    ''' </summary>
    Private Function GetDefaultShift() As PE2RECurrentShift
        Try
            ClearErrors()
            Dim tblTemp As DataTable = objFenrotoDataHalper.GetDefaultShift(EmpID)

            ' Nothing signals a failed query; it is logged only if the helper set ErrorFlag.
            If tblTemp Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetDefaultShift DB :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
            Else
                For Each row As DataRow In tblTemp.Rows
                    ' Assigning through the function name builds the return value in place, field
                    ' by field.
                    GetDefaultShift.id = row.Item("id")
                    GetDefaultShift.InTime = row.Item("InTime")
                    GetDefaultShift.OutTime = row.Item("OutTime")
                    GetDefaultShift.PlusDay = row.Item("PlusDay")
                    GetDefaultShift.IsProcessed = False
                Next
            End If


        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : GetDefaultShift :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try

    End Function

End Class
