' Records one employee's attendance for the current processing date. It writes the day's
' attendance register row, then either the shift in/out time records or the earned hours for
' non-working statuses. For present days it recalculates the hours for the rest of the week. The
' leave, transfer and status-mapping helpers share one error convention with the main save
' routine. Each clears the shared vErrorFlag/vErrorLog through ClearErrors, copies the data
' helper's error state when a call fails, logs through objerr with EmpID and vAccountId, and
' returns False instead of throwing. State comes from fields of the partial class, such as EmpID,
' CurrentProcessDate, the processing-mode flags, lstInOutTimes, strucTimeRecord and
' tblProcessedRecords.
Imports System
Imports System.Data
Imports ErrorHandler

Partial Public Class clsVisiblilityProcess




    'Variables for real time processing logic



#Region "Functions"

    ''' <summary>
    ''' Asks the data helper whether a valid leave covers date pd for employee vEmpId. A False
    ''' result is only treated as an error when the helper raised its ErrorFlag; otherwise it simply
    ''' means no leave was found. The log line uses the class field EmpID, not the vEmpId argument.
    ''' </summary>
    Private Function FindValidLeave(ByVal pd As Date, ByVal vEmpId As Integer) As Boolean

        Try
            ' Resets the shared error fields so a caller checking vErrorFlag after a False sees
            ' only this call's failure.
            Me.ClearErrors()
            Dim bLeaveFound As Boolean = objFenrotoDataHalper.FindValidLeave(pd, vEmpId)
            ' False from the helper is ambiguous: either no leave exists or the query failed. The
            ' helper's ErrorFlag is what tells the two apart.
            If bLeaveFound = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True

                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : FindValidLeave DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True

            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : FindValidLeave :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same pattern as FindValidLeave, but asks the data helper about earned leave on date pd. It
    ''' returns False both for "none found" and for a failure; only the failure sets vErrorFlag and
    ''' writes a log entry.
    ''' </summary>
    Private Function FindValidEarnLeave(ByVal pd As Date, ByVal vEmpId As Integer) As Boolean

        Try
            Me.ClearErrors()
            Dim bLeaveFound As Boolean = objFenrotoDataHalper.FindValidEarnLeave(pd, vEmpId)
            If bLeaveFound = False Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True

                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : FindValidEarnLeave DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
                Return False
            End If
        Catch ex As Exception
            vErrorFlag = True

            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : FindValidEarnLeave :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Turns a textual attendance status into the numeric code stored in the attendance register.
    ''' Several statuses collapse onto the same code. For example, "Defaulter" and "HalfLeave" are
    ''' both stored as Present, and "AbsentHoliday" as Absent.
    ''' </summary>
    Private Function GetAttendaceStatusID(ByVal vStatus As String) As Integer
        ' The holiday-show setting is read from the data helper on every call, even though only
        ' "PresentOnHoliday" uses it.
        Dim bIsHolidayShow As Integer = objFenrotoDataHalper.GetHolidayShowFlag()
        Select Case vStatus

            Case "Present"
                Return enumAttendaceStatusCodes.Present
            Case "Absent"
                Return enumAttendaceStatusCodes.Absent
            Case "OnLeave"
                Return enumAttendaceStatusCodes.OnLeave
            Case "OnWorkOff"
                Return enumAttendaceStatusCodes.OnWorkOff
            ' A half leave is still recorded as a present day, so it later takes the Present path
            ' for the weekly earned-hours recalculation in SaveTimeRecord.
            Case "HalfLeave"
                Return enumAttendaceStatusCodes.Present
            Case "OnHoliday"
                Return enumAttendaceStatusCodes.OnHoliday
            Case "Defaulter"
                Return enumAttendaceStatusCodes.Present
            Case "AbsentHoliday"
                Return enumAttendaceStatusCodes.Absent
            ' With the holiday-show flag equal to 1, work on a holiday keeps its own code. Any
            ' other value, including 0, records it as a plain Present day.
            Case "PresentOnHoliday"
                If bIsHolidayShow = 1 Then
                    Return enumAttendaceStatusCodes.PresentOnHoliday
                Else
                    Return enumAttendaceStatusCodes.Present
                End If

            Case "PresentOnWorkOff"
                Return enumAttendaceStatusCodes.Present
            ' Any status not listed, including an empty string or a different capitalisation such
            ' as "present", falls back to Absent.
            Case Else
                Return enumAttendaceStatusCodes.Absent
        End Select

    End Function

    ''' <summary>
    ''' Looks up the employee's transfer records for a branch between two dates. When at least one
    ''' row comes back, it stores the date from the second column of the first row in the TRDate
    ''' field. Nothing returned means failure only when the helper flagged an error; an empty table
    ''' returns True and leaves TRDate unchanged.
    ''' </summary>
    Private Function GetEmpTransferDetails(ByVal vEmpId As Integer, ByVal vBranchId As Integer, ByVal vFromDate As Date, ByVal vToDate As Date) As Boolean
        Dim dtEmpRec As New DataTable
        Try
            Me.ClearErrors()
            ' Both range ends are passed as yyyy-MM-dd strings, so any time-of-day part of
            ' vFromDate and vToDate is dropped.
            dtEmpRec = objFenrotoDataHalper.GetEmpTransferDetails(vEmpId, vBranchId, vFromDate.ToString("yyyy-MM-dd"), vToDate.ToString("yyyy-MM-dd"))
            If dtEmpRec Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True

                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetEmpTransferDetails DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
                Return False
            Else
                If dtEmpRec.Rows.Count > 0 Then
                    ' Column index 1 is read as text, parsed with Convert.ToDateTime under the
                    ' current culture, and reformatted as yyyy-MM-dd. A cell that cannot be parsed
                    ' throws into the catch block and the function returns False.
                    TRDate = Convert.ToDateTime(dtEmpRec.Rows(0).Item(1).ToString).ToString("yyyy-MM-dd")
                End If

            End If
        Catch ex As Exception
            vErrorFlag = True

            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : GetEmpTransferDetails:-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Saves the attendance for CurrentProcessDate with status vStatus and returns True on success.
    ''' Reprocessing, leave processing and add-start modes are delegated to other routines, and True
    ''' is returned once they finish without throwing. The normal path works in order: resolve the
    ''' branch, create or update the register row, fetch its id, then write punch records or earned
    ''' hours, and finally recompute the week for present days. Every failure is logged and ends in
    ''' False; helper errors raised as exceptions end up in the catch block below.
    ''' </summary>
    Private Function SaveTimeRecord(ByVal vStatus As String) As Boolean

        Try
            Me.ClearErrors()
            ' The mode flags are checked in a fixed priority. ReProFlag wins over LProFlag, which
            ' wins over AddStartFlag, so only one delegate ever runs.
            If ReProFlag = 1 Then
                ReSaveTimeRecord(vStatus)
            ElseIf LProFlag = 1 Then
                LeaveSaveTimeRecord(vStatus)
            ElseIf AddStartFlag = 1 Then
                AddSaveTimeRecord(vStatus)
            Else

                ' In AuxLog mode only present days are stored; every other status returns False
                ' without logging anything.
                If AuxLog = 1 Then
                    If vStatus <> "Present" Then
                        Return False
                    End If
                End If
                Dim vBranchId As Integer = GetBranchIdByEmpId(EmpID)
                ' A branch id of 0 means the lookup failed. If that lookup already set vErrorFlag,
                ' the error was reported there. Otherwise the employee simply has no valid branch,
                ' and that is logged here.
                If vBranchId = 0 Then
                    If Me.vErrorFlag = True Then
                        Return False
                    Else

                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                        Return False
                    End If
                End If
                Dim vStatusCode As Integer = GetAttendaceStatusID(vStatus)
                ' 0 means no register row exists yet for this employee, date and branch, unless
                ' the helper's ErrorFlag shows the lookup itself failed.
                Dim vAttId As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vBranchId)

                If vAttId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord GetAttRegIdByEIdDate :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        Return False
                    Else
                        Dim bReturn As Boolean = False
                        ' A new register row is inserted with the mapped status code. AuxLog mode
                        ' uses a separate store routine for the insert.
                        If AuxLog = 1 Then
                            bReturn = objFenrotoDataHalper.StoreAttendanceRegisterForAux(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vStatusCode, vBranchId)
                        Else
                            bReturn = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vStatusCode, vBranchId)
                        End If
                        If bReturn = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord StoreAttendanceRegister :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            End If
                            Return False
                        End If
                    End If
                Else
                    ' An existing row for the day is overwritten with the current status code and
                    ' branch, so reprocessing the same date replaces the earlier status.
                    Dim bReturn As Boolean = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vStatusCode, vBranchId)
                    If bReturn = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If
                End If
                ' The register id is read again with the status code included. It is the key that
                ' the time records or the earned-hours check below are attached to.
                Dim AttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vStatusCode, vBranchId)
                If AttRegId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
                ' Only statuses that can carry punches reach this block. Besides Present this
                ' includes HalfLeave, Defaulter, AbsentHoliday, PresentOnHoliday, PresentOnWorkOff
                ' and any unrecognised text. OnWorkOff, OnHoliday, OnLeave and Absent go to the
                ' earned-hours branch instead.
                If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then

                    ' Several shift segments for the day arrive in lstInOutTimes. When that list
                    ' is empty, the single record held in strucTimeRecord is saved instead by the
                    ' matching block further down.
                    If lstInOutTimes.Count > 0 Then
                        For Each timerec As PE2RETimeRecord In lstInOutTimes
                            Dim ShiftID As Integer = timerec.Shift_id
                            Dim ProcessDate As Date = timerec.RecDate
                            Dim inTime As Date = timerec.InTime
                            Dim outTime As Date = timerec.OutTime
                            Dim defaulter As Integer = timerec.Defaulter
                            Dim Approved As Integer = timerec.Approved
                            ' tblProcessedRecords holds the rows already stored. A match on shift,
                            ' date, in time and out time means this segment is already saved
                            ' unchanged, so nothing is written.
                            Dim dRowoutInchk As DataRow() = tblProcessedRecords.Select("Shift_id='" & ShiftID & "' And Date='" & ProcessDate.ToString("yyyy-MM-dd") & "' And InTime='" & inTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & outTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")

                            If dRowoutInchk.Length = 0 Then
                                ' With no exact match, the segment is looked up by shift, date and
                                ' in time alone. No row means a new record is inserted; one row
                                ' means the stored out time differs and may be updated.
                                Dim dRowinchk As DataRow() = tblProcessedRecords.Select("Shift_id='" & ShiftID & "' And Date='" & ProcessDate.ToString("yyyy-MM-dd") & "' And InTime='" & inTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                                If dRowinchk.Length = 0 Then


                                    ' The insert passes the class field BranchId, not the
                                    ' vBranchId resolved above for the register row.
                                    Dim bReturn As Boolean = objFenrotoDataHalper.SaveTimeRecord(EmpID, AttRegId, ShiftID, ProcessDate, inTime, outTime, defaulter, Approved, BranchId)
                                    If bReturn = False Then
                                        If objFenrotoDataHalper.ErrorFlag = True Then
                                            vErrorFlag = True
                                            vErrorLog = objFenrotoDataHalper.ErrorLog
                                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                        End If
                                        Return False
                                    End If
                                ElseIf dRowinchk.Length = 1 Then
                                    ' The update runs only when exactly one stored row shares the
                                    ' in time. Two or more matches leave all of them untouched.
                                    For Each row As DataRow In dRowinchk
                                        Dim RowId As Integer = row.Item("id")
                                        Dim validEntry As Integer = row.Item("ValidEntry")
                                        Dim strRemark As String = IIf(IsDBNull(row.Item("Remark")), "", row.Item("Remark"))
                                        ' A stored row is overwritten only while ValidEntry is 0
                                        ' and it has no remark, treating a NULL remark as empty.
                                        ' Rows that were validated or annotated keep their times.
                                        If validEntry = 0 And strRemark = "" Then

                                            Dim bReturn As Boolean = objFenrotoDataHalper.UpdateTM(RowId, inTime, outTime, defaulter, Approved)
                                            If bReturn = False Then
                                                If objFenrotoDataHalper.ErrorFlag = True Then
                                                    vErrorFlag = True
                                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord UpdateTM1 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                    Return False
                                                End If

                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        Next
                    Else
                        ' Same duplicate check as the loop above, applied to the single
                        ' strucTimeRecord. For example, a record whose shift, date, in time and
                        ' out time all match a stored row causes no write.
                        Dim dRowoutInchk As DataRow() = tblProcessedRecords.Select("Shift_id='" & strucTimeRecord.Shift_id & "' And Date='" & strucTimeRecord.RecDate.ToString("yyyy-MM-dd") & "' And InTime='" & strucTimeRecord.InTime.ToString("yyyy-MM-dd HH:mm:ss") & "' And OutTime='" & strucTimeRecord.OutTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")

                        If dRowoutInchk.Length = 0 Then
                            Dim dRowinchk As DataRow() = tblProcessedRecords.Select("Shift_id='" & strucTimeRecord.Shift_id & "' And Date='" & strucTimeRecord.RecDate.ToString("yyyy-MM-dd") & "' And InTime='" & strucTimeRecord.InTime.ToString("yyyy-MM-dd HH:mm:ss") & "'")
                            If dRowinchk.Length = 0 Then


                                Dim bReturn As Boolean = objFenrotoDataHalper.SaveTimeRecord(EmpID, AttRegId, strucTimeRecord.Shift_id, strucTimeRecord.RecDate, strucTimeRecord.InTime, strucTimeRecord.OutTime, strucTimeRecord.Defaulter, strucTimeRecord.Approved, BranchId)
                                If bReturn = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        vErrorFlag = True
                                        vErrorLog = objFenrotoDataHalper.ErrorLog
                                        objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord2  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    End If
                                    Return False
                                End If

                            ElseIf dRowinchk.Length = 1 Then
                                ' As in the loop, only a single stored row with the same in time
                                ' is considered, and only if it is not validated and has no
                                ' remark.
                                For Each row As DataRow In dRowinchk
                                    Dim RowId As Integer = row.Item("id")
                                    Dim validEntry As Integer = row.Item("ValidEntry")
                                    Dim strRemark As String = IIf(IsDBNull(row.Item("Remark")), "", row.Item("Remark"))
                                    If validEntry = 0 And strRemark = "" Then

                                        Dim bReturn As Boolean = objFenrotoDataHalper.UpdateTM(RowId, strucTimeRecord.InTime, strucTimeRecord.OutTime, strucTimeRecord.Defaulter, strucTimeRecord.Approved)
                                        If bReturn = False Then
                                            If objFenrotoDataHalper.ErrorFlag = True Then
                                                vErrorFlag = True
                                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                                objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord UpdateTM2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                                Return False
                                            End If

                                        End If
                                    End If
                                Next

                            End If
                        End If
                    End If
                Else

                    ' Days without punches store earned hours through clsDeductTHourEHour. Any
                    ' error it reports is rethrown so that the catch block logs it and returns
                    ' False.
                    If vStatus = "OnLeave" Then

                        Dim bReturn As Boolean
                        ' Leave days for account id 218 use StoreEarnHoursOnLeave. Leave days for
                        ' every other account use StoreContractedEarnHours with an empty final
                        ' argument.
                        If vAccountId = 218 Then


                            Dim objClsDeductTHourEHour As New clsDeductTHourEHour(vAccountId)
                            bReturn = objClsDeductTHourEHour.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId)
                            If Not bReturn AndAlso objClsDeductTHourEHour.ErrorFlag Then Throw New Exception(objClsDeductTHourEHour.ErrorLog)
                        Else
                            Dim objClsDeductTHourEHour As New clsDeductTHourEHour(vAccountId)
                            bReturn = objClsDeductTHourEHour.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "")
                            If Not bReturn AndAlso objClsDeductTHourEHour.ErrorFlag Then Throw New Exception(objClsDeductTHourEHour.ErrorLog)

                        End If

                        ' A False result without the helper's error flag ends the save quietly
                        ' with False, and no log entry is written.
                        If bReturn = False Then
                            Return False
                        End If
                    Else

                        ' Work-off, holiday and absent days all store contracted earned hours the
                        ' same way.
                        Dim objClsDeductTHourEHour As New clsDeductTHourEHour(vAccountId)
                        Dim bReturn As Boolean = objClsDeductTHourEHour.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "")
                        If bReturn = False Then
                            If objClsDeductTHourEHour.ErrorFlag Then Throw New Exception(objClsDeductTHourEHour.ErrorLog)
                            Return False
                        End If
                    End If

                    ' The register row is located again so its time records can be checked against
                    ' it.
                    Dim vFAttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vStatusCode, vBranchId)

                    If vFAttRegId = 0 Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    Else
                        ' When CheckAttTMValid returns True, the register is updated with the
                        ' literal value 1. A False result without an error flag leaves the
                        ' register as it is and carries on.
                        Dim bAttreg As Boolean = objFenrotoDataHalper.CheckAttTMValid(vFAttRegId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
                        If bAttreg = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                Return False
                            End If
                        Else

                            Dim bReturn As Boolean = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), 1, vBranchId)
                            If bReturn = False Then
                                If objFenrotoDataHalper.ErrorFlag = True Then
                                    vErrorFlag = True
                                    vErrorLog = objFenrotoDataHalper.ErrorLog
                                    objerr.GetErrorMessage("clsVisiblilityProcess : Function :SaveTimeRecord UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                                    Return False
                                End If
                            End If
                        End If
                    End If
                End If

                ' The weekly recalculation runs only for days stored as Present. That covers
                ' Present, HalfLeave, Defaulter, PresentOnWorkOff, and PresentOnHoliday when the
                ' holiday-show flag is off.
                If vStatusCode = enumAttendaceStatusCodes.Present Then
                    ' The configured first day of the week is compared as a day name. An empty
                    ' value is an error if the helper flagged one; otherwise the save returns
                    ' False without logging.
                    Dim strWeekstartDay As String = objFenrotoDataHalper.GetDayOfWeek
                    If strWeekstartDay = String.Empty Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        Else
                            Return False
                        End If
                    End If
                    Dim dtWeekStartDate As Date = New DateTime(1900, 1, 1, 0, 0, 0)
                    Dim dtWeekEndDate As Date = New DateTime(1900, 1, 1, 0, 0, 0)
                    ' The processing date's day name comes from the current culture's "dddd"
                    ' format and must equal the stored name exactly. For example, if the week
                    ' starts on "Monday" and the date is a Monday, the window runs from that date
                    ' to six days later.
                    Dim ProcessingDayOfWeek As String = CurrentProcessDate.ToString("dddd")
                    If ProcessingDayOfWeek = strWeekstartDay Then
                        dtWeekStartDate = CurrentProcessDate.Date
                        dtWeekEndDate = CurrentProcessDate.Date.AddDays(6)
                    Else
                        ' On other days the week start is derived from the configured start day
                        ' and the processing date, and the week end is always six days after that
                        ' start.
                        Dim WeekStartDayOfWeek As Integer = GetReDayIndex(strWeekstartDay)
                        dtWeekStartDate = GetEndDateOfWeek(WeekStartDayOfWeek, CurrentProcessDate.Date)
                        dtWeekEndDate = dtWeekStartDate.AddDays(6)
                    End If


                    Dim objClsDeductTHourEHour1 As New clsDeductTHourEHour(vAccountId)
                    ' Earned hours are recalculated from the processing date through the week end,
                    ' so later days of the same week see the new totals. A False result without an
                    ' error flag is ignored and the save still returns True.
                    Dim bReturnEarnhours As Boolean = objClsDeductTHourEHour1.DayCalculation(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), dtWeekEndDate.ToString("yyyy-MM-dd"))
                    If bReturnEarnhours = False Then
                        If objClsDeductTHourEHour1.ErrorFlag = True Then
                            Throw New Exception(objClsDeductTHourEHour1.ErrorLog)
                        End If
                    End If
                End If


            End If
            Return True
        Catch ex As Exception
            ' Every exception, including helper errors rethrown above, is recorded in the shared
            ' error fields, logged with the employee and account, and reported to the caller as
            ' False.
            vErrorFlag = True

            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : SaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try

    End Function


#End Region


End Class
