' Rewrites one employee's attendance for CurrentProcessDate during reprocessing, in two
' near-identical routines that differ in how they treat the register and existing time records.
' Both resolve the status id and the employee's branch, write them into the attendance register
' for the date, then read back the register id using status and branch as filters. For worked
' statuses they reconcile lstInOutTimes against tblProcessedRecords, run shift analysis and
' recalculate leave to the end of the configured week. For OnWorkOff, OnHoliday, OnLeave and
' Absent they instead rebuild earned hours and reprocess the week. Outcomes flow through a Boolean
' return and the shared vErrorFlag and vErrorLog fields, with helper failures logged through
' objerr.
Imports System.Math
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization.CultureInfo
Imports System.DateTime
Imports TimeManager.TimeRecords
Imports TimeManager.LeaveManager
Imports TimeManager.Reports
Imports System.Net.Mail
Imports TimeManager.ShiftManager
Imports Microsoft.VisualBasic
Imports TimeManager.Notification
Imports TimeManager.[Global].clsGlobal
Partial Public Class clsVariablePattern

#Region "Fields"

#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Reprocessing save for CurrentProcessDate: inserts or updates the attendance register, then
    ''' either reconciles clock pairs or rebuilds earned hours depending on vStatus. Returns True on
    ''' success and False on any helper failure, with vErrorFlag and vErrorLog set only when that
    ''' helper reported its own error. It reads the shared EmpID, CurrentProcessDate, lstInOutTimes,
    ''' tblProcessedRecords, BranchId, AuxLog and DOJDate, so these must be loaded before it is
    ''' called.
    ''' </summary>
    Private Function ReSaveTimeRecord(vStatus As String) As Boolean
        Dim result As Boolean = False
        Try
            ClearErrors()
            ' GetAttendaceStatusID maps vStatus to the id written into the register; the same id
            ' is used again below to look that row up.
            Dim vAttendanceStatus As Integer = GetAttendaceStatusID(vStatus)
            Dim vBranchId As Integer = GetBranchIdByEmpId(EmpID)
            ' A zero branch stops the run. If the lookup already raised vErrorFlag, that error is
            ' left as it is; otherwise only an Invalid Branch message is logged and vErrorFlag
            ' stays unset, so the caller gets False with no error recorded.
            If vBranchId = 0 Then
                If vErrorFlag = True Then
                    Return False
                Else
                    objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                    Return False
                End If
            End If
            ' A zero id means no register row exists for the date yet, unless the helper's
            ' ErrorFlag shows that the lookup itself failed. Register calls pass the date as
            ' yyyy/MM/dd, while the record matching below uses yyyy-MM-dd.
            Dim vAttRegId As Integer = objFenrotoDataHalper.GetAttRegIdByEIdDate(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
            If vAttRegId = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord GetAttRegIdByEIdDate :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    Return False
                Else
                    'Save Attendance Register  
                    Dim FlagAttReg As Boolean = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttendanceStatus, vBranchId)
                    ' A missing row is inserted with the resolved status and branch. A False
                    ' result without a helper error still aborts, but nothing is logged.
                    If FlagAttReg = False Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord StoreAttendanceRegister :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If
                End If
            Else
                ' An existing row is updated in place, so its status and branch match vStatus and
                ' the employee's current branch before the id is fetched again.
                result = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttendanceStatus, vBranchId)
                If result = False Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
            End If
            ' The id is fetched after the write, with status and branch as filters. This id, not
            ' vAttRegId, is the key that every later save, analysis and earned-hours call uses.
            Dim vAttRegId1 As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttendanceStatus, vBranchId)
            If vAttRegId1 = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    Return False
                Else
                    ' No register row matched and no helper error was reported: False is returned
                    ' without setting vErrorFlag.
                    Return False
                End If
            End If
            ' Any status other than these four is treated as a worked day with clock records.
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then

                ' With no clock pairs, the save and shift-analysis steps are skipped, but the
                ' leave recalculation below still runs.
                If lstInOutTimes.Count > 0 Then
                    For Each r In lstInOutTimes
                        Dim vShiftId As Integer = r.Shift_id
                        Dim vRecdate As Date = r.RecDate
                        Dim vIntime As DateTime = r.InTime
                        Dim vOutTime As DateTime = r.OutTime
                        'Store In/Ot Time Records
                        Dim drRecord As DataRow() = tblProcessedRecords.Select("Shift_id='" & vShiftId & "' And Date='" & vRecdate.ToString("yyyy-MM-dd") & "' And InTime='" & vIntime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & vOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        ' tblProcessedRecords holds the records already saved for this day. Each
                        ' pair is matched on shift, date, in time and out time, with times
                        ' formatted to the second. No match means the pair is new, so it is
                        ' inserted with 1 as the reprocess code.
                        If drRecord.Length = 0 Then
                            ' Uses the class field BranchId, not the vBranchId looked up at the
                            ' start of this method.
                            Dim vResultSaveProcessTimes As Boolean = objFenrotoDataHalper.SaveTimeRecordReprocess(EmpID, vAttRegId1, r.Shift_id, r.RecDate, r.InTime, r.OutTime, r.Defaulter, r.Approved, 1, BranchId)
                            If vResultSaveProcessTimes = False Then
                                If objFenrotoDataHalper.ErrorFlag Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                    objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord SaveTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                End If
                                Return False
                            End If
                        Else
                            ' When the same pair matched several rows, only the first row in the
                            ' Select result is updated. vIsDeleted is set and Exit For leaves
                            ' after one pass, so the other duplicates are left untouched. For
                            ' example, three matching rows produce a single update call.
                            If drRecord.Length > 1 Then
                                Dim vIsDeleted As Boolean = False
                                For Each dr1 As DataRow In drRecord

                                    Dim vId As Integer = dr1("id")
                                    ' A DBNull remark is read as an empty string.
                                    Dim vRemark As String = Convert.ToString(dr1("Remark"))
                                    If vIsDeleted = False Then
                                        ' A first row remarked Delete or Reprocess is updated
                                        ' through UpdateTMRecStatusRemark, which also passes an
                                        ' empty remark. Any other remark goes through
                                        ' UpdateTimeRecordReprocess. Both calls pass 0 and 10.
                                        If vRemark = "Delete" Or vRemark = "Reprocess" Then
                                            'update status  
                                            Dim result1 As Boolean = objFenrotoDataHalper.UpdateTMRecStatusRemark(vId, 0, 10, "")
                                            If result1 = False Then
                                                If objFenrotoDataHalper.ErrorFlag Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord UpdateTMRecStatusRemark :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                End If
                                                Return False
                                            End If
                                        Else
                                            Dim result1 As Boolean = objFenrotoDataHalper.UpdateTimeRecordReprocess(vId, 0, 10)
                                            If result1 = False Then
                                                If objFenrotoDataHalper.ErrorFlag Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord UpdateTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                End If
                                                Return False
                                            End If
                                        End If

                                        vIsDeleted = True
                                        Exit For
                                    End If
                                Next
                            Else
                                ' When exactly one row matches, it is updated through
                                ' UpdateTimeRecordReprocess with 0 and 10, the same call as the
                                ' multi-row case without a Delete or Reprocess remark.
                                For Each dr1 As DataRow In drRecord
                                    Dim vId As Integer = dr1("id")
                                    Dim result1 As Boolean = objFenrotoDataHalper.UpdateTimeRecordReprocess(vId, 0, 10)
                                    If result1 = False Then
                                        If objFenrotoDataHalper.ErrorFlag Then
                                            vErrorFlag = True
                                            vErrorLog = objFenrotoDataHalper.ErrorLog
                                            objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord UpdateTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                        End If
                                        Return False
                                    End If
                                Next
                            End If


                        End If
                    Next

                    'Shift Analysis
                    Dim objShiftAnalysis As New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), BranchId, vAttRegId1, "Reprocess", AuxLog)
                    ' Shift analysis runs once, after all pairs are written, in Reprocess mode
                    ' against vAttRegId1 and the class BranchId, so it sees the reconciled
                    ' records. Any save failure above returns before this point.
                    Dim vResultSA As Boolean = objShiftAnalysis.ShiftAnalysisTM()
                    If vResultSA = False Then
                        If objShiftAnalysis.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objShiftAnalysis.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If

                End If

                ' GetDayOfWeek supplies the day name the week is taken to start on. An empty value
                ' ends the run, and this failure is not passed to objerr.
                Dim vwd As String = objFenrotoDataHalper.GetDayOfWeek()
                If vwd = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

                Dim vStartDate As New DateTime(1900, 1, 1, 0, 0, 0)
                Dim vEndDate As New DateTime(1900, 1, 1, 0, 0, 0)
                Dim vdayIndex As String = CurrentProcessDate.ToString("dddd")
                ' The week is found by comparing the full day name from ToString("dddd"), which
                ' follows the current culture, with vwd. When they match, the week runs from the
                ' process date to six days later. Otherwise GetEndDateOfWeek, given the index from
                ' GetReDayIndex, yields the start, and the end is again six days on.
                If vdayIndex = vwd Then
                    vStartDate = CurrentProcessDate.Date
                    vEndDate = CurrentProcessDate.Date.AddDays(6)
                Else

                    Dim dayIndex As Integer = GetReDayIndex(vwd)
                    vStartDate = GetEndDateOfWeek(dayIndex, CurrentProcessDate.Date)
                    vEndDate = vStartDate.AddDays(6)

                End If

                'Calculate leaved based on Processed shift
                Dim vResultCP As Boolean = objDed.ReCalculateLeaveDay(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vEndDate.ToString("yyyy-MM-dd"))
                ' ReCalculateLeaveDay covers the process date through the week end. A False result
                ' with objDed.ErrorFlag set is thrown into the Catch; a False result without it is
                ' ignored, and the method still returns True.
                If vResultCP = False Then
                    If objDed.ErrorFlag = True Then
                        Throw New Exception(objDed.ErrorLog)
                    End If
                End If

            Else

                ' The non-worked statuses are rebuilt only when AuxLog is not 1. With AuxLog 1,
                ' nothing beyond the register write happens and True is returned.
                If AuxLog <> 1 Then
                    ' vdate1 is a cutoff. Reprocessing and the OnLeave earned-hours step below
                    ' apply only to process dates on or after it, while the earned-hours deduction
                    ' runs for any date.
                    Dim vdate1 As New Date(2016, 4, 1)

                    Dim vwd As String = objFenrotoDataHalper.GetDayOfWeek()
                    If vwd = String.Empty Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If

                    Dim vStartDate As New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim vEndDate As New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim vdayIndex As String = CurrentProcessDate.ToString("dddd")
                    ' Week bounds are derived exactly as in the worked-day branch; here both
                    ' bounds feed ReporcessAttDate.
                    If vdayIndex = vwd Then
                        vStartDate = CurrentProcessDate.Date
                        vEndDate = CurrentProcessDate.Date.AddDays(6)
                    Else

                        Dim dayIndex As Integer = GetReDayIndex(vwd)
                        vStartDate = GetEndDateOfWeek(dayIndex, CurrentProcessDate.Date)
                        vEndDate = vStartDate.AddDays(6)

                    End If

                    'Reinsert Earn Hours at OnWorkOff/OnHoliday/OnLeave
                    Dim oDeductTHourEHour As New clsDeductTHourEHour(vAccountId)
                    ' The earned-hours deduction for this register id runs before reprocessing,
                    ' with an empty final argument. If it fails, the run stops before any
                    ' reprocessing.
                    Dim vResultEH As Boolean = oDeductTHourEHour.DeductTotalHoursEarnHour(EmpID, vAttRegId1, CurrentProcessDate.ToString("yyyy-MM-dd"), "")
                    If vResultEH = False Then
                        If oDeductTHourEHour.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = oDeductTHourEHour.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord DeductTotalHoursEarnHour 1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If

                    'Reporcess 
                    If CurrentProcessDate.Date >= vdate1.Date Then
                        Dim objreproc As New clsShiftTotalHoursProcess(vAccountId)
                        Dim vSDate As New DateTime(1900, 1, 1, 0, 0, 0)
                        ' ReporcessAttDate receives the process date, a start-time string
                        ' formatted from vSDate, the week bounds and the class BranchId.
                        Dim vResult As Boolean = objreproc.ReporcessAttDate(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), "Reprocess", vSDate.ToString("yyyy-MM-dd HH:mm:ss"), vStartDate.ToString("yyyy-MM-dd"), vEndDate.ToString("yyyy-MM-dd"), BranchId)
                        If vResult = False Then
                            If objreproc.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objreproc.ErrorLog
                                objerr.GetErrorMessage("Variable Class : Function :ReSaveTimeRecord ReporcessAttDate   :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            End If
                            Return False
                        End If
                    End If

                    If CurrentProcessDate.Date >= vdate1.Date Then
                        ' Only OnLeave continues past this point. OnWorkOff, OnHoliday and Absent
                        ' are finished once reprocessing is done.
                        If vStatus = "OnLeave" Then
                            ' Account 218 stores earned hours on leave directly. Every other
                            ' account stores contracted earned hours only when Check47Week
                            ' holds for the join date. A helper error is thrown into the Catch.
                            If vAccountId = 218 Then
                                Dim objDEH As New clsDeductTHourEHour(vAccountId)
                                Dim vResult As Boolean = objDEH.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId)
                                ' A failure that carries an error reaches the Catch through the
                                ' throw. Without one, False is returned and vErrorFlag stays
                                ' unset.
                                If vResult = False Then
                                    If objDEH.ErrorFlag Then Throw New Exception(objDEH.ErrorLog)
                                    Return False
                                End If
                            Else
                                ' When Check47Week is False, the helper's ErrorFlag decides the
                                ' outcome. If it is set, the error is thrown into the Catch; if it
                                ' is unset, nothing is stored and the method returns True.
                                If objFenrotoDataHalper.Check47Week(DOJDate.ToString("yyyy-MM-dd"), EmpID) Then
                                    Dim objT47E35 As New clsDeductTHourEHour(vAccountId)
                                    Dim vResult As Boolean = objT47E35.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "")
                                    If vResult = False Then
                                        If objT47E35.ErrorFlag Then Throw New Exception(objT47E35.ErrorLog)
                                        Return False
                                    End If
                                Else
                                    If objFenrotoDataHalper.ErrorFlag Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                End If

                            End If

                        End If
                    End If


                End If
            End If

            ' Reached when every step above either succeeded or was skipped by its guard.
            Return True
        Catch ex As Exception
            ' Every exception ends here, including those raised deliberately from helper ErrorLog
            ' values above. The message goes to vErrorLog and objerr, and False is returned.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : ReSaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Leave-side twin of ReSaveTimeRecord, with four differences. It only updates the attendance
    ''' register and never inserts a row. New pairs are saved with reprocess code 2. Every matching
    ''' processed row is updated with 11, rather than only the first. ReporcessAttDate receives
    ''' vBranchId instead of the class BranchId.
    ''' </summary>
    Private Function LeaveSaveTimeRecord(vStatus As String) As Boolean
        Dim result As Boolean = False
        Try
            ClearErrors()
            Dim vAttendanceStatus As Integer = GetAttendaceStatusID(vStatus)
            Dim vBranchId As Integer = GetBranchIdByEmpId(EmpID)
            If vBranchId = 0 Then
                If vErrorFlag = True Then
                    Return False
                Else
                    objerr.GetErrorMessage("Variable Class : Function :LeaveSaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                    Return False
                End If
            End If

            ' No register row is created here. The id lookup below must still find a row for the
            ' date, status and branch, or the method returns False.
            result = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttendanceStatus, vBranchId)
            If result = False Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function :LeaveSaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
                Return False
            End If

            ' The lookup uses the same status and branch that were just written, so it depends on
            ' that update having taken effect.
            Dim vAttRegId1 As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttendanceStatus, vBranchId)
            If vAttRegId1 = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function :LeaveSaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    Return False
                Else
                    Return False
                End If
            End If
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then


                If lstInOutTimes.Count > 0 Then
                    For Each r In lstInOutTimes
                        Dim vShiftId As Integer = r.Shift_id
                        Dim vRecdate As Date = r.RecDate
                        Dim vIntime As DateTime = r.InTime
                        Dim vOutTime As DateTime = r.OutTime
                        Dim drRecord As DataRow() = tblProcessedRecords.Select("Shift_id='" & vShiftId & "' And Date='" & vRecdate.ToString("yyyy-MM-dd") & "' And InTime='" & vIntime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & vOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        If drRecord.Length = 0 Then
                            ' New pairs are tagged with reprocess code 2, where ReSaveTimeRecord
                            ' uses 1.
                            Dim vResultSaveProcessTimes As Boolean = objFenrotoDataHalper.SaveTimeRecordReprocess(EmpID, vAttRegId1, r.Shift_id, r.RecDate, r.InTime, r.OutTime, r.Defaulter, r.Approved, 2, BranchId)
                            If vResultSaveProcessTimes = False Then
                                If objFenrotoDataHalper.ErrorFlag Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                    objerr.GetErrorMessage("Variable Class : Function :LeaveSaveTimeRecord SaveTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                End If
                                Return False
                            End If
                        Else
                            ' Every matching row is updated with 0 and 11, whatever the count or
                            ' Remark. For example, two duplicate rows produce two update calls.
                            For Each dr1 As DataRow In drRecord
                                Dim vId As Integer = dr1("id")
                                Dim result1 As Boolean = objFenrotoDataHalper.UpdateTimeRecordReprocess(vId, 0, 11)
                                If result1 = False Then
                                    If objFenrotoDataHalper.ErrorFlag Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("Variable Class : Function :LeaveSaveTimeRecord UpdateTimeRecordReprocess :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return False
                                End If

                            Next
                        End If
                    Next

                    'Shift Analysis
                    Dim objShiftAnalysis As New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), BranchId, vAttRegId1, "Reprocess", AuxLog)
                    ' Runs once, after every pair is written, so the analysis sees the reconciled
                    ' records for vAttRegId1.
                    Dim vResultSA As Boolean = objShiftAnalysis.ShiftAnalysisTM()
                    If vResultSA = False Then
                        If objShiftAnalysis.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objShiftAnalysis.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :LeaveSaveTimeRecord ShiftAnalysisTM  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If

                End If

                Dim vwd As String = objFenrotoDataHalper.GetDayOfWeek()
                If vwd = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                    Return False
                End If

                Dim vStartDate As New DateTime(1900, 1, 1, 0, 0, 0)
                Dim vEndDate As New DateTime(1900, 1, 1, 0, 0, 0)
                Dim vdayIndex As String = CurrentProcessDate.ToString("dddd")
                ' Same week derivation as in ReSaveTimeRecord; vEndDate bounds the leave
                ' recalculation below.
                If vdayIndex = vwd Then
                    vStartDate = CurrentProcessDate.Date
                    vEndDate = CurrentProcessDate.Date.AddDays(6)
                Else

                    Dim dayIndex As Integer = GetReDayIndex(vwd)
                    vStartDate = GetEndDateOfWeek(dayIndex, CurrentProcessDate.Date)
                    vEndDate = vStartDate.AddDays(6)

                End If

                'Calculate leaved based on Processed shift
                Dim vResultCP As Boolean = objDed.ReCalculateLeaveDay(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vEndDate.ToString("yyyy-MM-dd"))
                ' As in ReSaveTimeRecord, a False result without objDed.ErrorFlag is ignored, and
                ' the method goes on to return True.
                If vResultCP = False Then
                    If objDed.ErrorFlag = True Then
                        Throw New Exception(objDed.ErrorLog)
                    End If
                End If

            Else
                ' With AuxLog 1, the non-worked statuses stop after the register update, and True
                ' is returned.
                If AuxLog <> 1 Then
                    Dim vdate1 As New Date(2016, 4, 1)

                    Dim vwd As String = objFenrotoDataHalper.GetDayOfWeek()
                    If vwd = String.Empty Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                        End If
                        Return False
                    End If

                    Dim vStartDate As New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim vEndDate As New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim vdayIndex As String = CurrentProcessDate.ToString("dddd")
                    If vdayIndex = vwd Then
                        vStartDate = CurrentProcessDate.Date
                        vEndDate = CurrentProcessDate.Date.AddDays(6)
                    Else

                        Dim dayIndex As Integer = GetReDayIndex(vwd)
                        vStartDate = GetEndDateOfWeek(dayIndex, CurrentProcessDate.Date)
                        vEndDate = vStartDate.AddDays(6)

                    End If

                    'Reinsert Earn Hours at OnWorkOff/OnHoliday/OnLeave
                    Dim oDeductTHourEHour As New clsDeductTHourEHour(vAccountId)
                    Dim vResultEH As Boolean = oDeductTHourEHour.DeductTotalHoursEarnHour(EmpID, vAttRegId1, CurrentProcessDate.ToString("yyyy-MM-dd"), "")
                    If vResultEH = False Then
                        If oDeductTHourEHour.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = oDeductTHourEHour.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :LeaveSaveTimeRecord DeductTotalHoursEarnHour 1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If

                    'Reporcess 
                    If CurrentProcessDate.Date >= vdate1.Date Then
                        Dim objreproc As New clsShiftTotalHoursProcess(vAccountId)
                        Dim vSDate As New DateTime(1900, 1, 1, 0, 0, 0)
                        ' This call passes vBranchId from GetBranchIdByEmpId rather than the class
                        ' BranchId used by ReSaveTimeRecord.
                        Dim vResult As Boolean = objreproc.ReporcessAttDate(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), "Reprocess", vSDate.ToString("yyyy-MM-dd HH:mm:ss"), vStartDate.ToString("yyyy-MM-dd"), vEndDate.ToString("yyyy-MM-dd"), vBranchId)
                        If vResult = False Then
                            If objreproc.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objreproc.ErrorLog
                                objerr.GetErrorMessage("Variable Class : Function :LeaveSaveTimeRecord ReporcessAttDate   :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            End If
                            Return False
                        End If
                    End If

                    If CurrentProcessDate.Date >= vdate1.Date Then
                        ' OnLeave earned hours follow the same account and Check47Week rules as
                        ' ReSaveTimeRecord, including throwing helper errors into the Catch.
                        If vStatus = "OnLeave" Then
                            If vAccountId = 218 Then
                                Dim objDEH As New clsDeductTHourEHour(vAccountId)
                                Dim vResult As Boolean = objDEH.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId)
                                If vResult = False Then
                                    If objDEH.ErrorFlag Then Throw New Exception(objDEH.ErrorLog)
                                    Return False
                                End If
                            Else
                                If objFenrotoDataHalper.Check47Week(DOJDate.ToString("yyyy-MM-dd"), EmpID) Then
                                    Dim objT47E35 As New clsDeductTHourEHour(vAccountId)
                                    Dim vResult As Boolean = objT47E35.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "")
                                    If vResult = False Then
                                        If objT47E35.ErrorFlag Then Throw New Exception(objT47E35.ErrorLog)
                                        Return False
                                    End If
                                Else
                                    If objFenrotoDataHalper.ErrorFlag Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                End If
                            End If

                        End If
                    End If

                End If
            End If

            Return True
        Catch ex As Exception
            ' Any exception ends here. It is recorded in vErrorLog and objerr, and False is
            ' returned.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : LeaveSaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

#End Region

End Class
