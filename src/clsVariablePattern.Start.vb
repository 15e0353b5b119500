' Runs attendance processing for one employee up to a requested date, resuming from the branch's
' last processed day or from the employee's transfer date. Accounts 232 and 218 (branch 37 only)
' hand the whole run to other processors. Otherwise it loads settings through objFenrotoDataHalper
' and the class's Get* methods, which fill shared class state such as LastProcessTimeStamp,
' TRDate, DOJDate, tblShifts and rowAvailableShifts for the later steps. It then reprocesses the
' last processed day, plus the day before when any shift is flagged PlusDay, with
' ProcessLastProcessDate. Next it walks forward one day at a time with processDate up to procdate,
' loading each day's shift rows and time log first. Most failures return False with vErrorFlag and
' vErrorLog set, and for account 249 a stored process-employee entry is removed on every exit.
#Region " Imports "
Imports System.Data
Imports TimeManager.LeaveManagement
Imports TimeManager.Leaves
Imports TimeManager.Notifications
Imports TimeManager.BusinessLogic
Imports TimeManager.ShiftPatterns
Imports TimeManager.BusinessLogic.ShiftProcessLogs
#End Region

Partial Public Class clsVariablePattern

    ''' <summary>
    ''' Returns True only when every day in range was handled. An early exit or a caught exception
    ''' returns False, so callers should read vErrorFlag and vErrorLog for the reason. The catch-up
    ''' and main loops both use CurrentProcessDate as a class member, so it is left pointing past
    ''' the last day handled.
    ''' </summary>
    Public Function Start(ByVal EmployeeID As ULong, ByVal procdate As Date, ByVal vBranchId As Integer) As Boolean
        ' Tracks whether the account-249 process-employee entry still has to be deleted, so the
        ' Finally block can remove it after any early Return False.
        Dim ProcessEntryPending As Boolean = False
        Try
            BranchId = vBranchId
            ' 1900-01-01 serves as the "never set" marker for the download and process timestamps
            ' and for TRDate. Parsing with the invariant culture makes the string read the same
            ' way on any machine.
            Dim DefaultDate As Date = Date.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)
            EmpID = EmployeeID

            ' For account 249 the flag is raised before the store call, so cleanup is attempted
            ' even if storing fails. A False result without ErrorFlag set is ignored and
            ' processing continues.
            If vAccountId = 249 Then
                ProcessEntryPending = True
                If Not objFenrotoDataHalper.StoreProcessEmployee(EmployeeID, procdate.ToString("yyyy-MM-dd")) Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
            End If
            ' Only branch 37 of account 218 is delegated to cls24HoursSimpleProcess. Other
            ' branches of that account fall through to the normal flow below.
            If vAccountId = 218 Then
                If BranchId = 37 Then
                    Dim clsShiftProcess As New cls24HoursSimpleProcess(vAccountId)
                    If Not clsShiftProcess.Start(EmployeeID, procdate, vBranchId) Then
                        Return False
                    End If
                    Return True
                End If
            End If
            ' Account 232 passes procdate as both ends of the range to ReStart and never reaches
            ' the day loops below.
            If vAccountId = 232 Then
                If ReStart(EmployeeID, procdate, procdate, vBranchId) = False Then
                    Return False
                End If

                Return True
            End If
            ' A numeric comparison with Nothing in VB is a comparison with zero. A zero count is
            ' therefore treated as a failure only when the helper's ErrorFlag is set, and is
            ' otherwise accepted. The same pattern guards BranchPWOS, PWDApprove and HWApprove
            ' below.
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' This branch flag is passed unchanged to every ProcessLastProcessDate and processDate
            ' call in this run.
            Dim BranchPWOS As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If BranchPWOS = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' Both timestamp loads must run before the comparison below, which reads
            ' LastDownloadedTimeStamp and LastProcessTimeStamp from class state.
            If Not GetBranchLastDownloadTimeStamp(BranchId) Then
                Return False
            End If
            If Not GetBranchLastProcessTimeStamp(BranchId) Then
                Return False
            End If
            ' The two approval values chosen here decide which of the four time-log loaders each
            ' processed day uses.
            Dim PWDApprove As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWDApprove = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim HWApprove As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWApprove = Nothing Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' There is nothing to do when no download has ever happened or when processing already
            ' matches the latest download. The run returns False without setting an error. For
            ' account 249 the Finally block still removes the entry.
            If LastDownloadedTimeStamp.Date.Equals(DefaultDate) Or LastDownloadedTimeStamp = LastProcessTimeStamp Then
                Return False
            End If

            ' GetEmpDOJ must succeed before the loops, because every loop skips days earlier than
            ' DOJDate.
            If Not GetEmpDOJ(EmpID) Then
                Return False
            End If

            ' No previous processing exists. The start day comes from CurrentProcessDate as the
            ' class holds it after GetBranchCreatedTS runs, and that call's result is not checked.
            If LastProcessTimeStamp.Date.Equals(DefaultDate) Then
                GetBranchCreatedTS(BranchId)

                ' GetEmpTransferDetails leaves TRDate in class state, and the next lines read it.
                If Not GetEmpTransferDetails(EmpID, BranchId, CurrentProcessDate, procdate) Then
                    Return False
                End If

                ' A real transfer date replaces the start day. When TRDate is still the 1900
                ' marker, CurrentProcessDate keeps its earlier value.
                If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                    CurrentProcessDate = TRDate
                End If
            Else

                If Not GetEmpTransferDetails(EmpID, BranchId, LastProcessTimeStamp.Date, procdate) Then
                    Return False
                End If

                ' No transfer date was found, so the branch's last processed day is re-run before
                ' moving forward.
                If TRDate.Date.Equals(DefaultDate.Date) Then
                    ' A shift flagged PlusDay can run into the next day. When tblShifts holds one,
                    ' both the day before the last processed day and that day itself are
                    ' reprocessed. If the last processed day is D, the loop runs D-1 and D and
                    ' stops on reaching D+1.
                    Dim DR() As DataRow = tblShifts.Select("PlusDay='1'")
                    If DR.Length > 0 Then
                        Dim PreLastProcessdate As Date = LastProcessTimeStamp.Date.AddDays(-1)
                        Dim ToDate As Date = LastProcessTimeStamp.Date.AddDays(1)

                        While Not PreLastProcessdate.Date.Equals(ToDate.Date)
                            ' A day later than today aborts the whole run through the exception
                            ' below, while days before DOJDate are silently skipped.
                            If Not PreLastProcessdate.Date > Now.Date Then
                                If Not PreLastProcessdate.Date < DOJDate.Date Then

                                    Dim dt As DataTable = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, PreLastProcessdate.ToString("yyyy-MM-dd"))
                                    If dt Is Nothing Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If

                                    ' A day that already has a manual attendance row is left
                                    ' untouched, and only days without one get shifts and logs
                                    ' loaded and reprocessed.
                                    If dt.Rows.Count = 0 Then
                                        ' For account 232 the shift comes from the employee's own
                                        ' shift rows for that date, falling back to the branch day
                                        ' shift when none exist. Other accounts load the branch's
                                        ' variable shifts. In both cases the shift must be in
                                        ' place before the time log is read.
                                        If vAccountId = 232 Then
                                            Dim dt1 As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, PreLastProcessdate.ToString("yyyy-MM-dd"))
                                            If dt1 Is Nothing Then
                                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                            End If
                                            If dt1.Rows.Count > 0 Then
                                                rowAvailableShifts = dt1.Select()
                                            Else
                                                If Not GetBranchDayShift(BranchId, PreLastProcessdate.ToString("yyyy-MM-dd")) Then
                                                    Return False
                                                End If
                                            End If
                                        Else
                                            If Not GetVariableByBranch(BranchId) Then
                                                Return False
                                            End If
                                        End If

                                        ' Only a value of exactly 1 counts as approved. Both 1
                                        ' uses GetEmployeeTimeLog, HWApprove alone uses
                                        ' GetEmployeeTimeLogFPHW, PWDApprove alone uses
                                        ' GetEmployeeTimeLogFPPWD, and neither uses
                                        ' GetEmployeeTimeLogFP.
                                        If HWApprove = 1 Then
                                            If PWDApprove = 1 Then
                                                If Not GetEmployeeTimeLog(PreLastProcessdate.ToString("yyyy-MM-dd")) Then
                                                    Return False
                                                End If
                                            Else
                                                If Not GetEmployeeTimeLogFPHW(PreLastProcessdate.ToString("yyyy-MM-dd")) Then
                                                    Return False
                                                End If
                                            End If
                                        Else
                                            If PWDApprove = 1 Then
                                                If Not GetEmployeeTimeLogFPPWD(PreLastProcessdate.ToString("yyyy-MM-dd")) Then
                                                    Return False
                                                End If
                                            Else
                                                If Not GetEmployeeTimeLogFP(PreLastProcessdate.ToString("yyyy-MM-dd")) Then
                                                    Return False
                                                End If
                                            End If
                                        End If
                                        ' Catch-up days go through ProcessLastProcessDate, while
                                        ' the forward loop further down uses processDate instead.
                                        ProcessLastProcessDate(PreLastProcessdate.Date, BranchPWOS)
                                    End If
                                End If
                            Else
                                Throw New Exception("Start Transfer Date is 1900 and Plus Day Shift :- EmpId :" & EmpID & " From Date: " & PreLastProcessdate.Date & " ToDate: " & ToDate.Date & " PreLastProcessdate is Greater then currentdate")
                            End If
                            ' Stepping with .Date drops any time part, so the loop's Equals test
                            ' against ToDate can match exactly.
                            PreLastProcessdate = PreLastProcessdate.Date.AddDays(1)
                        End While
                    Else
                        ' Without PlusDay shifts, only the last processed day itself is re-run,
                        ' under the same today, DOJDate and manual-attendance checks.
                        If Not LastProcessTimeStamp.Date > Now.Date Then
                            If Not LastProcessTimeStamp.Date < DOJDate.Date Then

                                Dim dt As DataTable = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, LastProcessTimeStamp.ToString("yyyy-MM-dd"))
                                If dt Is Nothing Then
                                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                End If

                                If dt.Rows.Count = 0 Then
                                    If vAccountId = 232 Then
                                        Dim dt1 As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, LastProcessTimeStamp.ToString("yyyy-MM-dd"))
                                        If dt1 Is Nothing Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If

                                        If dt1.Rows.Count > 0 Then
                                            rowAvailableShifts = dt1.Select()
                                        Else
                                            If Not GetBranchDayShift(BranchId, LastProcessTimeStamp.ToString("yyyy-MM-dd")) Then
                                                Return False
                                            End If
                                        End If
                                    Else
                                        If Not GetVariableByBranch(BranchId) Then
                                            Return False
                                        End If
                                    End If

                                    If HWApprove = 1 Then
                                        If PWDApprove = 1 Then
                                            If Not GetEmployeeTimeLog(LastProcessTimeStamp.ToString("yyyy-MM-dd")) Then
                                                Return False
                                            End If
                                        Else
                                            If Not GetEmployeeTimeLogFPHW(LastProcessTimeStamp.ToString("yyyy-MM-dd")) Then
                                                Return False
                                            End If
                                        End If
                                    Else
                                        If PWDApprove = 1 Then
                                            If Not GetEmployeeTimeLogFPPWD(LastProcessTimeStamp.ToString("yyyy-MM-dd")) Then
                                                Return False
                                            End If
                                        Else
                                            If Not GetEmployeeTimeLogFP(LastProcessTimeStamp.ToString("yyyy-MM-dd")) Then
                                                Return False
                                            End If
                                        End If
                                    End If
                                    ProcessLastProcessDate(LastProcessTimeStamp.Date, BranchPWOS)
                                End If
                            End If
                        Else
                            Throw New Exception("Start Transfer Date is 1900 :- EmpId :" & EmpID & " From Date: " & LastProcessTimeStamp.Date & "  LastProcessTimeStamp is Greater then currentdate")
                        End If
                    End If
                    ' Forward processing resumes on the day after the last processed day, whether
                    ' or not that day was actually re-run.
                    CurrentProcessDate = LastProcessTimeStamp.Date.AddDays(1)
                Else

                    ' When the transfer happened after the last processed day, nothing before
                    ' TRDate is reprocessed and the run starts on the transfer date itself.
                    If LastProcessTimeStamp.Date < TRDate.Date Then
                        CurrentProcessDate = TRDate
                    Else
                        ' The transfer date is on or before the last processed day, so the same
                        ' PlusDay reprocessing applies. Days before TRDate are additionally
                        ' skipped.
                        Dim DR() As DataRow = tblShifts.Select("PlusDay='1'")
                        If DR.Length > 0 Then
                            Dim PreLastProcessdate As Date = LastProcessTimeStamp.Date.AddDays(-1)
                            Dim ToDate As Date = LastProcessTimeStamp.Date.AddDays(1)

                            While Not PreLastProcessdate.Date.Equals(ToDate.Date)
                                If Not PreLastProcessdate.Date > Now.Date Then
                                    ' This test compares full date-time values, unlike the .Date
                                    ' comparisons around it, so a time part on TRDate affects
                                    ' whether its own day is skipped.
                                    If Not PreLastProcessdate < TRDate Then
                                        If Not PreLastProcessdate.Date < DOJDate.Date Then

                                            Dim dt As DataTable = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, PreLastProcessdate.ToString("yyyy-MM-dd"))
                                            If dt Is Nothing Then
                                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                            End If

                                            If dt.Rows.Count = 0 Then
                                                If vAccountId = 232 Then
                                                    Dim dt1 As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, PreLastProcessdate.ToString("yyyy-MM-dd"))
                                                    If dt1 Is Nothing Then
                                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                    End If

                                                    If dt1.Rows.Count > 0 Then
                                                        rowAvailableShifts = dt1.Select()
                                                    Else
                                                        If Not GetBranchDayShift(BranchId, PreLastProcessdate.ToString("yyyy-MM-dd")) Then
                                                            Return False
                                                        End If
                                                    End If
                                                Else
                                                    If Not GetVariableByBranch(BranchId) Then
                                                        Return False
                                                    End If
                                                End If

                                                If HWApprove = 1 Then
                                                    If PWDApprove = 1 Then
                                                        If Not GetEmployeeTimeLog(PreLastProcessdate.ToString("yyyy-MM-dd")) Then
                                                            Return False
                                                        End If
                                                    Else
                                                        If Not GetEmployeeTimeLogFPHW(PreLastProcessdate.ToString("yyyy-MM-dd")) Then
                                                            Return False
                                                        End If
                                                    End If
                                                Else
                                                    If PWDApprove = 1 Then
                                                        If Not GetEmployeeTimeLogFPPWD(PreLastProcessdate.ToString("yyyy-MM-dd")) Then
                                                            Return False
                                                        End If
                                                    Else
                                                        If Not GetEmployeeTimeLogFP(PreLastProcessdate.ToString("yyyy-MM-dd")) Then
                                                            Return False
                                                        End If
                                                    End If
                                                End If
                                                ProcessLastProcessDate(PreLastProcessdate.Date, BranchPWOS)
                                            End If
                                        End If
                                    End If
                                Else
                                    Throw New Exception("Start Transfer Date is Available and Plus Day Shift :- EmpId :" & EmpID & " From Date: " & PreLastProcessdate.Date & " ToDate: " & ToDate.Date & " PreLastProcessdate is Greater then currentdate")
                                End If
                                PreLastProcessdate = PreLastProcessdate.Date.AddDays(1)
                            End While
                        Else
                            ' This is the single-day case with a transfer date. The last processed
                            ' day is re-run only if it is not after today and not before TRDate or
                            ' DOJDate.
                            If Not LastProcessTimeStamp.Date > Now.Date Then
                                If Not LastProcessTimeStamp.Date < TRDate.Date Then
                                    If Not LastProcessTimeStamp.Date < DOJDate.Date Then

                                        Dim dt As DataTable = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, LastProcessTimeStamp.ToString("yyyy-MM-dd"))
                                        If dt Is Nothing Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        End If

                                        If dt.Rows.Count = 0 Then
                                            If vAccountId = 232 Then
                                                Dim dt1 As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, LastProcessTimeStamp.ToString("yyyy-MM-dd"))
                                                If dt1 Is Nothing Then
                                                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                                End If
                                                If dt1.Rows.Count > 0 Then
                                                    rowAvailableShifts = dt1.Select()
                                                Else
                                                    If Not GetBranchDayShift(BranchId, LastProcessTimeStamp.ToString("yyyy-MM-dd")) Then
                                                        Return False
                                                    End If
                                                End If
                                            Else
                                                If Not GetVariableByBranch(BranchId) Then
                                                    Return False
                                                End If
                                            End If

                                            If HWApprove = 1 Then
                                                If PWDApprove = 1 Then
                                                    If Not GetEmployeeTimeLog(LastProcessTimeStamp.ToString("yyyy-MM-dd")) Then
                                                        Return False
                                                    End If
                                                Else
                                                    If Not GetEmployeeTimeLogFPHW(LastProcessTimeStamp.ToString("yyyy-MM-dd")) Then
                                                        Return False
                                                    End If
                                                End If
                                            Else
                                                If PWDApprove = 1 Then
                                                    If Not GetEmployeeTimeLogFPPWD(LastProcessTimeStamp.ToString("yyyy-MM-dd")) Then
                                                        Return False
                                                    End If
                                                Else
                                                    If Not GetEmployeeTimeLogFP(LastProcessTimeStamp.ToString("yyyy-MM-dd")) Then
                                                        Return False
                                                    End If
                                                End If
                                            End If
                                            ProcessLastProcessDate(LastProcessTimeStamp.Date, BranchPWOS)
                                        End If
                                    End If
                                End If
                            Else
                                Throw New Exception("Start Transfer Date is Available :- EmpId :" & EmpID & " From Date: " & LastProcessTimeStamp.Date & "  LastProcessTimeStamp is Greater then currentdate")
                            End If
                        End If
                        ' As in the no-transfer path, forward processing starts the day after the
                        ' last processed day.
                        CurrentProcessDate = LastProcessTimeStamp.Date.AddDays(1)
                    End If
                End If
            End If

            ' The upper bound is exclusive, so procdate itself is included. With procdate D the
            ' loop stops on reaching D+1.
            Dim ToDate1 As Date = procdate.Date.AddDays(1)
            ' The loop below ends only when the date equals ToDate1 exactly, so a start past the
            ' bound is rejected first. A start of D+1 for procdate D runs no days and returns
            ' True, while a start of D+2 throws.
            If Not CurrentProcessDate.Date > ToDate1.Date Then

                While Not CurrentProcessDate.Date.Equals(ToDate1.Date)
                    ' Any day after today throws and aborts the remaining days. Days before
                    ' DOJDate and days that have manual attendance are skipped without processing.
                    If Not CurrentProcessDate.Date > Now.Date Then
                        If Not CurrentProcessDate.Date < DOJDate.Date Then

                            Dim dt As DataTable = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd"))
                            If dt Is Nothing Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                            If dt.Rows.Count = 0 Then
                                ' Each day reloads its shift rows before its time log, because the
                                ' class's shift state is replaced for every day processed.
                                If vAccountId = 232 Then
                                    Dim dt1 As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd"))
                                    If dt1 Is Nothing Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    End If

                                    If dt1.Rows.Count > 0 Then
                                        rowAvailableShifts = dt1.Select()
                                    Else
                                        If Not GetBranchDayShift(BranchId, CurrentProcessDate.ToString("yyyy-MM-dd")) Then
                                            Return False
                                        End If
                                    End If
                                Else
                                    If Not GetVariableByBranch(BranchId) Then
                                        Return False
                                    End If
                                End If

                                If HWApprove = 1 Then
                                    If PWDApprove = 1 Then
                                        If Not GetEmployeeTimeLog(CurrentProcessDate.ToString("yyyy-MM-dd")) Then
                                            Return False
                                        End If
                                    Else
                                        If Not GetEmployeeTimeLogFPHW(CurrentProcessDate.ToString("yyyy-MM-dd")) Then
                                            Return False
                                        End If
                                    End If
                                Else
                                    If PWDApprove = 1 Then
                                        If Not GetEmployeeTimeLogFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd")) Then
                                            Return False
                                        End If
                                    Else
                                        If Not GetEmployeeTimeLogFP(CurrentProcessDate.ToString("yyyy-MM-dd")) Then
                                            Return False
                                        End If
                                    End If
                                End If
                                ' New days use processDate, while catch-up days above use
                                ' ProcessLastProcessDate.
                                processDate(CurrentProcessDate.Date, BranchPWOS)
                            End If
                        End If
                    Else
                        Throw New Exception("Start Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                    CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                End While
            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate1.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            ' The flag is cleared before deleting, so the Finally block does not delete the
            ' account-249 entry a second time.
            If vAccountId = 249 Then
                ProcessEntryPending = False
                If Not objFenrotoDataHalper.DeleteProcessEmployee(EmployeeID, procdate.ToString("yyyy-MM-dd")) Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' Cleanup in the Catch block throws when the delete reports an error. That new
            ' exception leaves Start instead of returning False, although the Finally block still
            ' runs.
            If vAccountId = 249 Then
                ProcessEntryPending = False
                If Not objFenrotoDataHalper.DeleteProcessEmployee(EmployeeID, procdate.ToString("yyyy-MM-dd")) Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If
            End If
            ' Error details are kept on the instance and logged through objerr with the account id
            ' as text, so the caller sees only the False result.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("Variable Class : Function : Start :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        Finally
            ' Early False returns for account 249 also remove the process-employee entry.
            If ProcessEntryPending Then
                ProcessEntryPending = False
                If Not objFenrotoDataHalper.DeleteProcessEmployee(EmployeeID, procdate.ToString("yyyy-MM-dd")) Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        ' A failed delete here is recorded in the error fields rather than thrown,
                        ' so Start still returns the result already chosen.
                        vErrorFlag = True
                        vErrorLog = objFenrotoDataHalper.ErrorLog
                    End If
                End If
            End If
        End Try

    End Function

End Class
