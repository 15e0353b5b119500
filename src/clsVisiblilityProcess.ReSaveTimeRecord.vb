' Re-saves one employee's attendance for CurrentProcessDate during reprocessing. It first makes
' sure an attendance register row exists and carries the current status and branch. For working
' statuses it then reconciles the in/out pairs in lstInOutTimes against tblProcessedRecords,
' reruns shift analysis and recalculates leave for the week. For work-off, holiday, leave and
' absent it instead revalidates the register and recalculates deducted and earned hours. EmpID,
' CurrentProcessDate, lstInOutTimes, tblProcessedRecords, AuxLog and vAccountId are read as shared
' state, so the caller must set them first. Most failures copy the helper's ErrorFlag/ErrorLog
' into vErrorFlag/vErrorLog, log through objerr and return False.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports TimeManager.EmployeeProfile

Partial Public Class clsVisiblilityProcess

    ''' <summary>
    ''' Returns True only when every step it reaches succeeds. A False result does not always come
    ''' with vErrorFlag set: when a helper returns false or zero without raising its own ErrorFlag,
    ''' the method still returns False but records no error text.
    ''' </summary>
    Private Function ReSaveTimeRecord(ByVal vStatus As String) As Boolean


        Dim vISOK, vAttendaceRegisterUpdated As Boolean
        Dim vAttendanceStatusId As Integer
        Dim vAttendanceRegisterId As Integer
        vAttendaceRegisterUpdated = False
        Try
            ClearErrors()

            ' vStatus is turned into a status id once and reused for every register insert, update
            ' and lookup below.
            vAttendanceStatusId = GetAttendaceStatusID(vStatus)

            Dim vBranchId As Integer = GetBranchIdByEmpId(EmpID)
            ' A zero branch id means no branch was resolved. If vErrorFlag is already set, the
            ' lookup itself failed and the error has been recorded, so the method returns without
            ' logging again. Otherwise the employee has no usable branch, which is logged as
            ' Invalid Branch.
            If vBranchId = 0 Then
                If vErrorFlag Then

                    Return False
                Else
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord  :-EmployeeId='" & CStr(EmpID) & "' Error : Invalid Branch", vAccountId)
                    Return False
                End If
            End If


            ' Register lookups pass the date as a "yyyy/MM/dd" string. A zero id with no helper
            ' error means no register row exists for this employee and date, so one is created
            ' with the resolved status and branch.
            vAttendanceRegisterId = objFenrotoDataHalper.GetAttRegIdByEIdDate(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
            If vAttendanceRegisterId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord GetAttRegIdByEIdDate :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)
                    Return False
                Else
                    vISOK = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttendanceStatusId, vBranchId)
                    If vISOK = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord StoreAttendanceRegister :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If
                End If

            Else
                ' An existing register row has its branch and status overwritten so that the
                ' lookup by status and branch below can find it.
                vAttendaceRegisterUpdated = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttendanceStatusId, vBranchId)
                If vAttendaceRegisterUpdated = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)

                    End If
                    Return False
                End If
            End If

            ' The id is read again because on the insert path it is still zero from the first
            ' lookup. Because the lookup filters on status and branch, a row that did not take the
            ' new values also yields zero and fails the call.
            vAttendanceRegisterId = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttendanceStatusId, vBranchId)
            If vAttendanceRegisterId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)

                End If
                Return False
            End If
            ' The work-off, holiday, leave and absent statuses skip punch reconciliation and take
            ' the Else branch.
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then
                ' With no punch pairs, the save loop and shift analysis are skipped, but the
                ' weekly leave recalculation below still runs.
                If lstInOutTimes.Count > 0 Then
                    For Each objTR As PE2RETimeRecord In lstInOutTimes
                        Dim vShiftId As Integer = CInt(objTR.Shift_id)
                        Dim vDate As DateTime = objTR.RecDate
                        Dim vInTime As DateTime = objTR.InTime
                        Dim vOutTime As DateTime = objTR.OutTime

                        ' The filter needs exact string equality on shift, date and both times to
                        ' the second. For example, shift 3 on 2016-05-02 from 09:00 to 17:00 gives
                        ' Shift_id='3' And Date='2016-05-02' And InTime='2016-05-02 09:00:00' And
                        ' OutTime='2016-05-02 17:00:00'. A punch that differs by one second counts
                        ' as new.
                        Dim tblRows As DataRow() = Me.tblProcessedRecords.[Select](("Shift_id='" & CStr(vShiftId) & "' And Date='") + vDate.ToString("yyyy-MM-dd") & "' And InTime='" + vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" + vOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")

                        ' A pair with no matching processed record is inserted with the register
                        ' id from above. It is stored with the BranchId member rather than the
                        ' locally looked-up vBranchId.
                        If tblRows.Length = 0 Then
                            Dim isSaved As Boolean = objFenrotoDataHalper.SaveTimeRecordReprocess(EmpID, vAttendanceRegisterId, objTR.Shift_id, objTR.RecDate, objTR.InTime, objTR.OutTime, objTR.Defaulter,
                                                                            objTR.Approved, 1, BranchId)
                            If Not isSaved Then
                                If objFenrotoDataHalper.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord SaveTimeRecordReprocess :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)
                                End If
                                Return False
                            End If
                        Else
                            ' With duplicate matches, only the first row is touched, because Exit
                            ' For leaves the loop after one update. That row's remark decides the
                            ' call: Delete or Reprocess rows also have their remark cleared, while
                            ' any other row only gets its status values reset.
                            If tblRows.Length > 1 Then
                                Dim IsUpdated As Boolean = False

                                For Each row As DataRow In tblRows
                                    Dim Pk_ID As Integer = CInt(row("id"))
                                    ' CStr on a DBNull Remark throws, which sends control to the
                                    ' Catch and fails the whole call.
                                    Dim strRemark As String = CStr(row("Remark"))
                                    If IsUpdated = False Then
                                        If strRemark = "Delete" Or strRemark = "Reprocess" Then
                                            Dim isUpdatedStatus As Boolean = objFenrotoDataHalper.UpdateTMRecStatusRemark(Pk_ID, 0, 10, "")
                                            If Not isUpdatedStatus Then
                                                If objFenrotoDataHalper.ErrorFlag = True Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord UpdateTMRecStatusRemark :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)
                                                End If
                                                Return False
                                            End If
                                        Else
                                            Dim isRecordUpdated As Boolean = objFenrotoDataHalper.UpdateTimeRecordReprocess(Pk_ID, 0, 10)
                                            If Not isRecordUpdated Then
                                                If objFenrotoDataHalper.ErrorFlag = True Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord UpdateTimeRecordReprocess :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)
                                                End If
                                                Return False
                                            End If
                                        End If
                                        IsUpdated = True
                                        Exit For
                                    End If

                                Next
                            Else
                                ' With exactly one match, that row gets the same status reset
                                ' through UpdateTimeRecordReprocess as a plain duplicate.
                                For Each row As DataRow In tblRows
                                    Dim Pk_ID As Integer = CInt(row("id"))
                                    Dim isUpdated As Boolean = objFenrotoDataHalper.UpdateTimeRecordReprocess(Pk_ID, 0, 10)
                                    If Not isUpdated Then
                                        If objFenrotoDataHalper.ErrorFlag = True Then
                                            vErrorFlag = True
                                            vErrorLog = objFenrotoDataHalper.ErrorLog
                                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord UpdateTimeRecordReprocess :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)
                                        End If
                                        Return False
                                    End If
                                Next
                            End If


                        End If
                    Next

                    ' Shift analysis runs once, after every pair has been saved or reset, so it
                    ' sees the reconciled set for this register in Reprocess mode.
                    Dim objSHA As New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), BranchId, vAttendanceRegisterId, "Reprocess", AuxLog)
                    Dim isSAOK As Boolean = objSHA.ShiftAnalysisTM()
                    If Not isSAOK Then
                        If objSHA.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objSHA.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If
                End If
                ' An empty first-day name means the setting could not be read. The method returns
                ' False, setting vErrorFlag only if the helper raised its own flag, and without
                ' logging through objerr.
                Dim weekFirstDay As String = objFenrotoDataHalper.GetDayOfWeek()

                If weekFirstDay = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

                Dim vFromDate As New DateTime(1900, 1, 1, 0, 0, 0)
                Dim vToDate As New DateTime(1900, 1, 1, 0, 0, 0)
                ' The "dddd" format uses the current culture's day names, so the stored first-day
                ' name must be spelled the same way to match.
                Dim vCurrentDay As String = CurrentProcessDate.ToString("dddd")

                ' When the process date is itself the first day of the week, the week runs from
                ' that date to six days later: with Monday as first day, Monday the 2nd gives the
                ' 2nd to the 8th. Otherwise the start comes from GetEndDateOfWeek, and the end is
                ' always six days after the start.
                If vCurrentDay = weekFirstDay Then
                    vFromDate = CurrentProcessDate.Date
                    vToDate = CurrentProcessDate.Date.AddDays(6)
                Else
                    Dim vDayIndex As Integer = GetReDayIndex(weekFirstDay)
                    vFromDate = GetEndDateOfWeek(vDayIndex, CurrentProcessDate.Date)
                    vToDate = vFromDate.AddDays(6)
                End If
                Dim isOK As Boolean
                ' Leave is recalculated from the process date up to the end of its week. A failure
                ' that raises ErrorFlag is thrown so the Catch logs it. A failure without the flag
                ' is ignored and the method goes on to return True.
                isOK = objDeduHour.ReCalculateLeaveDay(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vToDate.ToString("yyyy-MM-dd"))
                If Not isOK Then
                    If objDeduHour.ErrorFlag = True Then
                        Throw New Exception(objDeduHour.ErrorLog)
                    End If
                End If


            Else

                ' This lookup uses the same arguments as the earlier one, so it finds the same
                ' register row when that lookup succeeded.
                Dim vAttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttendanceStatusId, vBranchId)
                If vAttRegId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord GetAttendanceRegisterId2 :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)

                    End If
                    Return False
                End If

                Dim IsTMValid As Boolean = objFenrotoDataHalper.CheckAttTMValid(vAttRegId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
                ' An invalid check with a helper error fails the call. An invalid check without an
                ' error skips the register update and continues to the hour recalculation.
                If Not IsTMValid Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord CheckAttTMValid2 :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)
                        Return False
                    End If
                Else

                    ' The register is updated with status value 1 on this path. A false result
                    ' without a helper error is not treated as a failure.
                    vAttendaceRegisterUpdated = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), 1, vBranchId)
                    If vAttendaceRegisterUpdated = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :ReSaveTimeRecord UpdateAttendanceRegister3 :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)
                            Return False
                        End If

                    End If
                End If
                ' When AuxLog is 1, no hours are deducted or reconfigured, and the method returns
                ' True once the register step has passed.
                If AuxLog <> 1 Then

                    ' Reconfiguration and storing leave earned hours run only for process dates on
                    ' or after this fixed enable date. The total-hours deduction below always
                    ' runs.
                    Dim vEnableDate As New DateTime(2016, 4, 1)

                    Dim weekFirstDay2 As String = objFenrotoDataHalper.GetDayOfWeek()

                    If weekFirstDay2 = String.Empty Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If


                    ' The week bounds are computed the same way as on the punch path and are
                    ' passed to ReporcessAttDate below.
                    Dim vFromDate As New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim vToDate As New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim vCurrentDay As String = CurrentProcessDate.ToString("dddd")

                    If vCurrentDay = weekFirstDay2 Then
                        vFromDate = CurrentProcessDate.Date
                        vToDate = CurrentProcessDate.Date.AddDays(6)
                    Else
                        Dim vDayIndex As Integer = GetReDayIndex(weekFirstDay2)
                        vFromDate = GetEndDateOfWeek(vDayIndex, CurrentProcessDate.Date)
                        vToDate = vFromDate.AddDays(6)
                    End If

                    Dim objTDDH As New clsDeductTHourEHour(vAccountId)
                    ' Deduction uses vAttendanceRegisterId, the id found after the register insert
                    ' or update, not vAttRegId.
                    Dim isDeducted As Boolean = objTDDH.DeductTotalHoursEarnHour(EmpID, vAttendanceRegisterId, CurrentProcessDate.ToString("yyyy-MM-dd"), "")
                    If Not isDeducted Then
                        If objTDDH.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objTDDH.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess Class : Function :ReSaveTimeRecord DeductTotalHoursEarnHour 1  :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)


                        End If
                        Return False
                    Else
                        If CurrentProcessDate.Date >= vEnableDate.Date Then
                            Dim objReconfig As New clsShiftTotalHoursProcess(vAccountId)
                            ' The midnight 1900-01-01 start time is passed as a formatted string
                            ' in place of a real start time.
                            Dim StartTime As New DateTime(1900, 1, 1, 0, 0, 0)
                            Dim isReconfigured As Boolean = objReconfig.ReporcessAttDate(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), "Reprocess", StartTime.ToString("yyyy-MM-dd HH:mm:ss"), vFromDate.ToString("yyyy-MM-dd"), vToDate.ToString("yyyy-MM-dd"), vBranchId)
                            If Not isReconfigured Then
                                If objReconfig.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objReconfig.ErrorLog
                                    objerr.GetErrorMessage("clsVisiblilityProcess Class : Function :ReSaveTimeRecord ReporcessAttDate   :-EmployeeId='" & CStr(EmpID) & "' Error :" & vErrorLog, vAccountId)
                                End If
                                Return False
                            End If

                        End If
                        If CurrentProcessDate.Date >= vEnableDate.Date Then
                            ' Only OnLeave stores earned hours. Work-off, holiday and absent
                            ' finish after reconfiguration.
                            If vStatus = "OnLeave" Then

                                ' Account 218 stores leave earned hours one way and every other
                                ' account uses contracted earned hours.
                                If vAccountId = 218 Then

                                    Dim objDeduHour As New clsDeductTHourEHour(vAccountId)
                                    If Not objDeduHour.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId) Then

                                        ' A flagged failure is thrown so the Catch logs it with
                                        ' the standard message. An unflagged one returns False
                                        ' without an error.
                                        If objDeduHour.ErrorFlag Then Throw New Exception(objDeduHour.ErrorLog)
                                        Return False
                                    End If

                                Else

                                    Dim objDeduHour As New clsDeductTHourEHour(vAccountId)
                                    If Not objDeduHour.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "") Then

                                        If objDeduHour.ErrorFlag Then Throw New Exception(objDeduHour.ErrorLog)
                                        Return False
                                    End If

                                End If
                            End If
                        End If

                    End If

                End If


            End If
            ' This point is also reached after the helper failures that the steps above let pass
            ' without an error flag.
            Return True
        Catch ex As Exception

            ' Every exception ends here, including those thrown on purpose above. It is turned
            ' into vErrorFlag, vErrorLog, an objerr log entry and a False result, so callers never
            ' see it raised.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : ReSaveTimeRecord :-EmployeeId='" & CStr(EmpID) & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

End Class
