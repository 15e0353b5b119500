' Reprocesses one employee's attendance day by day over a date range, either as a restart
' (ReStart) or after leave changes (LeaveStart). Both methods set a mode flag and the branch, load
' settings, the join date and approval flags, then walk each date from the start through ToDate.
' For each day they clear earlier records, recompute deductions, and for each branch the employee
' works that day load shifts and time logs and call processDate. Shared fields such as BranchId,
' CurrentProcessDate, tblDisBrID and tblEmpMultiBranch carry state between these helpers, so the
' call order matters. Failures either return False or are caught, logged through objerr and
' returned as False.
Imports System.Data.SqlClient
Imports TimeManager.Employee
Imports TimeManager.Leaves
Imports TimeManager.JobRole
Imports TimeManager.Notifications
Imports TimeManager.Core
Imports TimeManager.Branch
Imports TimeManager.Shift

Partial Public Class clsVariablePattern

#Region " Methods "
    ''' <summary>
    ''' Returns True when every day from the start through ToDate is handled, and False when a
    ''' helper reports failure or an exception is caught. The start is FromDate unless a transfer
    ''' date is found. Days before the join date are skipped. A day after today stops the run with
    ''' an exception, and days already written in this call stay written.
    ''' </summary>
    Public Function ReStart(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        ' Tracks whether a process-employee mark for the current day is stored and not yet
        ' deleted, so the Finally block can remove it when the method leaves early.
        Dim blnMarkPending As Boolean = False
        Try
            ' Puts the shared state in restart mode for the helpers called below; LeaveStart sets
            ' LProFlag instead.
            ReProFlag = 1
            ' Starts as the requested branch and is later overwritten with each branch processed
            ' in the loop, so after the loop it holds the last branch handled.
            BranchId = vBranchId

            Dim dnCurrentDate As DateTime = DateTime.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)

            EmpID = CLng(EmployeeID)

            ' For account 218 with branch 37, the whole range is handed to cls24HoursSimpleProcess
            ' and its result is returned unchanged; none of the steps below run.
            If vAccountId = 218 Then
                If BranchId = 37 Then
                    Dim TH As New cls24HoursSimpleProcess(vAccountId)
                    Dim LBoolSHStatus As Boolean = TH.ReStart(CULng(EmployeeID), CDate(FromDate), CDate(ToDate), vBranchId)
                    If LBoolSHStatus = False Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            End If
            ' Zero is a valid count, so it is treated as a failure only when the helper's
            ' ErrorFlag is also set. The same test follows each flag lookup below.
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' Read once per call for the requested branch, then passed to processDate for every
            ' day and every branch, including the employee's other branches.
            Dim PWOSflag As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If PWOSflag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            LastDownloadedTimeStamp = ToDate.ToString("yyyy-MM-dd")
            LastProcessTimeStamp = FromDate.ToString("yyyy-MM-dd")

            ' This is the first day to process; a transfer date found below can replace it.
            CurrentProcessDate = FromDate.ToString("yyyy-MM-dd")

            ' Must run before the TRDate check below, which reads TRDate after this lookup.
            If GetEmpTransferDetails(EmpID, BranchId, FromDate, ToDate) = False Then
                Return False
            End If

            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If

            Dim PWDFlag As Integer
            PWDFlag = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWDFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            Dim HWFlag As Integer
            HWFlag = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' A transfer date other than the 1900-01-01 default moves the start of the range to
            ' that date, replacing FromDate. If it lies more than one day past ToDate, the range
            ' check below throws.
            If Not TRDate.ToString("yyyy-MM-dd") = "1900-01-01" Then
                CurrentProcessDate = TRDate
            End If
            If GetEmpAuxBranchDetails(EmpID) = False Then
                Return False
            End If

            ' With no multi-branch rows, the requested branch is added to tblDisBrID so the branch
            ' loop has a row to process. The per-day GetUniqueBrIDTS call is then skipped.
            If tblEmpMultiBranch.Rows.Count() = 0 Then
                tblDisBrID.Rows.Add(vBranchId)
            End If

            ' ProcessToDate is an exclusive end one day past ToDate. Example: start day D and
            ' ToDate D+2 give ProcessToDate D+3, so the loop handles D, D+1 and D+2. A start equal
            ' to ToDate + 1 passes the check, runs no days and returns True.
            Dim ProcessToDate As Date = ToDate.Date.AddDays(1)
            If CDate(CurrentProcessDate.Date) <= CDate(ProcessToDate.Date) Then 'enter condition in case of fromdate <= todate

                ' The loop stops on equality, which the check above makes reachable because the
                ' date only grows, one day per pass.
                While Not CurrentProcessDate.Date.Equals(ProcessToDate.Date)
                    ' Today's date from the local clock is the upper limit.
                    If Not CDate(CurrentProcessDate.Date) > CDate(Now.Date) Then
                        ' Days before the join date get no work but still advance the date.
                        If (CDate(CurrentProcessDate.Date) >= CDate(DOJDate.Date)) Then 'update only if cdate >= dateofjoin
                            ' Account 249 marks the employee and day before processing. The
                            ' mark is deleted after each branch pass, at the end of the day if
                            ' still present, and in the Catch and Finally blocks.
                            If vAccountId = 249 Then
                                If objFenrotoDataHalper.StoreProcessEmployee(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                End If
                                blnMarkPending = True
                            End If
                            Dim dtManual As DataTable
                            ' A day with manual attendance rows is left untouched: no clearing,
                            ' deduction or branch processing runs, and only a pending mark is
                            ' removed. A result of Nothing means the lookup failed, and its
                            ' ErrorLog becomes the exception message.
                            dtManual = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd"))
                            If dtManual Is Nothing Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                            If dtManual.Rows.Count = 0 Then
                                If tblEmpMultiBranch.Rows.Count() > 0 Then
                                    ' The per-day branch list is refreshed only for multi-branch
                                    ' employees, before any clearing for the day.
                                    If GetUniqueBrIDTS(CurrentProcessDate.Date) = False Then
                                        Return False
                                    End If
                                End If
                                ' For each day, processed records are read, the day's earlier
                                ' records are deleted with mode 3 (LeaveStart passes 4), and
                                ' deductions are recomputed, all before any branch is reprocessed.
                                getProcessedRecords(CurrentProcessDate.Date)
                                If DeleteTRShTRByAttRegId(EmpID, CurrentProcessDate.Date, vBranchId, 3) = False Then
                                    Return False
                                End If
                                If objDed.DeductDayCalculation(EmpID, CurrentProcessDate.Date) = False Then
                                    Return False
                                End If
                                ' Each branch in tblDisBrID is handled separately for the same
                                ' day. BranchId is switched to that branch so the shift and
                                ' time-log helpers work on it.
                                For Each drBranch As DataRow In tblDisBrID.Rows
                                    Dim intBranchId As Integer = Convert.ToInt32(drBranch("BranchId"))

                                    ' Another branch is skipped only when there is no open row for
                                    ' it (ToDate 1900-01-01 or 2100-01-01) and some row ends
                                    ' before the current day. A branch with no matching rows at
                                    ' all, or with an open row, is processed. The requested branch
                                    ' is never filtered.
                                    If vBranchId <> intBranchId Then

                                        Dim rowTral() As DataRow = tblEmpMultiBranch.Select("EmpId='" & EmpID & "' And BranchId='" & intBranchId & "' And ToDate='1900-01-01 00:00:00'")
                                        If rowTral.Length = 0 Then
                                            Dim rowTra() As DataRow = tblEmpMultiBranch.Select("EmpId='" & EmpID & "' And BranchId='" & intBranchId & "' And ToDate='2100-01-01 00:00:00'")
                                            If rowTra.Length = 0 Then
                                                ' Example: a row ending on day D-1 with no open row
                                                ' skips the branch on day D. A row ending on day D
                                                ' itself still lets the branch run that day, because
                                                ' the comparison is strict.
                                                Dim rowT() As DataRow = tblEmpMultiBranch.Select("EmpId='" & EmpID & "' And BranchId='" & intBranchId & "' And ToDate<'" & CurrentProcessDate.ToString("yyyy-MM-dd") & "'")
                                                If rowT.Length > 0 Then
                                                    Continue For
                                                End If
                                            End If
                                        End If

                                    End If
                                    BranchId = intBranchId
                                    ' Account 232 uses the shifts assigned to the employee for
                                    ' that date. Select with no filter hands every returned row to
                                    ' rowAvailableShifts. If the employee has no rows, the
                                    ' branch's day shift is used instead. Other accounts load the
                                    ' branch's variable pattern once per branch per day.
                                    If vAccountId = 232 Then
                                        Dim dtshift As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd"))
                                        If dtshift Is Nothing Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If
                                        If dtshift.Rows.Count > 0 Then
                                            rowAvailableShifts = dtshift.Select
                                        Else
                                            If GetBranchDayShift(intBranchId, CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                                Return False
                                            End If
                                        End If
                                    Else
                                        If GetVariableByBranch(intBranchId) = False Then
                                            Return False
                                        End If
                                    End If
                                    ' HWFlag and PWDFlag are read once before the loop and pick
                                    ' one of four time-log loaders. Both set to 1 uses
                                    ' GetEmpTimeLogForTra. Only HWFlag 1 uses the FPHW variant,
                                    ' only PWDFlag 1 the FPPWD variant, and neither the FP
                                    ' variant. Any value other than 1 counts as not set.
                                    If HWFlag = 1 Then
                                        If PWDFlag = 1 Then
                                            If GetEmpTimeLogForTra(CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId) = False Then
                                                Return False 'If ReStart one day failed then retirn false;
                                            End If
                                        Else
                                            If GetEmpTimeLogForTraFPHW(CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId) = False Then
                                                Return False 'If ReStart one day failed then retirn false;
                                            End If
                                        End If
                                    Else
                                        If PWDFlag = 1 Then
                                            If GetEmpTimeLogForTraFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId) = False Then
                                                Return False 'If ReStart one day failed then retirn false;
                                            End If
                                        Else
                                            If GetEmpTimeLogForTraFP(CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId) = False Then
                                                Return False 'If ReStart one day failed then retirn false;
                                            End If
                                        End If
                                    End If

                                    ' Runs after the time logs are loaded and before processDate;
                                    ' LeaveStart has no such step.
                                    If CheckTimeRecord(EmpID, CurrentProcessDate.Date, intBranchId) = False Then
                                        Return False 'If ReStart one day failed then retirn false;
                                    End If

                                    processDate(CurrentProcessDate.Date, PWOSflag)
                                    If vAccountId = 249 Then
                                        If objFenrotoDataHalper.DeleteProcessEmployee(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                            If objFenrotoDataHalper.ErrorFlag = True Then
                                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                            End If
                                        End If
                                        blnMarkPending = False
                                    End If
                                Next
                            End If
                            ' A mark is still pending here when the day had manual attendance or
                            ' every branch was skipped, so it is removed before the next day.
                            If blnMarkPending Then
                                If objFenrotoDataHalper.DeleteProcessEmployee(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                End If
                                blnMarkPending = False
                            End If
                        End If
                        ' The date advances only at the end of a handled day. A failing step
                        ' leaves CurrentProcessDate on that day, and the Catch and Finally blocks
                        ' use it to delete that day's mark.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("Restart Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                End While
            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ProcessToDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            Return True
        Catch ex As Exception
            ' Cleared first so the Finally block does not delete the mark a second time.
            blnMarkPending = False
            If vAccountId = 249 Then
                If objFenrotoDataHalper.DeleteProcessEmployee(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        ' A failed delete here throws out of the Catch, so the caller gets that
                        ' exception instead of False, and the error fields below are not set.
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
            End If
            ' Only exceptions reach here; early Return False paths leave vErrorFlag and vErrorLog
            ' unchanged and rely on the failing helper for details.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : ReStart :-EmployeeId='" & EmpID & "' Error :" + ex.Message, Convert.ToString(vAccountId))
            Return False
        Finally
            ' Still True only when a Return False left partway through a day after the mark was
            ' stored. The delete result is not checked here.
            If blnMarkPending Then
                objFenrotoDataHalper.DeleteProcessEmployee(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd"))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reprocesses the range after leave changes, using the same day-and-branch walk as ReStart,
    ''' with these differences. There is no transfer-date start, no manual-attendance check and no
    ''' CheckTimeRecord. The join day itself is skipped. The branch list is refreshed at the top of
    ''' every iteration, and records are cleared with mode 4.
    ''' </summary>
    Public Function LeaveStart(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        Dim blnMarkPending As Boolean = False
        Try
            ' Puts the shared state in leave mode instead of setting ReProFlag.
            LProFlag = 1
            BranchId = vBranchId

            Dim dnCurrentDate As DateTime = DateTime.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)

            EmpID = CLng(EmployeeID)
            If vAccountId = 218 Then
                If BranchId = 37 Then
                    Dim TH As New cls24HoursSimpleProcess(vAccountId)
                    Dim LBoolSHStatus As Boolean = TH.LeaveStart(CULng(EmployeeID), CDate(FromDate), CDate(ToDate), vBranchId)
                    If LBoolSHStatus = False Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            End If
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            Dim PWOSflag As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If PWOSflag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            LastDownloadedTimeStamp = ToDate.ToString("yyyy-MM-dd")
            LastProcessTimeStamp = FromDate.ToString("yyyy-MM-dd")

            ' Here the auxiliary branch lookup runs before the start date is set, and FromDate is
            ' the start with no transfer adjustment.
            If GetEmpAuxBranchDetails(EmpID) = False Then
                Return False
            End If

            If tblEmpMultiBranch.Rows.Count() = 0 Then
                tblDisBrID.Rows.Add(vBranchId)
            End If

            CurrentProcessDate = FromDate.ToString("yyyy-MM-dd")


            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If
            Dim PWDFlag As Integer
            PWDFlag = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWDFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            Dim HWFlag As Integer
            HWFlag = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' Same exclusive end as ReStart: starting at D with ToDate D+2 gives ProcessToDate D+3
            ' and processes three days.
            Dim ProcessToDate As Date = ToDate.Date.AddDays(1)

            If CDate(CurrentProcessDate.Date) <= CDate(ProcessToDate.Date) Then 'enter condition in case of fromdate <= todate

                While Not CurrentProcessDate.Date.Equals(ProcessToDate.Date)
                    ' Runs before the future-date and join-date checks, so it also runs for days
                    ' that are then skipped.
                    If tblEmpMultiBranch.Rows.Count() > 0 Then
                        If GetUniqueBrIDTS(CurrentProcessDate.Date) = False Then
                            Return False
                        End If
                    End If

                    If Not CDate(CurrentProcessDate.Date) > CDate(Now.Date) Then
                        ' The test is strictly greater, so the joining day is not reprocessed
                        ' here, unlike in ReStart.
                        If CDate(CurrentProcessDate.Date) > CDate(DOJDate.Date) Then
                            If vAccountId = 249 Then
                                If objFenrotoDataHalper.StoreProcessEmployee(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    If objFenrotoDataHalper.ErrorFlag = True Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                End If
                                blnMarkPending = True
                            End If
                            ' With no manual-attendance check, every day after joining is cleared
                            ' and rebuilt, with mode 4 passed to the delete step.
                            getProcessedRecords(CurrentProcessDate.Date)
                            If DeleteTRShTRByAttRegId(EmpID, CurrentProcessDate.Date, vBranchId, 4) = False Then
                                Return False
                            End If
                            If objDed.DeductDayCalculation(EmpID, CurrentProcessDate.Date) = False Then
                                Return False
                            End If
                            For Each drBranch As DataRow In tblDisBrID.Rows
                                Dim intBranchId As Integer = Convert.ToInt32(drBranch("BranchId"))

                                ' The filter differs from ReStart. Only rows with ToDate at or
                                ' before 1900-01-01 count as open, and a row ending on or before
                                ' the current day skips the branch. Example: a row ending on day D
                                ' with no open row skips the branch on day D itself.
                                If vBranchId <> intBranchId Then
                                    Dim rowTra() As DataRow = tblEmpMultiBranch.Select("EmpId='" & EmpID & "' And BranchId='" & intBranchId & "' And ToDate<='1900-01-01 00:00:00'")
                                    If rowTra.Length = 0 Then
                                        Dim rowT() As DataRow = tblEmpMultiBranch.Select("EmpId='" & EmpID & "' And BranchId='" & intBranchId & "' And ToDate<='" & CurrentProcessDate.ToString("yyyy-MM-dd") & "'")
                                        If rowT.Length > 0 Then
                                            Continue For
                                        End If
                                    End If
                                End If
                                BranchId = intBranchId
                                If vAccountId = 232 Then
                                    Dim dtshift As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd"))
                                    If dtshift Is Nothing Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If
                                    If dtshift.Rows.Count > 0 Then
                                        rowAvailableShifts = dtshift.Select
                                    Else
                                        If GetBranchDayShift(intBranchId, CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                            Return False
                                        End If
                                    End If
                                Else
                                    If GetVariableByBranch(intBranchId) = False Then
                                        Return False
                                    End If
                                End If
                                If HWFlag = 1 Then
                                    If PWDFlag = 1 Then
                                        If GetEmpTimeLogForTra(CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId) = False Then
                                            Return False 'If ReStart one day failed then retirn false;
                                        End If
                                    Else
                                        If GetEmpTimeLogForTraFPHW(CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId) = False Then
                                            Return False 'If ReStart one day failed then retirn false;
                                        End If
                                    End If
                                Else
                                    If PWDFlag = 1 Then
                                        If GetEmpTimeLogForTraFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId) = False Then
                                            Return False 'If ReStart one day failed then retirn false;
                                        End If
                                    Else
                                        If GetEmpTimeLogForTraFP(CurrentProcessDate.ToString("yyyy-MM-dd"), intBranchId) = False Then
                                            Return False 'If ReStart one day failed then retirn false;
                                        End If
                                    End If
                                End If
                                ' processDate follows the time-log load directly, with no
                                ' CheckTimeRecord step.
                                processDate(CurrentProcessDate.Date, PWOSflag)
                                If vAccountId = 249 Then
                                    If objFenrotoDataHalper.DeleteProcessEmployee(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                        If objFenrotoDataHalper.ErrorFlag = True Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If
                                    End If
                                    blnMarkPending = False
                                End If
                            Next
                        End If
                        ' Advancing only here leaves CurrentProcessDate on the failing day, so the
                        ' Catch and Finally cleanup target that day's mark.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("Leave Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                End While

            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ProcessToDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            Return True
        Catch ex As Exception
            ' Same cleanup order as ReStart: the flag is cleared so Finally does not repeat the
            ' delete. A failed delete throws out of the Catch instead of returning False.
            blnMarkPending = False
            If vAccountId = 249 Then
                If objFenrotoDataHalper.DeleteProcessEmployee(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
            End If
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : LeaveStart :-EmployeeId='" & EmpID & "' Error :" + ex.Message, Convert.ToString(vAccountId))
            Return False
        Finally
            ' Deletes the mark for CurrentProcessDate whenever one is still flagged on exit,
            ' including after an early Return False; the result is not checked.
            If blnMarkPending Then
                objFenrotoDataHalper.DeleteProcessEmployee(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd"))
            End If
        End Try
    End Function

#End Region
End Class
