' Turns an employee's raw punch timestamps into in/out time pairs for each shift of the current
' process date, then saves them with an attendance status and recalculates the hours that depend
' on that day. ProcessShifts picks a status from the process mode, fills the shared lstInOutTimes
' list through TimeSorter, and passes the result to SaveTimeRecord. LeaveSaveTimeRecord writes the
' attendance register and either stores pairs or applies leave and earned-hour rules. State is
' shared through class fields (EmpID, BranchId, CurrentProcessDate, tblTimeLog, lstInOutTimes,
' structCurrentShift), so TimeSorter must run after lstInOutTimes is cleared and before the save.
Imports Shifts
Imports TimeManager.Shifts
Imports Employees.Employee
Imports Common

Partial Public Class clsVisiblilityProcess

#Region "Declarations"

    ' Instance of shifts for an employee

#End Region

#Region "Save Time Record"

    ''' <summary>
    ''' Saves the process date for EmpID under the status name vStatus and returns True on success.
    ''' It sets the branch status on the attendance register and gets the register id. Pair statuses
    ''' then store or flag each pair in lstInOutTimes and run the shift analysis; OnWorkOff,
    ''' OnHoliday, OnLeave and Absent go to the register-validation and earned-hour branch instead.
    ''' A False return with vErrorFlag unset means a lookup found nothing, not that something
    ''' failed.
    ''' </summary>
    Private Function LeaveSaveTimeRecord(ByVal vStatus As String) As Boolean
        Dim validEmployee As Boolean = False
        Try
            ClearErrors()
            ' The status name is turned into its id once, and the same id is passed to both the
            ' register update and the register-id lookup so they find the same row.
            Dim AttendaceStatus As Integer = GetAttendaceStatusID(vStatus)
            Dim EmpBranchId As Integer = GetBranchIdByEmpId(EmpID)
            ' A branch id of 0 stops the save. If vErrorFlag is already set, that earlier error
            ' stays as it is; otherwise an invalid-branch message is logged.
            If EmpBranchId = 0 Then
                If vErrorFlag = True Then
                    Return False
                Else
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :LeaveSaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", vAccountId)
                    Return False
                End If
            End If

            ' Register calls take the date as "yyyy/MM/dd", while the deduction and reprocess
            ' calls below take "yyyy-MM-dd". Each call keeps the format it already uses.
            validEmployee = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID _
                                                                          , CurrentProcessDate.ToString("yyyy/MM/dd") _
                                                                          , AttendaceStatus, EmpBranchId)  'Update Attendance Register record
            If Not validEmployee Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :LeaveSaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If

            ' A register id of 0 means no row matches employee, date, status and branch. The
            ' function stops here because every later save is keyed on this id.
            Dim AttendanceRegisterId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttendaceStatus, EmpBranchId)
            'fetch attendance register id
            If AttendanceRegisterId = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :LeaveSaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If
            ' OnWorkOff, OnHoliday, OnLeave and Absent store no time pairs. Every other status
            ' saves the pairs from lstInOutTimes and then rebuilds the week.
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then
                ' With no pairs, nothing is saved and the shift analysis is skipped, but the week
                ' recalculation below still runs.
                If lstInOutTimes.Count > 0 Then
                    For Each row As PE2RETimeRecord In lstInOutTimes
                        Dim shift_id As Integer = row.Shift_id
                        Dim date_rec As Date = row.RecDate
                        Dim intime_rec As Date = row.InTime
                        Dim outtime_rec As Date = row.OutTime

                        ' A pair counts as already processed only when shift, date and both times
                        ' match exactly, down to the second in "yyyy-MM-dd HH:mm:ss" form. A pair
                        ' that is one second off is saved as a new record.
                        Dim rows() As DataRow = tblProcessedRecords.Select("Shift_id='" & shift_id & "' And Date='" & date_rec.ToString("yyyy-MM-dd") & "' And InTime='" & intime_rec.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & outtime_rec.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        ' A pair not yet in tblProcessedRecords is inserted against this register
                        ' id. The first failed insert ends the function, so pairs before it stay
                        ' stored.
                        If rows.Length = 0 Then
                            Dim validre As Boolean = objFenrotoDataHalper.SaveTimeRecordReprocess(EmpID, AttendanceRegisterId, row.Shift_id, row.RecDate, row.InTime, row.OutTime, row.Defaulter, row.Approved, 2, BranchId) ' Store the time records

                            If Not validre = True Then
                                If objFenrotoDataHalper.ErrorFlag Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :LeaveSaveTimeRecord SaveTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                End If
                                Return False
                            End If
                        Else
                            ' Every processed row that matches the pair is updated by its "id"
                            ' column, so duplicate matches are each updated.
                            For Each r As DataRow In rows
                                Dim id As Integer = r("id")
                                Dim validre As Boolean = objFenrotoDataHalper.UpdateTimeRecordReprocess(id, 0, 11)
                                If Not validre = True Then
                                    If objFenrotoDataHalper.ErrorFlag Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :LeaveSaveTimeRecord UpdateTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                    End If
                                    Return False
                                End If
                            Next
                        End If

                    Next
                    ' The shift analysis runs once after all pairs are written, in "Reprocess"
                    ' mode, so it sees the records just stored for this register id.
                    Dim objShiftAnalysis As New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), BranchId, AttendanceRegisterId, "Reprocess", AuxLog)

                    Dim ShiftAnalysis As Boolean = objShiftAnalysis.ShiftAnalysisTM()
                    If Not ShiftAnalysis = True Then
                        If objShiftAnalysis.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objShiftAnalysis.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If

                End If

                ' GetDayOfWeek supplies the weekday name a calculation week starts on. An empty
                ' name stops the function, and the helper's error is copied only when it set its
                ' flag.
                Dim vDay As String = objFenrotoDataHalper.GetDayOfWeek
                If vDay = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

                ' 1900-01-01 is a placeholder; both branches below overwrite it. The week is
                ' always seven days long: start plus 6.
                Dim FirstCalStartDate As New Date(1900, 1, 1, 0, 0, 0)
                Dim FirstCalEndDate As New Date(1900, 1, 1, 0, 0, 0)
                ' The "dddd" day name depends on the current culture, so it only matches vDay if
                ' both come from the same culture. Example: a process date that is a Monday with
                ' vDay "Monday" gives the week Monday to the following Sunday.
                Dim currday As String = CurrentProcessDate.ToString("dddd")
                If currday = vDay Then
                    FirstCalStartDate = CurrentProcessDate.Date
                    FirstCalEndDate = CurrentProcessDate.Date.AddDays(6)
                Else
                    Dim resday As Integer = GetReDayIndex(vDay)
                    FirstCalStartDate = GetEndDateOfWeek(resday, CurrentProcessDate.Date)
                    FirstCalEndDate = FirstCalStartDate.AddDays(6)
                End If
                ' Leave days are recalculated from the process date to the end of its calculation
                ' week.
                Dim valid As Boolean = objDeduHour.ReCalculateLeaveDay(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), FirstCalEndDate.ToString("yyyy-MM-dd"))
                If Not valid Then
                    If objDeduHour.ErrorFlag Then
                        ' A failure with the error flag set is thrown and then logged by the Catch
                        ' below. A failure without the flag is ignored, and the function goes on
                        ' to return True.
                        Throw New Exception(objDeduHour.ErrorLog)
                    End If
                End If

            Else
                ' The register id is fetched again with the same arguments for the no-pair
                ' statuses. Later calls in this branch still use AttendanceRegisterId from above.
                Dim AttendanceRegisterId1 As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttendaceStatus, EmpBranchId)
                'fetch attendance register id
                If AttendanceRegisterId1 = 0 Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If

                Dim validated As Boolean = objFenrotoDataHalper.CheckAttTMValid(AttendanceRegisterId1, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))  'Check for the validity of the employee to process the attendance register record

                ' When validation fails without an error flag, the register update is skipped but
                ' the earned-hour steps below still run.
                If validated = False Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        Return False
                    End If
                Else


                    ' Marks the register row with value 1 for this date and branch, but only once
                    ' CheckAttTMValid has accepted it.
                    validEmployee = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd") _
                                                                                , 1, EmpBranchId)

                    If Not validEmployee Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            Return False
                        End If

                    End If
                End If
                ' Everything inside this block is skipped when AuxLog is 1, including the week
                ' calculation, hour deduction, reprocess and leave-hour storage.
                If AuxLog <> 1 Then
                    ' Fixed cutoff date: the reprocess and leave-hour steps below only apply to
                    ' process dates on or after it.
                    Dim shiftTM As Date = New Date(2016, 4, 1)
                    Dim vDay As String = objFenrotoDataHalper.GetDayOfWeek
                    If vDay = String.Empty Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If

                    ' Works out the same seven-day calculation week as the pair branch; its start
                    ' and end bound the reprocess call below.
                    Dim FirstCalStartDate As New Date(1900, 1, 1, 0, 0, 0)
                    Dim FirstCalEndDate As New Date(1900, 1, 1, 0, 0, 0)
                    Dim currday As String = CurrentProcessDate.ToString("dddd")
                    If currday = vDay Then
                        FirstCalStartDate = CurrentProcessDate.Date
                        FirstCalEndDate = CurrentProcessDate.Date.AddDays(6)
                    Else
                        Dim resday As Integer = GetReDayIndex(vDay)
                        FirstCalStartDate = GetEndDateOfWeek(resday, CurrentProcessDate.Date)
                        FirstCalEndDate = FirstCalStartDate.AddDays(6)
                    End If
                    ' Total and earned hours are deducted against the register id, with an empty
                    ' string as the last argument. A failure ends the function before any
                    ' reprocessing.
                    Dim objDeduHour1 As New clsDeductTHourEHour(vAccountId)
                    Dim dchk As Boolean = objDeduHour1.DeductTotalHoursEarnHour(EmpID, AttendanceRegisterId, CurrentProcessDate.ToString("yyyy-MM-dd"), "")
                    If dchk = False Then
                        If objDeduHour1.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objDeduHour1.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess Class : Function :LeaveSaveTimeRecord DeductTotalHoursEarnHour 1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If

                    If CurrentProcessDate.Date >= shiftTM.Date Then
                        Dim objShiftTotalHours As New clsShiftTotalHoursProcess(vAccountId)
                        Dim dat As New Date(1900, 1, 1, 0, 0, 0)
                        ' Reprocesses the attendance date in "Reprocess" mode. It passes the
                        ' 1900-01-01 midnight timestamp as text, together with the week start and
                        ' end found above.
                        Dim repstatus As Boolean = objShiftTotalHours.ReporcessAttDate(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), "Reprocess", dat.ToString("yyyy-MM-dd HH:mm:ss"), FirstCalStartDate.ToString("yyyy-MM-dd"), FirstCalEndDate.ToString("yyyy-MM-dd"), EmpBranchId)
                        If repstatus = False Then
                            If objShiftTotalHours.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objShiftTotalHours.ErrorLog
                                objerr.GetErrorMessage("clsVisiblilityProcess Class : Function :LeaveSaveTimeRecord ReporcessAttDate   :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            End If
                            Return False
                        End If
                    End If
                    If CurrentProcessDate.Date >= shiftTM.Date Then
                        ' Only OnLeave stores earned hours for the day. The two branches call
                        ' different storage methods depending on vAccountId.
                        If vStatus = "OnLeave" Then
                            If vAccountId = 218 Then
                                Dim objStoreContractedHours As New clsDeductTHourEHour(vAccountId)
                                Dim StoreResult As Boolean = objStoreContractedHours.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), EmpBranchId)
                                If StoreResult = False Then
                                    ' A flagged failure is thrown and logged by the Catch; an
                                    ' unflagged failure just returns False.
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
            Return True

        Catch ex As Exception
            ' Any exception, including the ones thrown on purpose above, ends up here: it sets the
            ' error fields, logs them with EmpID and returns False.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : LeaveSaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function


#End Region

#Region "Sorting Time Records"
    ''' <summary>
    ''' Reads all punches in tblTimeLog, oldest first, and adds one PE2RETimeRecord per in/out pair
    ''' to lstInOutTimes for CurRecDate. Errors are logged and stop the pairing, but entries already
    ''' added stay in the list.
    ''' </summary>
    Private Sub TimeSorter(ByVal InStartDate As Date, ByVal OutEndDate As Date, ByVal CurRecDate As Date)
        Dim MaxTimeGap As Integer
        Try

            ' MaxTimeGap is a number of hours. If the lookup returns 0, processing goes on with 0,
            ' and the out-time check below then drops every out time.
            MaxTimeGap = objFenrotoDataHalper.GetVisibilityHours(BranchId) 'Fetch the MaxSessionGap based on BranchId
            If MaxTimeGap = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetVisibilityHours:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If

            End If

            ' An empty filter returns every row, and sorting by TimeStamp is needed so that
            ' alternating in and out follows time order.
            Dim rowtime() As DataRow = tblTimeLog.Select("", "TimeStamp ASC") 'Fetch all the records from the employeetimelog
            Dim arrIn As New ArrayList()
            Dim arrOut As New ArrayList()

            Dim bTakeIn As Boolean = True
            Dim isInTimeAvailable As Boolean = False

            Dim intRowCount As Integer

            For Each row As DataRow In rowtime 'Iterate the time record

                ' Round-tripping through the "yyyy-MM-dd HH:mm:ss" string cuts the timestamp to
                ' whole seconds before any comparison.
                Dim timeVal As Date = Convert.ToDateTime(row("TimeStamp")).ToString("yyyy-MM-dd HH:mm:ss")

                ' The first punch is always an in time and becomes the comparison base, so the
                ' InStartDate passed in is overwritten.
                If intRowCount = 0 Then 'First Record get the Intime

                    InStartDate = timeVal.ToString("yyyy-MM-dd HH:mm:ss")
                    arrIn.Add(timeVal.ToString("yyyy-MM-dd HH:mm:ss"))
                    bTakeIn = False
                    isInTimeAvailable = True
                Else
                    ' A punch within IGNORE_COUNT minutes of the last accepted punch is dropped,
                    ' and the base only moves on accepted punches. Accepted punches alternate
                    ' between in and out. Example with IGNORE_COUNT 5: punches 09:00, 09:03,
                    ' 13:00, 14:00, 18:00 give ins 09:00 and 14:00 and outs 13:00 and 18:00.
                    If (timeVal.Subtract(InStartDate)).TotalMinutes > IGNORE_COUNT Then
                        InStartDate = timeVal.ToString("yyyy-MM-dd HH:mm:ss") 'Assign current record to base for next comparision
                        If bTakeIn = True Then
                            arrIn.Add(timeVal.ToString("yyyy-MM-dd HH:mm:ss"))
                            bTakeIn = False
                            isInTimeAvailable = True

                        Else
                            arrOut.Add(timeVal.ToString("yyyy-MM-dd HH:mm:ss"))
                            bTakeIn = True
                            isInTimeAvailable = False

                        End If
                    End If
                End If

                intRowCount += 1
            Next


            ' set intime and outtime
            Dim maxPairCount As Integer = arrIn.Count


            ' Pairs are built by index: in k goes with out k. Only the last in time can lack an
            ' out, because ins and outs alternate starting with an in.
            For k As Integer = 0 To arrIn.Count - 1 Step 1 'create pair of intime and outtime

                Dim inTime As Date
                Dim outTime As Date

                If Not k = maxPairCount - 1 Then
                    inTime = Convert.ToDateTime(arrIn(k).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                    outTime = Convert.ToDateTime(arrOut(k).ToString).ToString("yyyy-MM-dd HH:mm:ss")

                Else
                    ' When the final in has no matching out, for example an odd number of accepted
                    ' punches, the out time is the 1900-01-01 midnight placeholder, which means no
                    ' out punch.
                    If arrIn.Count = arrOut.Count Then

                        inTime = Convert.ToDateTime(arrIn(k).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                        outTime = Convert.ToDateTime(arrOut(k).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                    Else
                        inTime = Convert.ToDateTime(arrIn(k).ToString).ToString("yyyy-MM-dd HH:mm:ss")
                        outTime = New DateTime(1900, 1, 1, 0, 0, 0)
                    End If
                End If

                ' Pairing stops at the first in time dated after CurRecDate, so later punches in
                ' the log make no records.
                If (inTime.Date) > (CurRecDate.Date) Then
                    Exit For
                End If

                ' An out time after midnight of CurRecDate is only kept if it comes earlier than
                ' in plus MaxTimeGap hours. Example with MaxTimeGap 12: in 09:00, out 22:00 is not
                ' earlier than 21:00, so the out becomes the placeholder.
                If outTime > (CurRecDate.Date) Then
                    If Not outTime < inTime.AddHours(MaxTimeGap) Then
                        outTime = New DateTime(1900, 1, 1)
                    End If
                End If

                ' The stored Defaulter value is 9 when the out time is the placeholder and 0 when
                ' a real out time exists.
                Dim DefaultCount As Integer = 9
                Dim isDefaulter As Integer = 0
                If Not outTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                    DefaultCount = 0
                    isDefaulter = 1
                End If

                ' Each pair gets Shift_id 1, Approved 1, zero late, early and overtime, and
                ' CurRecDate as its record date, whichever shift row called this.
                strucTimeRecord = New PE2RETimeRecord

                With strucTimeRecord
                    .Defaulter = DefaultCount
                    .Approved = 1
                    .InTime = inTime.ToString("yyyy-MM-dd HH:mm:ss")
                    .OutTime = outTime.ToString("yyyy-MM-dd HH:mm:ss")
                    .LateTime = 0
                    .EarlyTime = 0
                    .OverTime = 0
                    .RecDate = CurRecDate
                    .IsInTimeSet = True
                    .IsOutTimeSet = True
                    .Shift_id = 1
                End With
                lstInOutTimes.Add(strucTimeRecord)

            Next

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : TimeSorter :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
        End Try

    End Sub

#End Region

#Region "Processing Shift"

    ''' <summary>
    ''' Runs one save per shift row for modes based on timestamps, and a single save with an empty
    ''' pair list for Absent, Leave, Holiday and WorkOff. Each save status is chosen from the mode
    ''' and from whether TimeSorter found any pairs.
    ''' </summary>
    Private Sub ProcessShifts(ByVal Mode As ShiftProcessMode)
        If Mode = ShiftProcessMode.TimeStamp Then
            Dim InDate As Date
            Dim OutDate As Date

            ' rowAvailableShifts must already hold this day's shift rows with ShiftId, InTime,
            ' OutTime and PlusDay. With no rows, nothing is saved in this mode.
            For Each row As DataRow In rowAvailableShifts

                ' assigning current shift values to structure
                structCurrentShift = New PE2RECurrentShift
                With structCurrentShift
                    .id = row("ShiftId")
                    .InTime = row("InTime")
                    .OutTime = row("OutTime")
                    .PlusDay = row("PlusDay")
                    .IsProcessed = False
                End With

                ' Create in & out date
                InDate = CurrentProcessDate
                ' Only the hour and minute of the shift times are added to the process date, so
                ' seconds in the shift definition are dropped.
                InDate = InDate.AddHours(structCurrentShift.InTime.Hour)
                InDate = InDate.AddMinutes(structCurrentShift.InTime.Minute)


                ' PlusDay 1 marks an overnight shift. Example: shift 22:00 to 06:00 on date D
                ' gives InDate D 22:00 and OutDate D+1 06:00.
                If structCurrentShift.PlusDay = 1 Then
                    OutDate = CurrentProcessDate.AddDays(1)
                Else
                    OutDate = CurrentProcessDate
                End If

                OutDate = OutDate.AddHours(structCurrentShift.OutTime.Hour)
                OutDate = OutDate.AddMinutes(structCurrentShift.OutTime.Minute)

                ' Clearing before TimeSorter keeps pairs from a previous shift row out of this
                ' row's save.
                lstInOutTimes.Clear()
                'Sorting function on InTime And OutTime
                TimeSorter(InDate, OutDate, CurrentProcessDate)
                ' With no pairs, the day is saved as OnWorkOff instead of Present.
                If lstInOutTimes.Count > 0 Then

                    SaveTimeRecord("Present")
                Else

                    SaveTimeRecord("OnWorkOff")
                End If
            Next
        ElseIf Mode = ShiftProcessMode.Absent Then
            ' Absent is saved with its own status, apart from WorkOff.
            strucTimeRecord = New PE2RETimeRecord With {.RecDate = CurrentProcessDate}
            ' The empty list means the save stores no time pairs; strucTimeRecord carries only the
            ' process date.
            lstInOutTimes.Clear()
            SaveTimeRecord("Absent")
        ElseIf Mode = ShiftProcessMode.Leave Then
            strucTimeRecord = New PE2RETimeRecord With {.RecDate = CurrentProcessDate}
            lstInOutTimes.Clear()
            SaveTimeRecord("OnLeave")
        ElseIf Mode = ShiftProcessMode.Holiday Then
            strucTimeRecord = New PE2RETimeRecord With {.RecDate = CurrentProcessDate}
            lstInOutTimes.Clear()
            SaveTimeRecord("OnHoliday")
        ElseIf Mode = ShiftProcessMode.WorkOff Then
            strucTimeRecord = New PE2RETimeRecord With {.RecDate = CurrentProcessDate}
            lstInOutTimes.Clear()
            SaveTimeRecord("OnWorkOff")
        ElseIf Mode = ShiftProcessMode.PresentOnHoliday Then
            Dim InDate As Date
            Dim OutDate As Date
            For Each row As DataRow In rowAvailableShifts

                ' assigning current shift values to structure
                structCurrentShift = New PE2RECurrentShift
                With structCurrentShift
                    .id = row("ShiftId")
                    .InTime = row("InTime")
                    .OutTime = row("OutTime")
                    .PlusDay = row("PlusDay")
                    .IsProcessed = False
                End With

                ' Create in & out date
                InDate = CurrentProcessDate
                InDate = InDate.AddHours(structCurrentShift.InTime.Hour)
                InDate = InDate.AddMinutes(structCurrentShift.InTime.Minute)
                If structCurrentShift.PlusDay = 1 Then
                    OutDate = CurrentProcessDate.AddDays(1)
                Else
                    OutDate = CurrentProcessDate
                End If
                OutDate = OutDate.AddHours(structCurrentShift.OutTime.Hour)
                OutDate = OutDate.AddMinutes(structCurrentShift.OutTime.Minute)
                lstInOutTimes.Clear()
                ' A new list instance replaces the cleared one, so only this class field points to
                ' the pairs that TimeSorter adds.
                lstInOutTimes = New List(Of PE2RETimeRecord)()
                'Sorting function on InTime And OutTime
                TimeSorter(InDate, OutDate, CurrentProcessDate)
                If lstInOutTimes.Count > 0 Then

                    ' A holiday with punches is saved as PresentOnHoliday; without punches it
                    ' falls back to OnWorkOff.
                    SaveTimeRecord("PresentOnHoliday")
                Else

                    SaveTimeRecord("OnWorkOff")
                End If
            Next

        ElseIf Mode = ShiftProcessMode.PresentOnWorkOff Then
            Dim InDate As Date
            Dim OutDate As Date
            For Each row As DataRow In rowAvailableShifts

                ' assigning current shift values to structure
                structCurrentShift = New PE2RECurrentShift
                With structCurrentShift
                    .id = row("ShiftId")
                    .InTime = row("InTime")
                    .OutTime = row("OutTime")
                    .PlusDay = row("PlusDay")
                    .IsProcessed = False
                End With

                ' Create in & out date
                InDate = CurrentProcessDate
                InDate = InDate.AddHours(structCurrentShift.InTime.Hour)
                InDate = InDate.AddMinutes(structCurrentShift.InTime.Minute)
                If structCurrentShift.PlusDay = 1 Then
                    OutDate = CurrentProcessDate.AddDays(1)
                Else
                    OutDate = CurrentProcessDate
                End If
                OutDate = OutDate.AddHours(structCurrentShift.OutTime.Hour)
                OutDate = OutDate.AddMinutes(structCurrentShift.OutTime.Minute)
                lstInOutTimes.Clear()
                lstInOutTimes = New List(Of PE2RETimeRecord)()
                'Sorting function on InTime And OutTime
                TimeSorter(InDate, OutDate, CurrentProcessDate)
                If lstInOutTimes.Count > 0 Then

                    ' A work-off day with punches is saved as PresentOnWorkOff; otherwise it is
                    ' saved as OnWorkOff.
                    SaveTimeRecord("PresentOnWorkOff")
                Else

                    SaveTimeRecord("OnWorkOff")
                End If
            Next
        ElseIf Mode = ShiftProcessMode.Defaulter Then

            ' The Defaulter mode uses the employee's default shift instead of rowAvailableShifts
            ' and saves only once.
            TakeDefaultShift()

            Dim InDate As Date
            Dim OutDate As Date

            InDate = CurrentProcessDate
            InDate = InDate.AddHours(structCurrentShift.InTime.Hour)
            InDate = InDate.AddMinutes(structCurrentShift.InTime.Minute)

            If structCurrentShift.PlusDay = 1 Then
                OutDate = CurrentProcessDate.AddDays(1)
            Else
                OutDate = CurrentProcessDate
            End If

            OutDate = OutDate.AddHours(structCurrentShift.OutTime.Hour)
            OutDate = OutDate.AddMinutes(structCurrentShift.OutTime.Minute)

            lstInOutTimes.Clear()
            lstInOutTimes = New List(Of PE2RETimeRecord)()
            'Sorting function on InTime And OutTime
            TimeSorter(InDate, OutDate, CurrentProcessDate)
            If lstInOutTimes.Count > 0 Then

                SaveTimeRecord("Defaulter")
            Else

                SaveTimeRecord("OnWorkOff")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sets structCurrentShift, which the Defaulter branch of ProcessShifts reads right after this
    ''' call to build InDate and OutDate.
    ''' </summary>
    Private Sub TakeDefaultShift()
        structCurrentShift = New PE2RECurrentShift
        structCurrentShift = GetDefaultShift()

    End Sub

    ''' <summary>
    ''' Fills the function's return value from the default-shift rows for EmpID. If the table is
    ''' Nothing, the return type's default value comes back, and an error is logged only when the
    ''' helper flagged one.
    ''' </summary>
    Private Function GetDefaultShift() As PE2RECurrentShift
        Dim dt As DataTable
        Try
            ClearErrors()
            dt = objFenrotoDataHalper.GetDefaultShift(EmpID)
            If dt Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetDefaultShift DB :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If

            Else
                ' Each row overwrites the same return value, so with several rows the last one
                ' wins; with zero rows nothing is set.
                For Each row As DataRow In dt.Rows

                    With GetDefaultShift
                        .id = row("id")
                        .InTime = row("InTime")
                        .OutTime = row("OutTime")
                        .PlusDay = row("PlusDay")
                        .IsProcessed = False
                    End With

                Next

            End If
        Catch ex As Exception
            ' An exception, for example from a missing column or a failed cast, is logged, and
            ' whatever was filled in so far is returned.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetDefaultShift :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)

        End Try
    End Function

#End Region

End Class
