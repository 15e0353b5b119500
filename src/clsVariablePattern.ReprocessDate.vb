' Rebuilds one employee's attendance for the calendar day of a given timestamp, according to a
' processing mode. For modes where the employee worked, ReprocessDate turns each row of
' rowAvailableShifts into a concrete in/out window on that day, lets TimeSorter fill lstInOutTimes
' for that window, and then calls UpdateTimeRecord. For leave, holiday, work-off and absent modes
' it skips the window and calls UpdateTimeRecord with an empty list. UpdateTimeRecord writes the
' day's status to the attendance register and then reconciles the punch pairs in lstInOutTimes
' with the rows already loaded into tblProcessedRecords. The shared state (EmpID, vAccountId,
' AuxLog, lstInOutTimes, tblProcessedRecords, strucTimeRecord, structCurrentShift and the error
' fields) must be set before these methods run.
Imports TimeManager.Departments
Imports TimeManager.Leave
Imports TimeManager.Shifts
Imports TimeManager.Holidays
Imports TimeManager.EmployeeManagement
Imports PunchMachineRoutines.clsData
Imports TimeManager.ODManagement
Imports TimeManager.Utility
Imports TimeManager.PeriodTx
Partial Public Class clsVariablePattern

    ''' <summary>
    ''' Mode picks the status string passed to UpdateTimeRecord. Only LastProTS.Date is used to
    ''' build windows and records, so its time of day has no effect. Errors are logged and stored in
    ''' vErrorFlag and vErrorLog instead of being thrown to the caller.
    ''' </summary>
    Private Sub ReprocessDate(ByVal Mode As ShiftProcessMode, ByVal LastProTS As DateTime)
        Try

            If Mode = ShiftProcessMode.TimeStamp Then
                ' Loads the rows already processed for this day, which UpdateTimeRecord later
                ' reads through tblProcessedRecords to decide whether to insert or update.
                getProcessedRecords(LastProTS)
                ' Each shift row is processed and saved on its own, so one day can receive time
                ' records from several shifts.
                For Each row As DataRow In rowAvailableShifts
                    Dim EmpCurrentDateInTime As DateTime
                    Dim EmpcurrentDateOutTime As DateTime
                    ' The shift fields are cleared first and then filled from the current row.
                    structCurrentShift = Nothing
                    With structCurrentShift
                        .id = CULng(row("ShiftId"))
                        .InTime = CDate(row("InTime"))
                        .OutTime = CDate(row("OutTime"))
                        .PlusDay = CInt(row("PlusDay"))
                        .IsProcessed = False


                        ' Only the hour and minute of the shift times are used, so any seconds are
                        ' dropped. For example, InTime 22:00, OutTime 06:00 and PlusDay 1 on day D
                        ' give a window from D 22:00 to D+1 06:00.
                        EmpCurrentDateInTime = LastProTS.Date
                        EmpCurrentDateInTime = EmpCurrentDateInTime.AddHours(structCurrentShift.InTime.Hour)
                        EmpCurrentDateInTime = EmpCurrentDateInTime.AddMinutes(structCurrentShift.InTime.Minute)
                        ' Only PlusDay = 1 moves the end into the next day. Any other value keeps
                        ' the end on the same day, even when OutTime is earlier than InTime.
                        If structCurrentShift.PlusDay = 1 Then
                            EmpcurrentDateOutTime = LastProTS.Date.AddDays(1)
                        Else
                            EmpcurrentDateOutTime = LastProTS.Date
                        End If
                        EmpcurrentDateOutTime = EmpcurrentDateOutTime.AddHours(structCurrentShift.OutTime.Hour)
                        EmpcurrentDateOutTime = EmpcurrentDateOutTime.AddMinutes(structCurrentShift.OutTime.Minute)
                    End With
                    ' Lets the window grow for the one account that WidenShiftWindow acts on. For
                    ' every other account the window is unchanged.
                    WidenShiftWindow(EmpCurrentDateInTime, EmpcurrentDateOutTime)
                    ' UpdateTimeRecord saves whatever lstInOutTimes holds, so the list starts
                    ' empty for each shift row. This stops pairs from the previous row being saved
                    ' again.
                    lstInOutTimes.Clear()
                    lstInOutTimes = New List(Of PE2RETimeRecord)
                    TimeSorter(EmpCurrentDateInTime, EmpcurrentDateOutTime, LastProTS)
                    ' The Boolean result is not read here. The status is always "Present" for this
                    ' mode.
                    UpdateTimeRecord("Present", LastProTS)
                Next
            ElseIf Mode = ShiftProcessMode.Leave Then
                ' Leave reloads the processed records, but with an empty list UpdateTimeRecord
                ' only reaches its register and validity checks.
                getProcessedRecords(LastProTS)
                ' A day with no punches only needs its record date set, so the record is cleared
                ' before RecDate is assigned.
                strucTimeRecord = Nothing
                strucTimeRecord.RecDate = LastProTS.Date
                lstInOutTimes.Clear()
                UpdateTimeRecord("OnLeave", LastProTS)
            ElseIf Mode = ShiftProcessMode.Holiday Then
                ' Holiday, work-off and absent modes do not reload processed records. Their status
                ' strings lead UpdateTimeRecord straight to the non-present branch.
                strucTimeRecord = Nothing
                strucTimeRecord.RecDate = LastProTS.Date
                lstInOutTimes.Clear()
                UpdateTimeRecord("OnHoliday", LastProTS)
            ElseIf Mode = ShiftProcessMode.WorkOff Then
                strucTimeRecord = Nothing
                strucTimeRecord.RecDate = LastProTS.Date
                lstInOutTimes.Clear()
                UpdateTimeRecord("OnWorkOff", LastProTS)
            ElseIf Mode = ShiftProcessMode.Absent Then
                strucTimeRecord = Nothing
                strucTimeRecord.RecDate = LastProTS.Date
                lstInOutTimes.Clear()
                UpdateTimeRecord("Absent", LastProTS)
            ElseIf Mode = ShiftProcessMode.PresentOnHoliday Then
                ' Same window building as the TimeStamp branch. Only the status written to the
                ' register differs.
                getProcessedRecords(LastProTS)
                For Each row As DataRow In rowAvailableShifts
                    Dim EmpCurrentDateInTime As DateTime
                    Dim EmpcurrentDateOutTime As DateTime
                    structCurrentShift = Nothing
                    With structCurrentShift
                        .id = CULng(row("ShiftId"))
                        .InTime = CDate(row("InTime"))
                        .OutTime = CDate(row("OutTime"))
                        .PlusDay = CInt(row("PlusDay"))
                        .IsProcessed = False


                        EmpCurrentDateInTime = LastProTS.Date
                        EmpCurrentDateInTime = EmpCurrentDateInTime.AddHours(structCurrentShift.InTime.Hour)
                        EmpCurrentDateInTime = EmpCurrentDateInTime.AddMinutes(structCurrentShift.InTime.Minute)
                        If structCurrentShift.PlusDay = 1 Then
                            EmpcurrentDateOutTime = LastProTS.Date.AddDays(1)
                        Else
                            EmpcurrentDateOutTime = LastProTS.Date
                        End If
                        EmpcurrentDateOutTime = EmpcurrentDateOutTime.AddHours(structCurrentShift.OutTime.Hour)
                        EmpcurrentDateOutTime = EmpcurrentDateOutTime.AddMinutes(structCurrentShift.OutTime.Minute)
                    End With
                    WidenShiftWindow(EmpCurrentDateInTime, EmpcurrentDateOutTime)
                    lstInOutTimes.Clear()
                    lstInOutTimes = New List(Of PE2RETimeRecord)
                    TimeSorter(EmpCurrentDateInTime, EmpcurrentDateOutTime, LastProTS)
                    UpdateTimeRecord("PresentOnHoliday", LastProTS)
                Next
            ElseIf Mode = ShiftProcessMode.PresentOnWorkOff Then
                ' Same window building as the TimeStamp branch, with the work-off status.
                getProcessedRecords(LastProTS)
                For Each row As DataRow In rowAvailableShifts
                    Dim EmpCurrentDateInTime As DateTime
                    Dim EmpcurrentDateOutTime As DateTime
                    structCurrentShift = Nothing
                    With structCurrentShift
                        .id = CULng(row("ShiftId"))
                        .InTime = CDate(row("InTime"))
                        .OutTime = CDate(row("OutTime"))
                        .PlusDay = CInt(row("PlusDay"))
                        .IsProcessed = False


                        EmpCurrentDateInTime = LastProTS.Date
                        EmpCurrentDateInTime = EmpCurrentDateInTime.AddHours(structCurrentShift.InTime.Hour)
                        EmpCurrentDateInTime = EmpCurrentDateInTime.AddMinutes(structCurrentShift.InTime.Minute)
                        If structCurrentShift.PlusDay = 1 Then
                            EmpcurrentDateOutTime = LastProTS.Date.AddDays(1)
                        Else
                            EmpcurrentDateOutTime = LastProTS.Date
                        End If
                        EmpcurrentDateOutTime = EmpcurrentDateOutTime.AddHours(structCurrentShift.OutTime.Hour)
                        EmpcurrentDateOutTime = EmpcurrentDateOutTime.AddMinutes(structCurrentShift.OutTime.Minute)
                    End With
                    WidenShiftWindow(EmpCurrentDateInTime, EmpcurrentDateOutTime)
                    lstInOutTimes.Clear()
                    lstInOutTimes = New List(Of PE2RETimeRecord)
                    TimeSorter(EmpCurrentDateInTime, EmpcurrentDateOutTime, LastProTS)
                    UpdateTimeRecord("PresentOnWorkOff", LastProTS)
                Next
            ElseIf Mode = ShiftProcessMode.Defaulter Then
            End If
        Catch ex As Exception
            ' The exception message is kept for the caller to inspect and is also sent to the
            ' error logger, tagged with the employee and account.
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : ReprocessDate :-" & "EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
        End Try
    End Sub

    ''' <summary>
    ''' For account 232 only, widens a shift window by InSlot minutes before its start and OutSlot
    ''' minutes after its end, as FindTimeStamps and ProcessShifts do; the last parameter row wins.
    ''' </summary>
    Private Sub WidenShiftWindow(ByRef InTime As DateTime, ByRef OutTime As DateTime)
        ' Any account id other than 232 leaves both times untouched.
        If vAccountId <> 232 Then Exit Sub
        Dim iInSlot As Integer = 0
        Dim iOutSlot As Integer = 0
        For Each dr As DataRow In objFenrotoDataHalper.GetSysParams().Rows
            iInSlot = Convert.ToInt32(dr("InSlot"))
            iOutSlot = Convert.ToInt32(dr("OutSlot"))
        Next
        ' If GetSysParams returns no rows, both slots stay 0 and the window is unchanged. For
        ' example, InSlot 15 and OutSlot 30 turn 09:00–18:00 into 08:45–18:30.
        InTime = InTime.AddMinutes(-iInSlot)
        OutTime = OutTime.AddMinutes(iOutSlot)
    End Sub

    ''' <summary>
    ''' Returns True once the register and time records are in step. It returns False on a handled
    ''' failure, and also through the Catch block, where the function's default value of False is
    ''' returned.
    ''' </summary>
    Private Function UpdateTimeRecord(vStatus As String, LastProTS As DateTime) As Boolean
        Dim vAttendanceRegId As Integer
        Dim vAttendanceRegTMId As Integer
        Dim vStatusUpdated As Boolean = False
        Dim vStatusId As Integer
        Dim VShiftId As Integer
        Dim vInTime As DateTime
        Dim vOutTime As DateTime
        Dim vDefaulter As Integer
        Dim vApproved As Integer
        Dim VTimeRecordId As Integer
        Dim vOIT As Integer
        Dim vBoolSaveTimeRecord As Boolean
        Try
            ClearErrors()
            ' When AuxLog is 1, only "Present" is written. Any other status leaves the function
            ' before any database call and returns the default False.
            If AuxLog = 1 Then
                If vStatus <> "Present" Then
                    Exit Function
                End If
            End If
            Dim vBranchId As Integer = GetBranchIdByEmpId(EmpID)
            ' For an Integer, comparing with Nothing means comparing with 0, so a branch id of 0
            ' counts as missing. If the error flag is already raised, the failure counts as
            ' reported. Otherwise an "Invalid Branch" message is logged.
            If vBranchId = Nothing Then
                If Me.vErrorFlag = True Then
                    Return False
                Else
                    objerr.GetErrorMessage("Variable Class : Function :UpdateTimeRecord  :-" & "EmployeeId='" & EmpID & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                    Return False
                End If
            End If
            vStatusId = GetAttendaceStatusID(vStatus)
            ' Turning LastProTS into "yyyy/MM/dd" text and back drops the time of day, so every
            ' register lookup is keyed on midnight of the date. A returned id of 0 means no
            ' register row exists yet.
            vAttendanceRegId = objFenrotoDataHalper.GetAttendanceRegId(EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")), vBranchId)
            If vAttendanceRegId = Nothing Then
                ' A 0 id together with the helper's ErrorFlag is a real failure. A 0 id without
                ' the flag means the row is created below.
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Me.vErrorFlag = True
                    Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : UpdateTimeRecord GetAttendanceRegId :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                    Return False
                Else
                    Dim vBoolAttendanceRegister As Boolean
                    ' AuxLog 1 writes through the auxiliary store method. Both store calls take
                    ' the same arguments.
                    If AuxLog = 1 Then
                        vBoolAttendanceRegister = objFenrotoDataHalper.StoreAttendanceRegisterForAux(EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")), vStatusId, vBranchId)
                    Else
                        vBoolAttendanceRegister = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")), vStatusId, vBranchId)
                    End If
                    If vBoolAttendanceRegister = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Me.vErrorFlag = True
                            Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :UpdateTimeRecord StoreAttendanceRegister :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If
                End If
            Else
                ' An existing register row has its status overwritten. A False result without the
                ' helper's ErrorFlag is not treated as a failure, and processing continues.
                vStatusUpdated = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")), vStatusId, vBranchId)
                If vStatusUpdated = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Me.vErrorFlag = True
                        Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function : UpdateTimeRecord UpdateAttendanceRegister1 :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                        Return False
                    End If
                End If
            End If
            ' Any status other than these four, including the two "PresentOn" statuses, takes the
            ' punch-reconciliation path. The four non-present statuses go to the Else branch.
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then
                ' The register entry id for this status is the parent id given to every time
                ' record saved or analysed below. If it cannot be found, nothing is reconciled.
                vAttendanceRegTMId = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")), vStatusId, vBranchId)
                If vAttendanceRegTMId = Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Me.vErrorFlag = True
                        Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function : UpdateTimeRecord GetAttendanceRegisterId1 :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
                ' Comparing with Nothing here means comparing with 0, so an empty list skips
                ' reconciliation and the function still returns True.
                If lstInOutTimes.Count > Nothing Then
                    For Each vTimeRecord As PE2RETimeRecord In lstInOutTimes
                        VShiftId = CInt(vTimeRecord.Shift_id)
                        vInTime = CDate(vTimeRecord.InTime)
                        vOutTime = CDate(vTimeRecord.OutTime)
                        vDefaulter = CInt(vTimeRecord.Defaulter)
                        vApproved = CInt(vTimeRecord.Approved)
                        ' An exact match needs the same shift, record date, in time and out time.
                        ' The values are formatted as text inside a DataTable.Select filter, so
                        ' the formats must match how tblProcessedRecords stores them.
                        Dim rows As DataRow() = tblProcessedRecords.Select("Shift_id='" & VShiftId & "' And Date='" & vTimeRecord.RecDate.ToString("yyyy-MM-dd") & "' And InTime='" & vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & vOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        If rows.Length = 0 Then
                            ' With no exact match, the code looks for a stored row that has the
                            ' same shift, date and in time but a different out time. For example,
                            ' a stored 09:00–17:00 pair and a new 09:00–18:30 pair match here.
                            Dim rowsSimilarIn As DataRow() = tblProcessedRecords.Select("Shift_id='" & VShiftId & "' And Date='" & vTimeRecord.RecDate.ToString("yyyy-MM-dd") & "' And InTime='" & vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                            ' A length of 0 means the pair is new, so it is inserted as a fresh
                            ' time record.
                            If rowsSimilarIn.Length = Nothing Then
                                vBoolSaveTimeRecord = objFenrotoDataHalper.SaveTimeRecord(EmpID, vAttendanceRegTMId, VShiftId, vTimeRecord.RecDate, vInTime, vOutTime, vDefaulter, vApproved, BranchId)
                                If vBoolSaveTimeRecord = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        Me.vErrorFlag = True
                                        Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("Variable Class : Function :UpdateTimeRecord SaveTimeRecord :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return False
                                End If
                                ' Account 249 also runs shift analysis for the day after a save.
                                ' Analysis only happens when GetEmployeeShiftPerDate returns True.
                                If vAccountId = 249 Then
                                    Dim vBoolChkEmp As Boolean = objFenrotoDataHalper.GetEmployeeShiftPerDate(EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")))
                                    If vBoolChkEmp = False Then
                                        If objFenrotoDataHalper.ErrorFlag Then
                                            ' The thrown exception is caught below, logged, and
                                            ' makes the function return False.
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If
                                    End If
                                    If vBoolChkEmp = True Then
                                        Dim objClsShiftAnalysis As clsShiftAnalysis
                                        ' The analysis is built for the day's date and the
                                        ' register entry id, in "Reprocess" mode, with the current
                                        ' AuxLog value.
                                        objClsShiftAnalysis = New clsShiftAnalysis(vAccountId, EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")), BranchId, vAttendanceRegTMId, "Reprocess", AuxLog)
                                        Dim vBoolShiftAnalysis As Boolean = objClsShiftAnalysis.ShiftAnalysisTM
                                        If vBoolShiftAnalysis = False Then
                                            If objClsShiftAnalysis.ErrorFlag = True Then
                                                Me.vErrorFlag = True
                                                Me.vErrorLog = objClsShiftAnalysis.ErrorLog
                                                objerr.GetErrorMessage("Variable Class : Function :UpdateTimeRecord ShiftAnalysisTM1  :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                                            End If
                                            Return False
                                        End If
                                    End If
                                End If
                            Else
                                ' Only exactly one same-in-time row is handled. With two or more,
                                ' the stored records are left as they are.
                                If rowsSimilarIn.Length = 1 Then
                                    For Each row As DataRow In rowsSimilarIn
                                        VTimeRecordId = CInt(row.Item("id"))
                                        vOIT = CInt(row.Item("ValidEntry"))
                                        ' A null Remark is treated as empty, so only rows with no
                                        ' remark can be updated.
                                        Dim vChangeStatRemark As String = IIf(IsDBNull(row("Remark")), "", row("Remark"))
                                        ' The stored row gets the new out time only when it is
                                        ' flagged OIT and has no remark. Rows carrying a remark
                                        ' are kept unchanged.
                                        If vOIT = ValidAttnStatus.OIT And vChangeStatRemark = "" Then
                                            vStatusUpdated = objFenrotoDataHalper.UpdateTM(VTimeRecordId, vInTime, vOutTime, vDefaulter, vApproved)
                                            If vStatusUpdated = False Then
                                                If objFenrotoDataHalper.ErrorFlag = True Then
                                                    Me.vErrorFlag = True
                                                    Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("Variable Class : Function :UpdateTimeRecord UpdateTM :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                                                    Return False
                                                End If
                                            End If
                                        End If
                                    Next row
                                    ' For account 249, shift analysis runs after the single-match
                                    ' case whether or not UpdateTM changed the row.
                                    If vAccountId = 249 Then
                                        Dim vBoolChkEmp As Boolean = objFenrotoDataHalper.GetEmployeeShiftPerDate(EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")))
                                        If vBoolChkEmp = False Then
                                            If objFenrotoDataHalper.ErrorFlag Then
                                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                            End If
                                        End If
                                        If vBoolChkEmp = True Then
                                            Dim objClsShiftAnalysis As clsShiftAnalysis
                                            objClsShiftAnalysis = New clsShiftAnalysis(vAccountId, EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")), BranchId, vAttendanceRegTMId, "Reprocess", AuxLog)
                                            Dim vBoolShiftAnalysis As Boolean = objClsShiftAnalysis.ShiftAnalysisTM
                                            If vBoolShiftAnalysis = False Then
                                                If objClsShiftAnalysis.ErrorFlag = True Then
                                                    Me.vErrorFlag = True
                                                    Me.vErrorLog = objClsShiftAnalysis.ErrorLog
                                                    objerr.GetErrorMessage("Variable Class : Function :UpdateTimeRecord ShiftAnalysisTM1  :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                                                End If
                                                Return False
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' The pair is already stored exactly, so nothing is saved. A row is
                            ' looked at again only when it is Valid, marked with the
                            ' DeleteTimeRecord change status, and has the remark "Delete".
                            For Each row As DataRow In rows
                                vOIT = CInt(row.Item("ValidEntry"))
                                Dim vChangeStatus As Integer = CInt(row.Item("ChangeStatusId"))
                                Dim vChangeStatRemark As String = IIf(IsDBNull(row("Remark")), "", row("Remark"))
                                If vOIT = ValidAttnStatus.Valid And vChangeStatus = ChangeAttnStatus.DeleteTimeRecord And vChangeStatRemark = "Delete" Then
                                    ' CheckAttTMValid returning False without the helper's
                                    ' ErrorFlag means the day has no valid time record left. In
                                    ' that case the register is switched to Absent.
                                    Dim vAttTMValid As Boolean = objFenrotoDataHalper.CheckAttTMValid(vAttendanceRegTMId, EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")))
                                    If vAttTMValid = False Then
                                        If objFenrotoDataHalper.ErrorFlag = True Then
                                            Me.vErrorFlag = True
                                            Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                                            objerr.GetErrorMessage("Variable Class : Function :UpdateTimeRecord CheckAttTMValid1 :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                                            Return False
                                        Else
                                            ' The status comes from AttnStatus.Absent rather than
                                            ' from vStatusId. This overrides whatever status was
                                            ' written at the start of the call.
                                            vStatusUpdated = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")), AttnStatus.Absent, vBranchId)
                                            If vStatusUpdated = False Then
                                                If objFenrotoDataHalper.ErrorFlag = True Then
                                                    Me.vErrorFlag = True
                                                    Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("Variable Class : Function : UpdateAttendanceRegister2 :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                                                    Return False
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next row
                        End If
                    Next
                End If
            Else
                ' For the four non-present statuses, the register id is still required. If it
                ' cannot be found, the function returns False.
                vAttendanceRegTMId = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")), vStatusId, vBranchId)
                If vAttendanceRegTMId = Nothing Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Me.vErrorFlag = True
                        Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function : GetAttendanceRegisterId2 :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
                ' A True result overrides the leave, holiday, work-off or absent status with
                ' Present. So a day that still has valid time records is kept as Present. A False
                ' result without an error keeps the status written earlier.
                Dim vAttTMFlag As Boolean = objFenrotoDataHalper.CheckAttTMValid(vAttendanceRegTMId, EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")))
                If vAttTMFlag = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Me.vErrorFlag = True
                        Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :UpdateTimeRecord CheckAttTMValid2 :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                        Return False
                    End If
                Else
                    ' Only a failure that raises the helper's ErrorFlag stops the function. A
                    ' plain False result falls through to the True result below.
                    vStatusUpdated = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CDate(LastProTS.ToString("yyyy/MM/dd")), AttnStatus.Present, vBranchId)
                    If vStatusUpdated = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Me.vErrorFlag = True
                            Me.vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function : UpdateAttendanceRegister3 :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
                            Return False
                        End If
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' Exceptions, including the ones thrown for account 249, end here. The function then
            ' returns the default False.
            Me.vErrorFlag = True
            Me.vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : UpdateTimeRecord :-" & "EmployeeId='" & EmpID & "' Error :" & Me.vErrorLog, Convert.ToString(vAccountId))
        End Try
    End Function

End Class
