' Saves one employee's processed attendance day for CurrentProcessDate. It first makes sure an
' attendance register row exists for the employee, date and branch with the right status, then
' reads back that row's ID. For working statuses it inserts or updates each in/out time record
' against tblProcessedRecords and runs shift analysis on the register ID. For the four non-working
' statuses it stores earned hours and may update the register. When the status ID is 1, it also
' works out the week containing the date and runs the day calculation up to the week's end. Errors
' go into vErrorFlag/vErrorLog, are logged through objerr, and the method returns False.
Imports System.Data.SqlClient
Imports System.Math
Imports TimeManager.Shifts
Imports TimeManager.LeaveRequest
Imports TimeManager.Employees
Imports TimeManager.JobRoleManagement
Imports TimeManager.ErrorLog
Partial Public Class cls24HoursSimpleProcess

#Region "Private Methods--------Save"
    ''' <summary>
    ''' Returns True only when every step it depends on succeeds; any exception, including those
    ''' thrown on purpose further down, is caught at the end, recorded in vErrorFlag/vErrorLog,
    ''' logged, and turned into False.
    ''' </summary>
    Private Function AddSaveTimeRecord(ByVal vStatus As String) As Boolean
        Try
            ClearErrors()
            ' With AuxLog set to 1, only the "Present" status is saved; Exit Function leaves the
            ' Boolean result at its default, so any other status returns False without touching
            ' the database or setting an error.
            If AuxLog = 1 Then
                If Not vStatus = "Present" Then
                    Exit Function
                End If
            End If
            Dim vBranchId As Integer
            vBranchId = GetBranchIdByEmpId(EmpID)
            ' A branch ID of 0 is treated as failure; if the lookup already raised the error flag,
            ' False is returned with no extra log entry, otherwise an invalid-branch message is
            ' logged and vErrorFlag is left as it was.
            If vBranchId = 0 Then
                If vErrorFlag = True Then
                    Return False
                End If
                objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                Return False
            End If
            ' The integer status ID is used both for the register row and for the week calculation
            ' at the end, which runs only when it equals 1.
            Dim AttendaceStatus As Integer = GetAttendaceStatusID(vStatus)
            ' 0 means either no register row yet for this employee, date (passed as a "yyyy/MM/dd"
            ' string) and branch, or a failed lookup; ErrorFlag on the helper tells the two apart.
            Dim AttReg As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vBranchId)
            Dim AttRegID As Integer
            If AttReg = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord GetAttRegIdByEIdDate :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    Return False
                End If
                Dim blnRecordAdded As Boolean = False
                ' AuxLog mode uses a separate store call; both calls receive the same employee,
                ' date, status ID and branch.
                If AuxLog = 1 Then
                    blnRecordAdded = objFenrotoDataHalper.StoreAttendanceRegisterForAux(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttendaceStatus, vBranchId)
                Else
                    blnRecordAdded = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttendaceStatus, vBranchId)
                End If
                ' A False result without the helper's error flag still stops the save, but leaves
                ' vErrorFlag untouched; the same pattern repeats for the other helper calls below.
                If blnRecordAdded = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord StoreAttendanceRegister :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
            Else
                ' An existing register row for the day gets its status and branch overwritten
                ' instead of a second row being added.
                Dim blnUpdated As Boolean = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttendaceStatus, vBranchId)
                If blnUpdated = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
            End If
            ' The register ID is read again after the insert or update because the insert path
            ' never obtained one; this ID ties the time records and the shift analysis to the
            ' register row.
            AttRegID = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttendaceStatus, vBranchId)
            If AttRegID = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
                Return False
            End If
            ' Any status other than these four is treated as a working day and goes through the
            ' time records; the four listed go to the earned-hours branch below.
            If Not vStatus = "OnWorkOff" And Not vStatus = "OnHoliday" And Not vStatus = "OnLeave" And Not vStatus = "Absent" Then
                ' When lstInOutTimes has entries, each in/out pair is handled; otherwise the
                ' single strucTimeRecord is used with the same matching rules.
                If lstInOutTimes.Count > 0 Then
                    For Each Intime As PE2RETimeRecord In lstInOutTimes
                        Dim vShiftId As Integer = Intime.Shift_id
                        Dim vRecDate As DateTime = Intime.RecDate
                        Dim vInTime As DateTime = Intime.InTime
                        Dim vOutTime As DateTime = Intime.OutTime
                        Dim Defaulter As Integer = Intime.Defaulter
                        Dim Approved As Integer = Intime.Approved

                        ' DataTable.Select looks for a row already holding this exact shift, date,
                        ' in time and out time, with dates formatted to match the stored text; a
                        ' match means the pair is already saved and nothing is done.
                        Dim dr() As DataRow = tblProcessedRecords.Select("Shift_id='" & vShiftId & "' And Date='" & vRecDate.ToString("yyyy-MM-dd") & "' And InTime='" & vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & vOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        If dr.Length = 0 Then
                            '---New In Time
                            Dim dr2() As DataRow = tblProcessedRecords.Select("Shift_id='" & vShiftId & "' And Date='" & vRecDate.ToString("yyyy-MM-dd") & "' And InTime='" & vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                            ' No row with the same shift, date and in time means a new pair, so it
                            ' is inserted; exactly one such row means only the out time changed,
                            ' and that row is considered for update.
                            If dr2.Length = 0 Then
                                '---New Time Record
                                Dim blnSaved As Boolean = objFenrotoDataHalper.SaveTimeRecord(EmpID, AttRegID, Intime.Shift_id, Intime.RecDate, Intime.InTime, Intime.OutTime, Intime.Defaulter, Intime.Approved, BranchId)
                                If blnSaved = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return False
                                End If
                            ElseIf dr2.Length = 1 Then
                                ' If more than one row shares the shift, date and in time, none of
                                ' these branches runs and the pair is skipped.
                                For Each drow As DataRow In dr2
                                    Dim id As Integer = drow.Item("id")
                                    Dim ValidEntry As Integer = drow.Item("ValidEntry")
                                    ' A null Remark becomes an empty string so the comparison
                                    ' below works; IIf evaluates both arguments, which is harmless
                                    ' here because reading the DBNull item does not fail.
                                    Dim Remark As String = IIf(IsDBNull(drow.Item("Remark")) = True, "", drow.Item("Remark"))

                                    ' Only rows that are still unvalidated (ValidEntry 0) and
                                    ' carry no remark are overwritten, so edited or validated
                                    ' entries keep their times.
                                    If ValidEntry = 0 And Remark = "" Then
                                        Dim blnUpdated As Boolean = objFenrotoDataHalper.UpdateTM(id, vInTime, vOutTime, Defaulter, Approved)
                                        ' An update that fails without the helper's error flag
                                        ' does not stop the loop; the next pair is still
                                        ' processed.
                                        If blnUpdated = False Then
                                            If objFenrotoDataHalper.ErrorFlag = True Then
                                                vErrorFlag = True
                                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                                objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord UpdateTM1 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                Return False
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next
                Else
                    ' Same lookup as for the list: an exact match on shift, date, in time and out
                    ' time means nothing to save.
                    Dim dr() As DataRow = tblProcessedRecords.Select("Shift_id='" & strucTimeRecord.Shift_id & "' And Date='" & strucTimeRecord.RecDate.ToString("yyyy-MM-dd") & "' And InTime='" & strucTimeRecord.InTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & strucTimeRecord.OutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                    If dr.Length = 0 Then
                        '---New In Time
                        Dim dr2() As DataRow = tblProcessedRecords.Select("Shift_id='" & strucTimeRecord.Shift_id & "' And Date='" & strucTimeRecord.RecDate.ToString("yyyy-MM-dd") & "' And InTime='" & strucTimeRecord.InTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        ' Insert when the in time is new, or update the single matching row when
                        ' only the out time differs, under the same ValidEntry and Remark rule.
                        If dr2.Length = 0 Then
                            '---New Time Record
                            Dim blnSaved As Boolean = objFenrotoDataHalper.SaveTimeRecord(EmpID, AttRegID, strucTimeRecord.Shift_id, strucTimeRecord.RecDate, strucTimeRecord.InTime, strucTimeRecord.OutTime, strucTimeRecord.Defaulter, strucTimeRecord.Approved, BranchId)
                            If blnSaved = False Then
                                If objFenrotoDataHalper.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord2  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                End If
                                Return False
                            End If
                        ElseIf dr2.Length = 1 Then
                            For Each drow As DataRow In dr2
                                Dim id As Integer = drow.Item("id")
                                Dim ValidEntry As Integer = drow.Item("ValidEntry")
                                Dim Remark As String = IIf(IsDBNull(drow.Item("Remark")) = True, "", drow.Item("Remark"))

                                If ValidEntry = 0 And Remark = "" Then
                                    Dim blnUpdated As Boolean = objFenrotoDataHalper.UpdateTM(id, strucTimeRecord.InTime, strucTimeRecord.OutTime, strucTimeRecord.Defaulter, strucTimeRecord.Approved)
                                    If blnUpdated = False Then
                                        If objFenrotoDataHalper.ErrorFlag = True Then
                                            vErrorFlag = True
                                            vErrorLog = objFenrotoDataHalper.ErrorLog
                                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord UpdateTM2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                            Return False
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If

                ' Shift analysis runs once after all pairs are stored, so it sees the complete set
                ' of time records for this register ID; AuxLog is passed through.
                Dim objShiftAnalysis As New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), BranchId, AttRegID, "", AuxLog)
                Dim blnCalculated As Boolean = objShiftAnalysis.ShiftAnalysisTM()
                If blnCalculated = False Then
                    If objShiftAnalysis.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objShiftAnalysis.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord ShiftAnalysisTM1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
            Else
                ' For "OnLeave", account 218 calls the leave-specific earned-hours store, and
                ' every other account calls the contracted earned-hours store used for the other
                ' non-working statuses.
                If vStatus = "OnLeave" Then
                    If vAccountId = 218 Then
                        Dim objLeave As New clsDeductTHourEHour(vAccountId)
                        Dim blnEarnHours = objLeave.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId)
                        If blnEarnHours = False Then
                            ' A flagged failure is thrown so the outer Catch records and logs it;
                            ' an unflagged failure just returns False.
                            If objLeave.ErrorFlag Then Throw New Exception(objLeave.ErrorLog)
                            Return False
                        End If
                    Else
                        Dim objLeave As New clsDeductTHourEHour(vAccountId)
                        Dim blnEarnHours = objLeave.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "")
                        If blnEarnHours = False Then
                            If objLeave.ErrorFlag Then Throw New Exception(objLeave.ErrorLog)
                            Return False
                        End If
                    End If
                Else
                    Dim objLeave As New clsDeductTHourEHour(vAccountId)
                    Dim blnEarnHours = objLeave.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "")
                    If blnEarnHours = False Then
                        If objLeave.ErrorFlag Then Throw New Exception(objLeave.ErrorLog)
                        Return False
                    End If
                End If
                ' The register ID is looked up again with the same keys as before, and a missing
                ' row stops the save.
                Dim vAttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttendaceStatus, vBranchId)
                If vAttRegId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
                ' When the check fails without an error, nothing further happens in this branch;
                ' when it passes, the register row is updated with the value 1 for this date and
                ' branch.
                Dim blnValid As Boolean = objFenrotoDataHalper.CheckAttTMValid(vAttRegId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
                If blnValid = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        ' A flagged failure returns here; an unflagged False from the check falls
                        ' through and the method can still return True.
                        Return False
                    End If
                Else
                    Dim blnUpdateattRegister As Boolean = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), 1, vBranchId)
                    If blnUpdateattRegister = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            Return False
                        End If
                    End If
                End If
            End If

            ' The weekly day calculation runs only for status ID 1, after the register and time
            ' records are saved.
            If AttendaceStatus = 1 Then
                Dim WeekStartDay As String = objFenrotoDataHalper.GetDayOfWeek()
                ' An empty week-start day name stops the weekly step: it is thrown when the helper
                ' flagged an error, otherwise the method returns False.
                If WeekStartDay = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    Else
                        Return False
                    End If

                End If
                ' These 1900-01-01 values are only initial placeholders; both branches below
                ' overwrite them.
                Dim WeekStartDate As DateTime = New Date(1900, 1, 1, 0, 0, 0)
                Dim WeekendDate As DateTime = New Date(1900, 1, 1, 0, 0, 0)
                ' "dddd" gives the full day name in the current culture, so the match only works
                ' if the week-start name uses the same naming.
                Dim dayName As String = CurrentProcessDate.ToString("dddd")
                ' Example: week start "Monday" with a Monday processing date gives that Monday as
                ' the start and the Sunday six days later as the end.
                If dayName = WeekStartDay Then
                    WeekStartDate = CurrentProcessDate.Date
                    WeekendDate = CurrentProcessDate.Date.AddDays(6)
                Else
                    Dim day As Integer = GetReDayIndex(WeekStartDay)

                    ' On any other day, the date returned here is used as the week start, and the
                    ' week end is always six days after it.
                    WeekStartDate = GetEndDateOfWeek(day, CurrentProcessDate.Date)
                    WeekendDate = WeekStartDate.AddDays(6)
                End If

                Dim objDeductTandEHours1 As New clsDeductTHourEHour(vAccountId)
                ' The calculation covers the processing date through the week end, both passed as
                ' "yyyy-MM-dd" strings, unlike the "yyyy/MM/dd" form used with the data helper.
                Dim bln1 As Boolean = objDeductTandEHours1.DayCalculation(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), WeekendDate.ToString("yyyy-MM-dd"))
                ' An unflagged False from the day calculation is ignored, so the method still
                ' returns True.
                If bln1 = False Then
                    If objDeductTandEHours1.ErrorFlag Then
                        Throw New Exception(objDeductTandEHours1.ErrorLog)
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            ' Every exception, including those thrown on purpose above, ends here: it sets the
            ' error fields, logs the message with the employee ID, and returns False.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : SaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

#End Region

End Class
