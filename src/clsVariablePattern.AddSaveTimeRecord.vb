' Records one employee's attendance for CurrentProcessDate and then does follow-up work that
' depends on the attendance status. A call finds the branch, creates or updates the day's
' attendance register row and reads its id. On the first shift outside aux mode, it marks that
' register's existing time records before the new ones are saved. Working statuses save the in/out
' pairs in lstInOutTimes and run shift analysis. Holiday, leave, work-off and absent statuses
' update earned or contracted hours and revalidate the register. Helper failures set vErrorFlag
' and vErrorLog, report through objerr and return False; thrown exceptions reach the single Catch.
Imports System.Data.SqlClient
Imports TimeManager.ShiftPattern
Imports TimeManager.Employees
Imports TimeManager.BusinessLogic
Imports TimeManager.LeaveManagement
Imports TimeManager.Notifications
Imports TimeManager.Payroll
Imports ErrorHandler

Partial Public Class clsVariablePattern

#Region "Declarations"

#End Region

#Region "Procedures"

    ''' <summary>
    ''' vFirstShift is False for a day's later shift rows; it only controls whether existing time
    ''' records are re-marked. The result is True only when every required step succeeded.
    ''' </summary>
    Private Function AddSaveTimeRecord(ByVal vStatus As String, Optional ByVal vFirstShift As Boolean = True) As Boolean
        Try
            ClearErrors()
            ' In aux mode only "Present" is processed. Exit Try jumps past the Try block and the
            ' function ends without a Return, so the Boolean default False is returned and nothing
            ' is written.
            If AuxLog = 1 Then
                If vStatus <> "Present" Then
                    Exit Try
                End If
            End If

            'Get Branch Id By Employee Id
            Dim vBranchId As Integer = GetBranchIdByEmpId(EmpID)
            ' For an Integer, Nothing is 0, so a branch id of 0 counts as no branch.
            If vBranchId = Nothing Then
                ' If the error flag is already set, the function returns without logging again;
                ' Nothing converts to False here.
                If vErrorFlag Then Return Nothing
                objerr.GetErrorMessage("Variable Class : Function :AddSaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", vAccountId)
                Return False
            End If

            Dim AttnStatusId As Integer = GetAttendaceStatusID(vStatus)
            ' A result of 0 means either that no register row exists for the date or that the
            ' lookup failed; the helper's ErrorFlag separates the two cases below.
            Dim AttnReg As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vBranchId)

            Dim AttnRegId As Integer
            ' With no row, one is created (through the aux variant in aux mode). Otherwise the
            ' existing row's branch and status are updated to the values passed here.
            If AttnReg = Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function :AddSaveTimeRecord GetAttRegIdByEIdDate :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    Return False
                Else
                    Dim bReturnValue As Boolean = False
                    If AuxLog = 1 Then
                        bReturnValue = objFenrotoDataHalper.StoreAttendanceRegisterForAux(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttnStatusId, vBranchId)
                    Else
                        bReturnValue = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttnStatusId, vBranchId)
                    End If

                    ' A failed store always returns False, but it is logged only when the helper
                    ' raised its error flag.
                    If Not bReturnValue Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :AddSaveTimeRecord StoreAttendanceRegister :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If
                End If
            Else
                Dim bReturnValue = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttnStatusId, vBranchId)
                If Not bReturnValue Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :AddSaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If
            End If

            ' The id is read again by employee, date, status and branch, so the row written or
            ' updated above is what the later steps use.
            AttnRegId = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttnStatusId, vBranchId)
            If AttnRegId = Nothing Then
                If objFenrotoDataHalper.ErrorFlag Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function :AddSaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                End If
                Return False

            Else
                ' The empty Then branch means aux mode, or any later shift row, skips straight to
                ' the status handling below.
                If (AuxLog = 1 Or Not vFirstShift) Then

                Else
                    ' Existing time records are marked FromNotDefault before the new ones are
                    ' saved. In aux mode, and for a day's later shift rows, this step is skipped.
                    Dim bReturnValue = objFenrotoDataHalper.UpdateTimeRecordByAttRegId(AttnRegId, FENROTOEnums.PEEnumerations.TimeRecordStatus.FromNotDefault, vBranchId)
                    If Not bReturnValue Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :AddSaveTimeRecord UpdateTimeRecordByAttRegId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                        End If
                        Return False
                    End If
                End If
            End If

            ' Every status other than these four is treated as a working status.
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then 'FOR PRESENT AND UP
                ' A shift row with no pairs stores no time record.
                If lstInOutTimes.Count > 0 Then
                    For Each objTime As PE2RETimeRecord In lstInOutTimes
                        Dim bReturnValue As Boolean = objFenrotoDataHalper.SaveTimeRecord(EmpID, AttnRegId, objTime.Shift_id, objTime.RecDate, objTime.InTime, objTime.OutTime, objTime.Defaulter, objTime.Approved, BranchId)
                        If Not bReturnValue Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("Variable Class : Function :AddSaveTimeRecord1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            End If
                            Return False
                        End If
                    Next
                End If

                ' Shift analysis runs after the pairs are saved, so it reads them through the
                ' register id. The empty string and AuxLog are passed as they stand.
                Dim objShiftAnalysis As New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), BranchId, AttnRegId, "", AuxLog)
                Dim bShiftAnalysis As Boolean = objShiftAnalysis.ShiftAnalysisTM()
                If Not bShiftAnalysis Then
                    If objShiftAnalysis.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objShiftAnalysis.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord ShiftAnalysisTM1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                End If
            Else 'FOR OnHoliday,OnLeave,OnWorkOff,Absent
                If vStatus = "OnLeave" Then

                    ' Account 218 stores leave hours through StoreEarnHoursOnLeave, while other
                    ' accounts go through the contracted-hours check.
                    If vAccountId = 218 Then
                        Dim objEarnThours As New clsDeductTHourEHour(vAccountId)
                        Dim bStoreValue As Boolean = objEarnThours.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId)
                        ' A failure that carries an error flag becomes an exception and is logged
                        ' by the Catch. A failure without a flag returns False without logging.
                        If Not bStoreValue AndAlso objEarnThours.ErrorFlag Then Throw New Exception(objEarnThours.ErrorLog)
                        If Not bStoreValue Then Return False
                    Else
                        ' A False result can mean either that the check does not apply or that it
                        ' failed, so only the helper's ErrorFlag turns it into an exception.
                        ' Otherwise the step is skipped.
                        If objFenrotoDataHalper.Check47WeekWithDate(CurrentProcessDate.ToString("yyyy-MM-dd"), DOJDate.ToString("yyyy-MM-dd"), EmpID) Then
                            'Update Monthly ContHours
                            Dim objEarnThours As New clsDeductTHourEHour(vAccountId)
                            Dim bStoreValue As Boolean = objEarnThours.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "")
                            If Not bStoreValue AndAlso objEarnThours.ErrorFlag Then Throw New Exception(objEarnThours.ErrorLog)
                            If Not bStoreValue Then Return False
                        Else
                            If objFenrotoDataHalper.ErrorFlag Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                        End If
                    End If
                Else
                    ' Holiday, work-off and absent statuses use the same contracted-hours path as
                    ' leave on other accounts.
                    If objFenrotoDataHalper.Check47WeekWithDate(CurrentProcessDate.ToString("yyyy-MM-dd"), DOJDate.ToString("yyyy-MM-dd"), EmpID) Then
                        'Update Monthly ContHours
                        Dim objEarnThours As New clsDeductTHourEHour(vAccountId)
                        Dim bStoreValue As Boolean = objEarnThours.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vBranchId, "")
                        If Not bStoreValue AndAlso objEarnThours.ErrorFlag Then Throw New Exception(objEarnThours.ErrorLog)
                        If Not bStoreValue Then Return False
                    Else
                        If objFenrotoDataHalper.ErrorFlag Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If
                End If

                ' The register id is read again after the hours step, using the same key as
                ' before.
                Dim AttnRegId2 As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), AttnStatusId, vBranchId)
                If AttnRegId2 = Nothing Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :AddSaveTimeRecord GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                    End If
                    Return False
                Else
                    Dim bAttValid = objFenrotoDataHalper.CheckAttTMValid(AttnRegId2, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
                    ' An invalid register without an error flag is not an error: the register
                    ' update is skipped and processing goes on to the working-day step.
                    If Not bAttValid Then
                        If objFenrotoDataHalper.ErrorFlag Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :AddSaveTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                            Return False
                        End If
                    Else
                        ' A valid register is marked ManualRecordFalse. A failure without an error
                        ' flag is ignored and execution continues.
                        Dim bReturn As Boolean = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), FENROTOEnums.PEEnumerations.TimeRecordStatus.ManualRecordFalse, vBranchId)
                        If Not bReturn Then
                            If objFenrotoDataHalper.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("Variable Class : Function :AddSaveTimeRecord UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, vAccountId)
                                Return False
                            End If
                        End If
                    End If
                End If

            End If

            ' Status id 1 comes from GetAttendaceStatusID(vStatus).
            If AttnStatusId = 1 Then 'WHEN EMPLOYEE WORK

                Dim str47Day As String = objFenrotoDataHalper.GetDayOfWeek

                ' In VB, comparing a String to Nothing is also True for an empty string, so both
                ' cases stop here. They throw only when the helper flagged an error.
                If str47Day = Nothing Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    Return False
                End If

                ' These placeholders are always overwritten by one of the two branches below.
                Dim SevenDayStartDate = New Date(1900, 1, 1, 0, 0, 0)
                Dim SevenDayEndDate = New Date(1900, 1, 1, 0, 0, 0)

                Dim DayName As String = CurrentProcessDate.ToString("dddd")

                ' The match depends on culture, because "dddd" gives the current culture's day
                ' name. When the process date falls on the returned day, the range runs from that
                ' day to the sixth day after it, for example Monday through the following Sunday.
                If DayName = str47Day Then ' AS DATE OF WEEK END DATE AND Current DAY STRING MATCH THEN CALCULATE 7 DAY CONTACTUAL HOURS

                    'CALCULATE 7 DAY DATE RANGE 
                    SevenDayStartDate = CurrentProcessDate.Date
                    SevenDayEndDate = CurrentProcessDate.Date.AddDays(6)

                Else

                    ' Otherwise the start comes from GetEndDateOfWeek for the day index and
                    ' process date. The end is still six days later, so the range always spans
                    ' seven dates.
                    Dim iDayIndex = GetReDayIndex(str47Day)

                    SevenDayStartDate = GetEndDateOfWeek(iDayIndex, CurrentProcessDate.Date)
                    SevenDayEndDate = SevenDayStartDate.AddDays(6)

                End If

                Dim objMonthlyTotalHour = New clsDeductTHourEHour(vAccountId)
                ' Only the range end is passed; the start argument is the process date itself, so
                ' SevenDayStartDate matters only for deriving the end.
                Dim ContHr As Boolean = objMonthlyTotalHour.DayCalculation(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), SevenDayEndDate.ToString("yyyy-MM-dd"))
                ' A False result without an error flag is ignored, and the function still returns
                ' True.
                If Not ContHr Then
                    If objMonthlyTotalHour.ErrorFlag Then
                        Throw New Exception(objMonthlyTotalHour.ErrorLog)
                    End If
                End If
            End If

            Return True

        Catch ex As Exception
            ' Exceptions thrown above by the hours and day-of-week steps, as well as unexpected
            ' ones, are recorded here, and the function returns False.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : AddSaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

#End Region

End Class
