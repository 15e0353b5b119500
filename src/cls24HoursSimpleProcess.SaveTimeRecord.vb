' Saves one employee's attendance for CurrentProcessDate and reports success as a Boolean. When
' ReProFlag, LProFlag or AddStartFlag is 1, the work goes to ReSaveTimeRecord, LeaveSaveTimeRecord
' or AddSaveTimeRecord. Otherwise the attendance register row for the employee, date and branch is
' inserted or updated, and its id is read back. That id is then used either to write time records,
' skipping ones already in tblProcessedRecords, or, for OnWorkOff, OnHoliday, OnLeave and Absent,
' to store earn hours and mark the register. When the status id is 1, a weekly day calculation
' follows. Failures set vErrorFlag and vErrorLog, are logged through objerr and are reported as
' False.
Imports System.Data.SqlClient
Imports TimeManager.TM.BusinessLogic
Imports TimeManager.COMMON
Imports TimeManager.Attendance
Imports TimeManager.Admin.Admin
Imports System.Convert
Imports TimeManager.AttendanceProcess.clsFENROTOSharedDataHelper
Imports TimeManager.AttendanceProcess.clsFENROTOEnumFn
Partial Public Class cls24HoursSimpleProcess

    ''' <summary>
    ''' The three flags are tested in order, so only the first one equal to 1 runs; with ReProFlag =
    ''' 1 and LProFlag = 1, only ReSaveTimeRecord is called. Those variant calls are not checked,
    ''' and that path ends at Return True. Every other path returns False as soon as a lookup or
    ''' write fails.
    ''' </summary>
    Private Function SaveTimeRecord(ByVal vStatus As String) As Boolean
        Try
            ClearErrors()

            If ReProFlag = 1 Then
                ReSaveTimeRecord(vStatus)
            ElseIf LProFlag = 1 Then
                LeaveSaveTimeRecord(vStatus)
            ElseIf AddStartFlag = 1 Then
                AddSaveTimeRecord(vStatus)
            Else
                If AuxLog = 1 Then
                    ' With AuxLog = 1, only the "Present" status is processed. Exit Function
                    ' leaves with the Boolean default False and writes nothing.
                    If vStatus <> "Present" Then Exit Function
                End If


                Dim vBranchId As Integer = GetBranchIdByEmpId(EmpID)

                ' A branch id of 0 stops processing. If vErrorFlag is already set, False is
                ' returned without a new log entry; otherwise an "Invalid Branch" message is
                ' logged first.
                If vBranchId = 0 Then
                    If vErrorFlag Then
                        Return False
                    Else
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                        Return False
                    End If
                End If
                Dim vAttStatusId As Integer
                ' The numeric status id is used for every register call below, and it decides
                ' whether the weekly calculation at the end runs (id 1).
                vAttStatusId = GetAttendaceStatusID(vStatus)

                Dim vAttendanceRegId As Integer
                ' The register calls take the date as "yyyy/MM/dd", while the earn-hour calls
                ' further down use "yyyy-MM-dd". A result of 0 means either no row or a failed
                ' lookup, and the helper's ErrorFlag tells the two apart.
                vAttendanceRegId = objFenrotoDataHalper.GetAttendanceRegId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vBranchId)

                If vAttendanceRegId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord GetAttRegIdByEIdDate :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        Return False
                    Else
                        Dim vAttRec As Boolean = False
                        ' When no register row exists, one is inserted with the status and branch.
                        ' Aux logging uses its own insert routine.
                        If AuxLog = 1 Then
                            vAttRec = objFenrotoDataHalper.StoreAttendanceRegisterForAux(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttStatusId, vBranchId)
                        Else
                            vAttRec = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttStatusId, vBranchId)
                        End If

                        ' A failed insert with ErrorFlag clear is not logged but still stops
                        ' processing with False.
                        If vAttRec = False Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord StoreAttendanceRegister :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            End If
                            Return False
                        End If
                    End If
                Else
                    Dim vUpdate As Boolean
                    ' When the row already exists, its status and branch are overwritten, so
                    ' processing a day again replaces the earlier status instead of adding a
                    ' second row.
                    vUpdate = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttStatusId, vBranchId)
                    If vUpdate = False Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If
                End If

                Dim vAttendanceregisterId As Integer
                ' The id is read by employee, date, status and branch. It must come after the
                ' insert or update above, so that a row with this status and branch exists to be
                ' found.
                vAttendanceregisterId = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttStatusId, vBranchId)

                If vAttendanceregisterId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If

                'Time records are stored only for days that are not off, holiday, leave or absent
                If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then
                    ' Several in/out pairs in lstInOutTimes are saved one by one. When the list is
                    ' empty, the single strucTimeRecord is saved instead, with the same rules.
                    If lstInOutTimes.Count > 0 Then
                        For Each objtime As PE2RETimeRecord In lstInOutTimes
                            Dim vShiftId As Integer = objtime.Shift_id
                            Dim vRecDate As DateTime = objtime.RecDate
                            Dim vInTime As DateTime = objtime.InTime
                            Dim vOutTime As DateTime = objtime.OutTime
                            Dim vDefaulter As Integer = objtime.Defaulter
                            Dim vApproved As Integer = objtime.Approved

                            Dim vRows As DataRow()
                            ' This first filter looks for an exact match on shift, date, in time
                            ' and out time. The string formats must match how the DataTable
                            ' compares those columns. When a row already matches, nothing is
                            ' written for this pair.
                            vRows = tblProcessedRecords.Select("Shift_id='" & vShiftId & "' And Date='" & vRecDate.ToString("yyyy-MM-dd") & "' And InTime='" & vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & vOutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")

                            If vRows.Length = 0 Then
                                ' The second filter drops OutTime. It finds a stored row with the
                                ' same shift, date and in time but a different out time. No match
                                ' means a new record is inserted; exactly one match means that row
                                ' may be updated.
                                vRows = tblProcessedRecords.Select("Shift_id='" & vShiftId & "' And Date='" & vRecDate.ToString("yyyy-MM-dd") & "' And InTime='" & vInTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                                If vRows.Length = 0 Then
                                    Dim bSaveSucceed As Boolean
                                    bSaveSucceed = objFenrotoDataHalper.SaveTimeRecord(EmpID, vAttendanceregisterId, objtime.Shift_id, objtime.RecDate, objtime.InTime, objtime.OutTime, objtime.Defaulter, objtime.Approved, BranchId)
                                    If bSaveSucceed = False Then
                                        If objFenrotoDataHalper.ErrorFlag Then
                                            vErrorFlag = True
                                            vErrorLog = objFenrotoDataHalper.ErrorLog
                                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                        End If
                                        Return False
                                    End If
                                Else
                                    ' With two or more rows sharing the same shift, date and in
                                    ' time, none of them is changed and the pair is skipped.
                                    If vRows.Length = 1 Then
                                        For Each vRow As DataRow In vRows
                                            Dim vId As Integer
                                            Dim vValidentry As Integer
                                            Dim vRemark As String

                                            ' Option Strict is off, so the id and ValidEntry
                                            ' column values are converted to Integer implicitly. A
                                            ' null Remark becomes "" through IIf.
                                            vId = vRow("id")
                                            vValidentry = vRow("ValidEntry")
                                            vRemark = IIf(IsDBNull(vRow("Remark")), "", vRow("Remark"))

                                            ' Only rows with ValidEntry 0 and an empty or null
                                            ' Remark get the new out time, defaulter and approved
                                            ' values. A row with ValidEntry 1, or with any remark
                                            ' text, keeps what it has.
                                            If vValidentry = 0 And vRemark = "" Then
                                                Dim vUpdateSucceed As Boolean
                                                vUpdateSucceed = objFenrotoDataHalper.UpdateTM(vId, vInTime, vOutTime, vDefaulter, vApproved)
                                                ' When UpdateTM returns False with ErrorFlag clear,
                                                ' the loop goes on to the next pair instead of
                                                ' returning.
                                                If vUpdateSucceed = False Then
                                                    If objFenrotoDataHalper.ErrorFlag Then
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
                            End If
                        Next
                    Else
                        Dim vRows As DataRow()
                        ' The same two-stage match is done for the single strucTimeRecord: exact
                        ' match skips it, a match on in time only updates it, and no match inserts
                        ' it.
                        vRows = tblProcessedRecords.Select("Shift_id='" & strucTimeRecord.Shift_id & "' And Date='" & strucTimeRecord.RecDate.ToString("yyyy-MM-dd") & "' And InTime='" & strucTimeRecord.InTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & strucTimeRecord.OutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                        If vRows.Length = 0 Then
                            vRows = tblProcessedRecords.Select("Shift_id='" & strucTimeRecord.Shift_id & "' And Date='" & strucTimeRecord.RecDate.ToString("yyyy-MM-dd") & "' And InTime='" & strucTimeRecord.InTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                            If vRows.Length = 0 Then
                                Dim bSaveSucceed As Boolean
                                bSaveSucceed = objFenrotoDataHalper.SaveTimeRecord(EmpID, vAttendanceregisterId, strucTimeRecord.Shift_id, strucTimeRecord.RecDate, strucTimeRecord.InTime, strucTimeRecord.OutTime, strucTimeRecord.Defaulter, strucTimeRecord.Approved, BranchId)
                                If bSaveSucceed = False Then
                                    If objFenrotoDataHalper.ErrorFlag Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord2  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return False
                                End If
                            Else
                                If vRows.Length = 1 Then
                                    For Each vRow As DataRow In vRows
                                        Dim vId As Integer
                                        Dim vValidentry As Integer
                                        Dim vRemark As String

                                        vId = vRow("id")
                                        vValidentry = vRow("ValidEntry")
                                        vRemark = IIf(IsDBNull(vRow("Remark")), "", vRow("Remark"))

                                        ' As in the list loop, only rows with ValidEntry 0 and no
                                        ' remark are updated.
                                        If vValidentry = 0 And vRemark = "" Then
                                            Dim vUpdateSucceed As Boolean
                                            vUpdateSucceed = objFenrotoDataHalper.UpdateTM(vId, strucTimeRecord.InTime, strucTimeRecord.OutTime, strucTimeRecord.Defaulter, strucTimeRecord.Approved)
                                            If vUpdateSucceed = False Then
                                                If objFenrotoDataHalper.ErrorFlag Then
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
                    End If
                Else
                    Dim vAttendaceRegisterID As Integer
                    ' These statuses store no time records; they store earn hours for the day. For
                    ' OnLeave, account 218 uses StoreEarnHoursOnLeave, while every other account,
                    ' and every non-leave status here, uses StoreContractedEarnHours with an empty
                    ' last argument.
                    If vStatus = "OnLeave" Then

                        If vAccountId = 218 Then
                            Dim objDeductTHourEHour As New clsDeductTHourEHour(vAccountId)
                            Dim vStoreEarnHours As Boolean
                            vStoreEarnHours = objDeductTHourEHour.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId)
                            If vStoreEarnHours = False Then
                                ' A helper failure with its ErrorFlag set is thrown, and the outer
                                ' Catch logs it and returns False. A failure with ErrorFlag clear
                                ' returns False without a log entry.
                                If objDeductTHourEHour.ErrorFlag Then Throw New Exception(objDeductTHourEHour.ErrorLog)
                                Return False
                            End If
                        Else
                            Dim objDeductTHourEHour As New clsDeductTHourEHour(vAccountId)
                            Dim vStoreEarnHours As Boolean
                            vStoreEarnHours = objDeductTHourEHour.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "")
                            If vStoreEarnHours = False Then
                                If objDeductTHourEHour.ErrorFlag Then Throw New Exception(objDeductTHourEHour.ErrorLog)
                                Return False
                            End If
                        End If
                    Else
                        Dim objDeductTHourEHour As New clsDeductTHourEHour(vAccountId)
                        Dim vStoreEarnHours As Boolean
                        vStoreEarnHours = objDeductTHourEHour.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "")
                        If vStoreEarnHours = False Then
                            If objDeductTHourEHour.ErrorFlag Then Throw New Exception(objDeductTHourEHour.ErrorLog)
                            Return False
                        End If
                    End If


                    ' The register id is read again with the same status and branch after the earn
                    ' hours are stored, and a missing row stops processing.
                    vAttendaceRegisterID = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vAttStatusId, vBranchId)

                    If vAttendaceRegisterID = 0 Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If

                    Dim vAttTMValid As Boolean
                    ' When CheckAttTMValid returns True, the register is updated with the value 1.
                    ' When it returns False with ErrorFlag clear, processing goes on without that
                    ' update. Only a False result with ErrorFlag set stops with False.
                    vAttTMValid = objFenrotoDataHalper.CheckAttTMValid(vAttendaceRegisterID, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
                    If vAttTMValid = False Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            Return False
                        End If
                    Else
                        Dim vUpdateAttenReg As Boolean
                        vUpdateAttenReg = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), 1, vBranchId)
                        If vUpdateAttenReg = False Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("cls24HoursSimpleProcess : Function :SaveTimeRecord UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                Return False
                            End If
                        End If
                    End If
                End If

                ' Only status id 1 triggers the weekly calculation. Every other status goes
                ' straight to Return True.
                If vAttStatusId = 1 Then

                    Dim vStrDayOfWeek As String
                    ' The configured week-start day name is compared as text with
                    ' CurrentProcessDate formatted as "dddd". Both must therefore use the same day
                    ' names for a match. An empty result counts as a failure.
                    vStrDayOfWeek = objFenrotoDataHalper.GetDayOfWeek()

                    If vStrDayOfWeek = String.Empty Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                        Return False
                    End If

                    ' Placeholder values that both branches below overwrite.
                    Dim FromDate As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim ToDate As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim vCurrentDayName As String = CurrentProcessDate.ToString("dddd")

                    ' When the process date falls on the configured day, the range runs from that
                    ' day through six days later. For example, with the configured day Monday and
                    ' a Monday process date, it covers Monday through the following Sunday.
                    If vCurrentDayName = vStrDayOfWeek Then
                        FromDate = CurrentProcessDate.Date
                        ToDate = CurrentProcessDate.Date.AddDays(6)

                    Else
                        Dim vDayInd As Integer
                        ' Otherwise the day name is turned into an index and GetEndDateOfWeek
                        ' gives the range start from the process date. ToDate is again six days
                        ' after FromDate.
                        vDayInd = GetReDayIndex(vStrDayOfWeek)
                        FromDate = GetEndDateOfWeek(vDayInd, CurrentProcessDate.Date)
                        ToDate = FromDate.AddDays(6)

                    End If

                    Dim vDeductHoursClass As New clsDeductTHourEHour(vAccountId)

                    Dim vResult As Boolean
                    ' DayCalculation is given CurrentProcessDate as its start, not FromDate, so
                    ' only ToDate is taken from the computed range.
                    vResult = vDeductHoursClass.DayCalculation(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), ToDate.ToString("yyyy-MM-dd"))

                    ' A False result with ErrorFlag clear is not treated as a failure, and the
                    ' function still returns True.
                    If vResult = False Then
                        If vDeductHoursClass.ErrorFlag = True Then
                            Throw New Exception(vDeductHoursClass.ErrorLog)
                        End If
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            ' Exceptions thrown deliberately above, and any unexpected ones, end here. The message
            ' goes into vErrorLog, is logged with the employee id and account, and the function
            ' returns False.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : SaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

End Class
