' Re-saves one employee's attendance for the current process date during reprocessing. It resolves
' the status id and branch, then creates or updates the attendance register row and re-reads its
' id. For working days it reconciles the in/out pairs in lstInOutTimes against
' tblProcessedRecords, reruns shift analysis, and recalculates leave across the week. For
' work-off, holiday, leave and absent days it instead validates the register and recomputes
' deducted, total and earned hours. Helper failures are usually copied into vErrorFlag and
' vErrorLog and logged through objerr before returning False, and exceptions end in the Catch with
' the same handling.
Partial Public Class cls24HoursSimpleProcess

    ''' <summary>
    ''' Returns False at the first step that reports failure. A False result from CheckAttTMValid or
    ''' ReCalculateLeaveDay without the helper's ErrorFlag set does not stop the run, and processing
    ''' continues to the later steps.
    ''' </summary>
    Private Function ReSaveTimeRecord(ByVal vStatus As String) As Boolean
        Dim strStatus As String
        Dim blnstatuscheck As Boolean = False
        Try
            ClearErrors()


            ' The same status id is used whether the register row is inserted or updated, and in
            ' every later register lookup.
            Dim StatusId As Integer = GetAttendaceStatusID(vStatus)

            Dim iBranchId As Integer = GetBranchIdByEmpId(EmpID)

            ' A branch id of 0 means the lookup failed. If that lookup already set vErrorFlag, the
            ' method returns without logging again; otherwise it logs an "Invalid Branch" message
            ' first.
            If iBranchId = 0 Then

                If vErrorFlag = True Then
                    Return False
                Else
                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", vAccountId)
                    Return False
                End If

            End If

            ' Register calls take the date as yyyy/MM/dd. A result of 0 means either that no row
            ' exists or that the lookup failed, and the helper's ErrorFlag tells these apart.
            Dim iAttRegId As Integer = objFenrotoDataHalper.GetAttRegIdByEIdDate(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))

            If iAttRegId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog

                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord GetAttRegIdByEIdDate :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                End If
                ' When no register row exists for the employee and date, a new one is inserted
                ' with the status and the looked-up branch.
                Dim blnStoreAttRegister As Boolean = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), StatusId, iBranchId)
                If blnStoreAttRegister = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog

                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord StoreAttendanceRegister :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If
            Else
                ' When a row exists, its branch and status are updated in place, so reprocessing
                ' never adds a second register row for the same day.
                blnstatuscheck = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), StatusId, iBranchId)
                If blnstatuscheck = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog

                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If
            End If
            ' The id is read back by employee, date, status and branch so that the time records
            ' and hours below attach to the row just written. The insert path has no id until this
            ' point.
            Dim iAttRegIdNew As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), StatusId, iBranchId)
            If iAttRegIdNew = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog

                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False
            End If

            ' Work-off, holiday, leave and absent days skip time records and shift analysis
            ' entirely; they take the Else branch below.
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then

                'Saving Default Records in Time Record Table 
                'EmployeeId, AttendanceRegisterId, Shift_id, RecDate, InTime, OutTime, Defaulter, Approved
                '*************************************************************************************'

                If lstInOutTimes.Count > 0 Then
                    ' Each in/out pair is matched against the records already processed, so the
                    ' same pair is either inserted once or only re-flagged.
                    For Each obj As PE2RETimeRecord In lstInOutTimes
                        Dim iShiftId As Integer = obj.Shift_id
                        Dim dtRecDate As Date = obj.RecDate
                        Dim dtInTime As Date = obj.InTime
                        Dim dtOutTime As Date = obj.OutTime

                        ' The filter matches on shift, date and both times, using the string
                        ' formats of the table's columns. For example, shift 3 from 08:00 to 16:00
                        ' on 2020-01-05 gives Shift_id='3' And Date='2020-01-05' And
                        ' InTime='2020-01-05 08:00:00' And OutTime='2020-01-05 16:00:00'.
                        Dim drRecords As DataRow() = tblProcessedRecords.Select("Shift_id='" & iShiftId & "' And Date='" & dtRecDate.ToString("yyyy-MM-dd") & "' And InTime='" & dtInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & dtOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")

                        ' An unmatched pair is saved as a new reprocess record under the re-read
                        ' register id. It uses the class-level BranchId, not the iBranchId looked
                        ' up above.
                        If drRecords.Length = 0 Then


                            Dim blnTMInsert As Boolean = objFenrotoDataHalper.SaveTimeRecordReprocess(EmpID, iAttRegIdNew, obj.Shift_id,
                                                                                       obj.RecDate, obj.InTime, obj.OutTime, obj.Defaulter, obj.Approved, 1, BranchId)
                            If blnTMInsert = False Then
                                If objFenrotoDataHalper.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog

                                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord SaveTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                End If
                                Return False
                            End If


                        Else
                            ' With duplicate matches, only the first row is touched: Flagdel
                            ' starts False, so the first iteration always enters and then exits
                            ' the loop. The remaining duplicate rows are left unchanged.
                            If drRecords.Length > 1 Then
                                '2019-07-29, TM Logs were duplicated
                                Dim Flagdel = False
                                For Each dr As DataRow In drRecords
                                    Dim xId As Integer = dr.Item("id")
                                    Dim xRdmk As String = dr.Item("Remark")
                                    If Flagdel = False Then
                                        ' A first row remarked Delete or Reprocess has its remark
                                        ' blanked along with the status update. Any other row gets
                                        ' the plain reprocess update.
                                        If xRdmk = "Delete" Or xRdmk = "Reprocess" Then
                                            Dim blnTMUpdate As Boolean = objFenrotoDataHalper.UpdateTMRecStatusRemark(xId, 0, 10, "")
                                            If blnTMUpdate = False Then
                                                If objFenrotoDataHalper.ErrorFlag = True Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog

                                                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord UpdateTMRecStatusRemark :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                                End If
                                                Return False
                                            End If
                                        Else
                                            Dim blnTMUpdate As Boolean = objFenrotoDataHalper.UpdateTimeRecordReprocess(xId, 0, 10)
                                            If blnTMUpdate = False Then
                                                If objFenrotoDataHalper.ErrorFlag = True Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog

                                                    objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord UpdateTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                                End If
                                                Return False
                                            End If
                                        End If
                                        Flagdel = True
                                        Exit For
                                    End If

                                Next
                            Else
                                ' A single match is re-flagged with the same arguments used for
                                ' duplicates, and no new record is inserted.
                                For Each dr As DataRow In drRecords
                                    Dim xId As Integer = dr.Item("id")
                                    Dim blnTMUpdate As Boolean = objFenrotoDataHalper.UpdateTimeRecordReprocess(xId, 0, 10)
                                    If blnTMUpdate = False Then
                                        If objFenrotoDataHalper.ErrorFlag = True Then
                                            vErrorFlag = True
                                            vErrorLog = objFenrotoDataHalper.ErrorLog

                                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord UpdateTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                        End If
                                        Return False
                                    End If
                                Next
                            End If
                        End If
                    Next

                    ' Shift analysis runs only when there was at least one in/out pair. Account
                    ' 232 passes the looked-up iBranchId, while every other account passes the
                    ' class-level BranchId; both run in "Reprocess" mode against the re-read
                    ' register id.
                    If vAccountId = 232 Then
                        Dim objSA As New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), iBranchId, iAttRegIdNew, "Reprocess", AuxLog)

                        Dim blnsasave As Boolean = objSA.ShiftAnalysisTM()

                        If blnsasave = False Then
                            If objSA.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objSA.ErrorLog

                                objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            End If
                            Return False
                        End If
                    Else
                        Dim objSA As New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), BranchId, iAttRegIdNew, "Reprocess", AuxLog)

                        Dim blnsasave As Boolean = objSA.ShiftAnalysisTM()

                        If blnsasave = False Then
                            If objSA.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objSA.ErrorLog

                                objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            End If
                            Return False
                        End If
                    End If

                End If


                '*************************************************************************************'


                'Re calculating weekly hours : Start
                strStatus = objFenrotoDataHalper.GetDayOfWeek()

                ' An empty day name counts as failure even when the helper's ErrorFlag is not set.
                ' In that case the method returns False without writing to objerr.
                If strStatus = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

                ' These 1900-01-01 values are placeholders that both branches below overwrite.
                Dim WeekStartDate As Date = New Date(1900, 1, 1, 0, 0, 0)
                Dim WeekEndDate As Date = New Date(1900, 1, 1, 0, 0, 0)

                Dim CurDayofWeek As String = CurrentProcessDate.ToString("dddd")

                ' The current date's day name is compared with the configured week-start day.
                ' Because ToString("dddd") uses the current culture, the names must be in the same
                ' language. If configured Monday meets Monday 2020-01-06, the week is 2020-01-06
                ' to 2020-01-12.
                If CurDayofWeek = strStatus Then
                    WeekStartDate = CurrentProcessDate.Date
                    WeekEndDate = CurrentProcessDate.Date.AddDays(6)
                Else
                    ' Otherwise the configured day is turned into an index, and the date returned
                    ' for it is used as the week start, with the end six days later.
                    Dim iDayIndex As Integer = GetReDayIndex(strStatus)
                    WeekStartDate = GetEndDateOfWeek(iDayIndex, CurrentProcessDate.Date)
                    WeekEndDate = WeekStartDate.AddDays(6)
                End If


                '*******************************************************************************'
                'Recalculate
                Dim blnReDed As Boolean = objDeduHour.ReCalculateLeaveDay(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), WeekEndDate.ToString("yyyy-MM-dd"))
                ' Leave is recalculated from the process date to the week end. A failure carrying
                ' an error is thrown so that the Catch logs it, and a False result without an
                ' error is ignored.
                If blnReDed = False Then
                    If objDeduHour.ErrorFlag = True Then
                        Throw New Exception(objDeduHour.ErrorLog)
                    End If
                End If
            Else

                ' This repeats the register lookup for the non-working statuses, which skipped the
                ' time-record block.
                Dim iAttRegId1 As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), StatusId, iBranchId)
                If iAttRegId1 = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog

                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If

                ' When the check returns True, the register row is updated with 1. When it returns
                ' False without an error, that update is skipped and hours processing still runs.
                Dim blnTMValid As Boolean = objFenrotoDataHalper.CheckAttTMValid(iAttRegId1, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))

                If blnTMValid = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog

                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        Return False
                    End If
                Else
                    '2018-05-30 no need to update time records for OnLeave
                    blnstatuscheck = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), 1, iBranchId)
                    ' An update failure returns False only when the helper set ErrorFlag;
                    ' otherwise execution continues.
                    If blnstatuscheck = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog

                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :ReSaveTimeRecord UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            Return False
                        End If
                    End If

                End If

                ' With AuxLog equal to 1, all hour recalculation for non-working days is skipped
                ' and the method returns True.
                If AuxLog <> 1 Then

                    ' The cutoff date of 2016-04-01 gates both the total-hours reprocess and the
                    ' leave earn-hours step. For earlier dates only DeductTotalHoursEarnHour runs.
                    Dim cs11 As New Date(2016, 4, 1)
                    ' The week bounds are derived exactly as in the working-day branch, here for
                    ' ReporcessAttDate.
                    strStatus = objFenrotoDataHalper.GetDayOfWeek()

                    If strStatus = String.Empty Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If

                    Dim WeekStartDate1 As Date = New Date(1900, 1, 1, 0, 0, 0)
                    Dim WeekEndDate1 As Date = New Date(1900, 1, 1, 0, 0, 0)

                    Dim CurDayofWeek As String = CurrentProcessDate.ToString("dddd")

                    If CurDayofWeek = strStatus Then
                        WeekStartDate1 = CurrentProcessDate.Date
                        WeekEndDate1 = CurrentProcessDate.Date.AddDays(6)
                    Else
                        Dim iDayIndex As Integer = GetReDayIndex(strStatus)
                        WeekStartDate1 = GetEndDateOfWeek(iDayIndex, CurrentProcessDate.Date)
                        WeekEndDate1 = WeekStartDate1.AddDays(6)
                    End If

                    Dim objDeduHourN As New clsDeductTHourEHour(vAccountId)

                    ' This runs whatever the process date is, using the register id re-read after
                    ' the insert or update.
                    Dim blnReDed As Boolean = objDeduHourN.DeductTotalHoursEarnHour(EmpID, iAttRegIdNew, CurrentProcessDate.ToString("yyyy-MM-dd"), "")
                    If blnReDed = False Then
                        If objDeduHourN.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objDeduHourN.ErrorLog

                            objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function :ReSaveTimeRecord DeductTotalHoursEarnHour 1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If


                    ' ReporcessAttDate receives the 1900-01-01 timestamp text and the week range
                    ' worked out above, along with the looked-up branch.
                    If CurrentProcessDate.Date >= cs11.Date Then
                        Dim objTotal As New clsShiftTotalHoursProcess(vAccountId)
                        Dim dtNull As New Date(1900, 1, 1, 0, 0, 0)
                        Dim blnReproc As Boolean = objTotal.ReporcessAttDate(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), "Reprocess", dtNull.ToString("yyyy-MM-dd HH:mm:ss"), WeekStartDate1.ToString("yyyy-MM-dd"), WeekEndDate1.ToString("yyyy-MM-dd"), iBranchId)

                        If blnReproc = False Then
                            If objTotal.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objTotal.ErrorLog

                                objerr.GetErrorMessage("cls24HoursSimpleProcess Class : Function :ReSaveTimeRecord ReporcessAttDate   :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            End If
                            Return False
                        End If
                    End If

                    If CurrentProcessDate.Date >= cs11.Date Then
                        ' Only OnLeave days store earned hours. Account 218 uses
                        ' StoreEarnHoursOnLeave, and every other account stores contracted earn
                        ' hours.
                        If vStatus = "OnLeave" Then
                            If vAccountId = 218 Then
                                Dim objHours As New clsDeductTHourEHour(vAccountId)
                                Dim blnStoreEarnhours As Boolean = objHours.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), iBranchId)
                                If blnStoreEarnhours = False Then
                                    ' An error is thrown so that the Catch logs it and sets the
                                    ' flags. A False result without an error still returns False,
                                    ' but without any log entry.
                                    If objHours.ErrorFlag Then Throw New Exception(objHours.ErrorLog)
                                    Return False
                                End If
                            Else

                                Dim objHours As New clsDeductTHourEHour(vAccountId)
                                Dim blnStoreEarnhours As Boolean = objHours.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), iBranchId, "")

                                If blnStoreEarnhours = False Then
                                    If objHours.ErrorFlag Then Throw New Exception(objHours.ErrorLog)
                                    Return False
                                End If

                            End If
                        End If
                    End If

                End If

            End If
            ' Reaching this line means no step returned early and nothing was thrown.
            Return True
        Catch ex As Exception
            ' Exceptions thrown on purpose above also land here, so their helper's ErrorLog text
            ' becomes vErrorLog and is logged once.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : ReSaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function


End Class
