' Records one employee's attendance for the day being processed. SaveTimeRecord is the entry
' point. It first hands off to a reprocess, leave or add routine when one of the class's mode
' flags is set. Otherwise it resolves the branch, maps the status text to a number with
' GetAttendaceStatusID, and creates or updates the attendance register row. It then either stores
' each in/out pair from lstInOutTimes or, for non-working statuses, stores earned hours and marks
' the register processed. For Present days it finally runs a day calculation up to the end of the
' week window. The database methods report failure by returning False, mostly after copying the
' helper's error into the shared vErrorFlag and vErrorLog and logging it, so callers check the
' return value first and then those fields.
Imports System.Data.SqlClient
Imports TimeManager.AttendanceRegister
Imports TimeManager.ShiftMaster
Imports System.Math

Partial Public Class clsVariablePattern
#Region " Class Member Declarations"
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Maps status text to an AttendanceStatus value. HalfLeave, Defaulter and PresentOnWorkOff
    ''' count as Present. PresentOnHoliday becomes PresentHoliday only when the helper's holiday
    ''' show flag is 1. Unmatched text, including an empty string, falls to Absent. The flag is
    ''' fetched on every call, whatever the status.
    ''' </summary>
    Private Function GetAttendaceStatusID(ByVal vStatus As String) As Integer
        Dim FlagForHoliday As Integer = objFenrotoDataHalper.GetHolidayShowFlag()
        ' Nothing assigned to an Integer gives 0, but every Case branch overwrites it, so that
        ' initial value never reaches the return.
        Dim vAttStatus As Integer = Nothing
        Select Case vStatus
            Case "Present"

                vAttStatus = AttendanceStatus.Present

            Case "Absent"

                vAttStatus = AttendanceStatus.Absent


            Case "OnWorkOff"
                vAttStatus = AttendanceStatus.OnWorkOff
            Case "OnLeave"

                vAttStatus = AttendanceStatus.OnLeave

            Case "HalfLeave"
                vAttStatus = AttendanceStatus.Present

            Case "OnHoliday"

                vAttStatus = AttendanceStatus.OnHoliday

            Case "Defaulter"
                vAttStatus = AttendanceStatus.Present
            Case "AbsentHoliday"

                ' AbsentHoliday is given the literal 2 rather than a named AttendanceStatus
                ' member.
                vAttStatus = 2
            Case "PresentOnHoliday"

                ' For example, with the flag at 0 the status is stored as Present, so the
                ' Present-only day calculation at the end of SaveTimeRecord runs for it. With the
                ' flag at 1 that calculation is skipped.
                If FlagForHoliday = 1 Then
                    vAttStatus = AttendanceStatus.PresentHoliday
                Else
                    vAttStatus = AttendanceStatus.Present
                End If

            Case "PresentOnWorkOff"

                vAttStatus = AttendanceStatus.Present


            Case Else

                vAttStatus = AttendanceStatus.Absent
        End Select

        Return vAttStatus
    End Function


    ''' <summary>
    ''' Looks up the employee's transfer rows for the branch between the two dates. When a row comes
    ''' back, it stores the second column of the first row in TRDate as yyyy-MM-dd. It returns True
    ''' even when no rows come back, leaving TRDate as it was. It returns False only when the helper
    ''' returns Nothing or an exception occurs.
    ''' </summary>
    Private Function GetEmpTransferDetails(ByVal vEmpId As Integer, ByVal vBranchId As Integer, ByVal vFromDate As Date, ByVal vToDate As Date) As Boolean
        Dim dtTime As New DataTable
        Try

            ClearErrors()
            dtTime = objFenrotoDataHalper.GetEmpTransferDetails(vEmpId, vBranchId, vFromDate.ToString("yyyy-MM-dd"), vToDate.ToString("yyyy-MM-dd"))
            ' Nothing without the helper's ErrorFlag set still returns False, but nothing is
            ' logged and vErrorFlag is left alone.
            If dtTime Is Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function : GetEmpTransferDetails DB:-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
                Return False
            End If

            If dtTime.Rows.Count > 0 Then
                ' The value goes through a string before Convert.ToDateTime, so text that cannot
                ' be parsed throws and ends in the Catch with False.
                TRDate = Convert.ToDateTime(dtTime.Rows.Item(0).Item(1).ToString()).ToString("yyyy-MM-dd")
            End If


            Return True

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : GetEmpTransferDetails:-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))

            Return False
        End Try
    End Function
    ''' <summary>
    ''' Undoes one employee-day. It finds the register id by employee and date, sets the time
    ''' records' status to vChStatus, runs DeleteBreakTRByAttRegId and then DeleteSTRByAttRegId, and
    ''' finally calls DeductTotalHoursEarnHour. The steps stop at the first failure, so changes made
    ''' by earlier steps stay in place when a later one fails.
    ''' </summary>
    Private Function DeleteTRShTRByAttRegId(ByVal vReEmpId As Integer, ByVal vReAttDate As Date, ByVal vReBranchId As Integer, ByVal vChStatus As Integer) As Boolean

        Try

            Dim flag As Boolean = False
            Dim vAttRegId As Integer = objFenrotoDataHalper.GetAttRegIdByEIdDate(vReEmpId, vReAttDate.ToString("yyyy/MM/dd"))
            ' A zero id with no helper error means there is no register row for that date. Nothing
            ' is undone and the method falls through to return True.
            If vAttRegId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function :DeleteTRShTRByAttRegId GetAttendanceRegId :-EmployeeId='" & vReEmpId & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    Return False
                End If
            Else


                flag = objFenrotoDataHalper.UpdateTRStatusByAttId(vAttRegId, vChStatus)

                If flag = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :DeleteTRShTRByAttRegId UpdateTRStatusByAttId :-EmployeeId='" & vReEmpId & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If

                flag = objFenrotoDataHalper.DeleteBreakTRByAttRegId(vAttRegId)

                If flag = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :DeleteTRShTRByAttRegId DeleteBreakTRByAttRegId :-EmployeeId='" & vReEmpId & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If

                flag = objFenrotoDataHalper.DeleteSTRByAttRegId(vAttRegId)

                If flag = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :DeleteTRShTRByAttRegId DeleteSTRByAttRegId :-EmployeeId='" & vReEmpId & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If


                ' This uses the class-level objDed. A failure logs objDed's own error but does not
                ' copy it into vErrorFlag or vErrorLog, unlike the steps above.
                flag = objDed.DeductTotalHoursEarnHour(vReEmpId, vAttRegId, vReAttDate.ToString("yyyy-MM-dd"), "")
                If flag = False Then
                    If objDed.ErrorFlag = True Then
                        objerr.GetErrorMessage("Variable Class : Function : DeductTotalHoursEarnHour  :-EmployeeId='" & vReEmpId & "'" & " Error :" & objDed.ErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If


            End If

            Return True

        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : DeleteTRShTRByAttRegId:-EmployeeId='" & vReEmpId & "' Error :" & ex.Message, Convert.ToString(vAccountId))

            Return False
        End Try
    End Function
    ''' <summary>
    ''' The three mode flags are tested in order: ReProFlag, then LProFlag, then AddStartFlag. The
    ''' first one set wins, and True is returned whatever that routine did. Only AddSaveTimeRecord
    ''' receives vFirstShift.
    ''' </summary>
    Private Function SaveTimeRecord(ByVal vStatus As String, Optional ByVal vFirstShift As Boolean = True) As Boolean
        Try
            ClearErrors()
            If ReProFlag = 1 Then
                Call ReSaveTimeRecord(vStatus)
                Return True
            ElseIf LProFlag = 1 Then
                Call LeaveSaveTimeRecord(vStatus)
                Return True
            ElseIf AddStartFlag = 1 Then
                Call AddSaveTimeRecord(vStatus, vFirstShift)
                Return True
            End If
            ' In an aux run only Present is processed. Exit Function returns the Boolean default,
            ' False, so any other status reports failure without setting an error.
            If AuxLog = 1 Then
                If vStatus <> "Present" Then Exit Function
            End If
            Dim intBranchId As Integer = GetBranchIdByEmpId(EmpID)
            ' GetBranchIdByEmpId may already have set vErrorFlag. Only when it has not is an
            ' Invalid Branch message logged here. Both paths return False.
            If intBranchId = 0 Then
                If vErrorFlag = True Then
                    Return False
                Else
                    objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord  :-EmployeeId='" & EmpID & "' Error : Invalid Branch", Convert.ToString(vAccountId))
                    Return False
                End If
            End If

            ' The status number is needed before the register lookup, because the store, update
            ' and read-back calls all take it.
            Dim vStatusID As Integer = GetAttendaceStatusID(vStatus)

            ' A zero id means either a lookup error, recognised by ErrorFlag, or no row yet. With
            ' no row, a new register row is stored, using the aux variant during aux runs. An
            ' existing row instead has its branch and status updated.
            Dim vAttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), intBranchId)
            Dim vAttRegIdGet As Integer
            Dim vAttRegFlg As Boolean
            If vAttRegId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord GetAttRegIdByEIdDate :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    Return False
                Else
                    vAttRegFlg = False

                    If AuxLog = 1 Then
                        vAttRegFlg = objFenrotoDataHalper.StoreAttendanceRegisterForAux(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vStatusID, intBranchId)
                    Else
                        vAttRegFlg = objFenrotoDataHalper.StoreAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vStatusID, intBranchId)
                    End If
                    If vAttRegFlg = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord StoreAttendanceRegister :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        End If
                        Return False
                    End If
                End If
            Else
                vAttRegFlg = False
                vAttRegFlg = objFenrotoDataHalper.UpdateAttendRegBranchStatus(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vStatusID, intBranchId)
                If vAttRegFlg = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord UpdateAttendRegBranchStatus :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
            End If
            ' The id is read back by employee, date, status and branch after the write. vAttRegId
            ' is still 0 when a new row was just stored, so it cannot serve as the register id.
            vAttRegIdGet = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vStatusID, intBranchId)
            If vAttRegIdGet = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    vErrorFlag = True
                    vErrorLog = objFenrotoDataHalper.ErrorLog
                    objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord GetAttendanceRegisterId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                End If
                Return False
            End If
            ' Aux runs, and the saves of a day's later shift rows, leave existing time records
            ' as they are and do not reset them to NotRescheduled.
            If AuxLog <> 1 And vFirstShift Then
                Dim flag2 As Boolean = objFenrotoDataHalper.UpdateTimeRecordByAttRegId(vAttRegIdGet, TimeRecordStatus.NotRescheduled, intBranchId)
                If flag2 = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord UpdateTimeRecordByAttRegId :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
            End If
            ' The test uses the status text, not vStatusID. For example, an unrecognised text such
            ' as Late maps to Absent above but still takes this branch and stores its pairs, while
            ' the text Absent goes to the Else branch.
            If vStatus <> "OnWorkOff" And vStatus <> "OnHoliday" And vStatus <> "OnLeave" And vStatus <> "Absent" Then
                ' A shift row with no pairs stores no time record.
                If lstInOutTimes.Count > 0 Then
                    For Each objTimeRecord As PE2RETimeRecord In lstInOutTimes
                        ' Each pair is saved against vAttRegIdGet with the class field BranchId
                        ' rather than intBranchId. The first failing pair ends the method, and
                        ' pairs already saved stay stored.
                        Dim flag3 As Boolean = objFenrotoDataHalper.SaveTimeRecord(EmpID, vAttRegIdGet, objTimeRecord.Shift_id, objTimeRecord.RecDate, objTimeRecord.InTime, objTimeRecord.OutTime, objTimeRecord.Defaulter, objTimeRecord.Approved, BranchId)
                        If flag3 = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                vErrorFlag = True
                                vErrorLog = objFenrotoDataHalper.ErrorLog
                                objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            End If
                            Return False
                        End If
                    Next
                End If

                ' For account 249 only, shift analysis runs once the pairs are stored, provided
                ' GetEmployeeShiftPerDate reports a shift for the date. A False result with no
                ' helper error just skips the analysis. A helper error is thrown to the outer
                ' Catch.
                If vAccountId = 249 Then
                    Dim ShiftAllocated As Boolean = objFenrotoDataHalper.GetEmployeeShiftPerDate(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
                    If ShiftAllocated = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If
                    If ShiftAllocated = True Then
                        ' The analysis is given the freshly read register id, the Reprocess mode
                        ' text and the current AuxLog value.
                        Dim objShiftAnalysis = New clsShiftAnalysis(vAccountId, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), BranchId, vAttRegIdGet, "Reprocess", AuxLog)
                        Dim ret As Boolean = objShiftAnalysis.ShiftAnalysisTM()
                        If ret = False Then
                            If objShiftAnalysis.ErrorFlag Then
                                vErrorFlag = True
                                vErrorLog = objShiftAnalysis.ErrorLog
                                objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord ShiftAnalysisTM1  :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            End If
                            Return False
                        End If
                    End If
                End If


            Else
                ' In the non-working branch, OnLeave for account 218 stores earned hours on leave.
                ' Every other case stores contracted earned hours only when Check47Week returns
                ' True for the join date. A False from Check47Week is treated as an error only
                ' when the helper's ErrorFlag is set.
                If vStatus = "OnLeave" Then
                    If vAccountId = 218 Then
                        Dim objDedEah As clsDeductTHourEHour

                        objDedEah = New clsDeductTHourEHour(vAccountId)
                        If objDedEah.StoreEarnHoursOnLeave(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId) = False Then
                            ' An error is thrown so that the outer Catch copies it into vErrorFlag
                            ' and logs it. A False with no error just returns False silently.
                            If objDedEah.ErrorFlag Then Throw New Exception(objDedEah.ErrorLog)
                            Return False
                        End If
                    Else
                        Dim obj47Week As Boolean = objFenrotoDataHalper.Check47Week(DOJDate.ToString("yyyy-MM-dd"), EmpID)
                        If obj47Week = True Then
                            Dim objDedEah As clsDeductTHourEHour
                            objDedEah = New clsDeductTHourEHour(vAccountId)
                            If objDedEah.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId, "") = False Then
                                If objDedEah.ErrorFlag Then Throw New Exception(objDedEah.ErrorLog)
                                Return False
                            End If
                        ElseIf obj47Week = False Then
                            If objFenrotoDataHalper.ErrorFlag = True Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog) 'Real Error
                            End If
                        End If
                    End If
                Else
                    ' OnWorkOff, OnHoliday and Absent follow the same Check47Week rule as non-218
                    ' leave.
                    Dim obj47Week As Boolean = objFenrotoDataHalper.Check47Week(DOJDate.ToString("yyyy-MM-dd"), EmpID)
                    If obj47Week = True Then
                        Dim objDedEah As clsDeductTHourEHour
                        objDedEah = New clsDeductTHourEHour(vAccountId)
                        If objDedEah.StoreContractedEarnHours(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId, "") = False Then
                            If objDedEah.ErrorFlag Then Throw New Exception(objDedEah.ErrorLog)
                            Return False
                        End If
                    ElseIf obj47Week = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog) 'Real Error
                        End If
                    End If
                End If
                ' The register id is fetched again after the earned-hour step, using the same
                ' status and branch keys.
                Dim vAttRegIdGet2 As Integer = objFenrotoDataHalper.GetAttendanceRegisterId(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), vStatusID, intBranchId)
                If vAttRegIdGet2 = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord GetAttendanceRegisterId2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                    End If
                    Return False
                End If
                ' When CheckAttTMValid returns True, the register is marked TimeManagerProcessed.
                ' A False with no helper error leaves it unmarked, and the method goes on to
                ' return True. The same holds when the update itself returns False with no error.
                Dim Flag As Boolean = objFenrotoDataHalper.CheckAttTMValid(vAttRegIdGet2, EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"))
                If Flag = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                        objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord CheckAttTMValid2 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                        Return False
                    End If
                Else
                    Dim flag4 As Boolean = objFenrotoDataHalper.UpdateAttendanceRegister(EmpID, CurrentProcessDate.ToString("yyyy/MM/dd"), TimeManager.TimeManagerStatus.TimeManagerProcessed, intBranchId)
                    If flag4 = False Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            vErrorFlag = True
                            vErrorLog = objFenrotoDataHalper.ErrorLog
                            objerr.GetErrorMessage("Variable Class : Function :SaveTimeRecord UpdateAttendanceRegister3 :-EmployeeId='" & EmpID & "' Error :" & vErrorLog, Convert.ToString(vAccountId))
                            Return False
                        End If
                    End If
                End If
            End If

            ' The week calculation runs only when the status number is Present. That covers
            ' HalfLeave, Defaulter, PresentOnWorkOff, and PresentOnHoliday when the holiday flag
            ' is not 1.
            If vStatusID = AttendanceStatus.Present Then
                Dim WeekHoliday As String = objFenrotoDataHalper.GetDayOfWeek()
                ' An empty day name with no helper error returns False with no error recorded.
                If WeekHoliday = String.Empty Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    Else
                        Return False
                    End If
                Else
                    Dim vStartDate As New Date(1900, 1, 1, 0, 0, 0)
                    Dim vEndDate As New Date(1900, 1, 1, 0, 0, 0)
                    ' The format string dddd gives the day's full name in the current culture. The
                    ' match therefore depends on GetDayOfWeek returning names in that same form.
                    Select Case CurrentProcessDate.ToString("dddd")
                        Case WeekHoliday
                            vStartDate = CurrentProcessDate.Date
                            ' When the process date falls on the returned day, the window ends six
                            ' days after it. Only vEndDate is used below, since DayCalculation
                            ' starts from CurrentProcessDate, not vStartDate.
                            vEndDate = CurrentProcessDate.Date.AddDays(6)
                        Case Else
                            Dim vHoliday As Integer = GetReDayIndex(WeekHoliday)
                            vStartDate = GetEndDateOfWeek(vHoliday, CurrentProcessDate.Date)
                            vEndDate = vStartDate.AddDays(6)
                    End Select
                    ' This local objDed hides the class-level field of the same name inside this
                    ' block, so the field is left untouched.
                    Dim objDed As New clsDeductTHourEHour(vAccountId)
                    Dim flagDay As Boolean = objDed.DayCalculation(EmpID, CurrentProcessDate.ToString("yyyy-MM-dd"), vEndDate.ToString("yyyy-MM-dd"))
                    ' A False with no error is ignored, and the method still returns True.
                    If flagDay = False Then
                        If objDed.ErrorFlag = True Then
                            Throw New Exception(objDed.ErrorLog)
                        End If
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            ' Errors thrown above, whether from helper ErrorLog values or from exceptions, all end
            ' here and are recorded in the shared error fields before False is returned.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : SaveTimeRecord :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function


#End Region
End Class
