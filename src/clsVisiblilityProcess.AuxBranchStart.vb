' Three entry points that each run day-by-day attendance processing for one employee at one
' branch. They work through class-level state (BranchId, EmpID, CurrentProcessDate, DOJDate,
' TRDate, LastProcessTimeStamp, LastDownloadedTimeStamp, vErrorFlag and vErrorLog) that the helper
' calls read and fill. Each entry point first loads the ignore count, the branch variables, the
' join date and two approval statuses; those two statuses pick one of four time-log loaders for
' every day processed. AuxBranchStart and StartMultiDevice work out their start date from branch
' timestamps and transfer details, and they stop early when nothing new has been downloaded;
' AddStart takes an explicit date range. Each function returns False on a failed step, and a
' caught exception is recorded in vErrorFlag/vErrorLog and passed to objerr.
Imports System.Globalization
Imports TimeManager.AttendanceProcess.CalculateAttendance
Imports TimeManager.LeaveProcess.clsLeaveProcess
Imports TimeManager.TimeData
Imports TimeManager.AttendanceProcess.ApplyWHrules


Partial Public Class clsVisiblilityProcess

#Region "Variable_Decleration"

#End Region


    ''' <summary>
    ''' Returns True once every day up to ProcDate has been processed. It returns False when a
    ''' prerequisite lookup fails, when there is nothing new to process, or when an exception is
    ''' caught. The function first re-runs the days around the last processed day and then processes
    ''' every day from CurrentProcessDate through ProcDate.
    ''' </summary>
    Public Function AuxBranchStart(ByVal EmployeeID As ULong, ByVal ProcDate As Date, ByVal DUID As Integer, ByVal vBranchId As Integer) As Boolean
        Try
            ' AuxLog is set before any other step and is never reset here, so it stays 1 after the
            ' function returns, whatever the outcome.
            AuxLog = 1
            BranchId = vBranchId
            ' 1900-01-01 is the sentinel date for "no value" throughout the function. Parsing with
            ' the invariant culture makes "1/1/1900" read as January 1 whatever the machine
            ' culture is.
            Dim RecentDate As Date = Date.Parse("1/1/1900", CultureInfo.InvariantCulture)
            Dim RecentTimeStamp As Date
            EmpID = EmployeeID

            ' A zero result is ambiguous because it can be a real count or a failed lookup. Only
            ' ErrorFlag tells the two apart, and the same pattern is repeated for the approval
            ' statuses below.
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' Both timestamp loads must succeed before the comparison below, which reads
            ' LastDownloadedTimeStamp and LastProcessTimeStamp.
            If GetBranchLastDownloadTimeStamp(BranchId) = False Then
                Return False
            End If
            If GetBranchLastProcessTimeStamp(BranchId) = False Then
                Return False
            End If
            ' Stops without throwing when the branch has never downloaded (date 1900-01-01) or
            ' when its last download equals its last process timestamp, which means there is
            ' nothing new to process. Or evaluates both sides, and either one being true is enough
            ' to stop.
            If LastDownloadedTimeStamp.Date.Equals(RecentDate) Or LastDownloadedTimeStamp = LastProcessTimeStamp Then
                Return False
            End If
            ' The branch variables and DOJDate must be loaded here, because every per-day step
            ' below skips days that fall before DOJDate.
            If GetVariableByBranch(BranchId) = False Then
                Return False
            End If
            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If

            ' HWapprovestatus and FPPwdApprovalStatus are compared only with 1. Any other value,
            ' including a zero that is not flagged as an error, takes the "not 1" branch of the
            ' loader choice.
            Dim FPPwdApprovalStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If FPPwdApprovalStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim HWapprovestatus As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWapprovestatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            '-------Process for Rehire Aux Branch Transfer-------
            If LastProcessTimeStamp.Date.Equals(RecentDate) Then
                ' When LastProcessTimeStamp is 1900-01-01, the branch has never been processed.
                ' The branch creation timestamp is loaded first, and then the transfer details are
                ' looked up starting from CurrentProcessDate.
                GetBranchCreatedTS(BranchId)
                If GetEmpTransferDetails(EmpID, BranchId, CurrentProcessDate, ProcDate) = False Then
                    Return False
                End If
                ' A real transfer date (anything other than 1900-01-01) becomes the first day of
                ' the main loop; otherwise CurrentProcessDate keeps its current value.
                If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                    CurrentProcessDate = TRDate
                End If
            Else
                'CASE 1-Leftbranch,Aux branch and Rehire on AUx branch(Rehire Date is 1900)
                If GetEmpTransferDetails(EmpID, BranchId, LastProcessTimeStamp.Date, ProcDate) = False Then
                    Return False
                End If
                ' Case 1 applies when no transfer date was found. The days around the last
                ' processed day are re-run against this branch before the main loop continues from
                ' the day after.
                If TRDate.Date.Equals(RecentDate.Date) Then
                    Dim DtPlusDayShifts() As DataRow
                    ' If any shift in tblShifts has PlusDay='1', the day before the last processed
                    ' day is re-run as well as that day itself. Otherwise only the last processed
                    ' day is re-run.
                    DtPlusDayShifts = tblShifts.Select("PlusDay='1'")
                    If DtPlusDayShifts.Length > 0 Then
                        ' Worked example: if the last processed day is D, FromDate starts at D-1
                        ' and ToDate is D+1. The loop stops on equality, so it processes D-1 and
                        ' D, which is two days.
                        Dim FromDate As Date = LastProcessTimeStamp.Date.AddDays(-1)
                        Dim ToDate As Date = LastProcessTimeStamp.Date.AddDays(1)
                        ' The loop ends only when FromDate equals ToDate exactly. It relies on
                        ' one-day steps, and the throw below handles days that lie in the future.
                        While (Not FromDate.Date.Equals(ToDate.Date))
                            ' A day after today raises an exception instead of being skipped,
                            ' which aborts the whole run through the Catch block.
                            If FromDate.Date <= Now.Date Then
                                If FromDate.Date >= DOJDate.Date Then
                                    ' A result of 1900-01-01 00:00:00 means either that no earlier
                                    ' record exists or that the lookup failed, and vErrorFlag
                                    ' separates the two. When no record exists and no error is
                                    ' flagged, that value is passed on to the loader.
                                    Dim PreEmpTime As Date = GetEmpLastTimeRecord(EmpID, FromDate.Date)
                                    If PreEmpTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                                        If vErrorFlag = True Then
                                            Throw New Exception(vErrorLog)
                                        End If
                                    End If

                                    ' Loader choice: both statuses 1 uses
                                    ' GetTimeLogForAxBranchLastTR; only HWapprovestatus 1 uses the
                                    ' FPHW variant; only FPPwdApprovalStatus 1 uses the FPPWD
                                    ' variant; neither 1 uses the FP variant. The same mapping is
                                    ' repeated in every block below.
                                    If HWapprovestatus = 1 Then
                                        If FPPwdApprovalStatus = 1 Then
                                            If GetTimeLogForAxBranchLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                Return False
                                            End If
                                        Else
                                            If GetTimeLogForAxBranchFPHWLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                Return False
                                            End If
                                        End If
                                    Else
                                        If FPPwdApprovalStatus = 1 Then
                                            If GetTimeLogForAxBranchFPPWDLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                Return False
                                            End If
                                        Else
                                            If GetTimeLogForAxBranchFPLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                Return False
                                            End If
                                        End If
                                    End If
                                    ' For a re-run day, CheckTimeRecord must pass before
                                    ' ProcessLastProcessDate, and a failed check ends the whole
                                    ' function with False.
                                    If CheckTimeRecord(EmpID, FromDate.Date, BranchId) = False Then Return False
                                    ProcessLastProcessDate(FromDate.Date)
                                End If
                                ' The date advances even for days skipped because they fall before
                                ' DOJDate, so the loop still reaches ToDate.
                                FromDate = FromDate.Date.AddDays(1)
                            Else
                                ' This message names the case (no transfer date, plus-day shift)
                                ' and the window, so the log shows which branch of the logic
                                ' raised it.
                                Throw New Exception("AuxBranch Transfer Date is 1900 and Plus Day Shift :- EmpId :" & EmpID & " From Date: " & FromDate.Date & " ToDate: " & ToDate.Date & " PreLastProcessdate is Greater then currentdate")
                            End If
                        End While


                    Else
                        ' Without plus-day shifts, only the last processed day itself is re-run,
                        ' under the same future-date and join-date guards.
                        If LastProcessTimeStamp.Date <= Now.Date Then
                            If LastProcessTimeStamp.Date >= DOJDate.Date Then
                                Dim PreEmpTime As Date = GetEmpLastTimeRecord(EmpID, LastProcessTimeStamp.Date)
                                If PreEmpTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                                    If vErrorFlag = True Then
                                        Throw New Exception(vErrorLog)
                                    End If
                                End If
                                If HWapprovestatus = 1 Then
                                    If FPPwdApprovalStatus = 1 Then
                                        If GetTimeLogForAxBranchLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                            Return False
                                        End If
                                    Else
                                        If GetTimeLogForAxBranchFPHWLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                            Return False
                                        End If
                                    End If
                                Else
                                    If FPPwdApprovalStatus = 1 Then
                                        If GetTimeLogForAxBranchFPPWDLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                            Return False
                                        End If
                                    Else
                                        If GetTimeLogForAxBranchFPLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                            Return False
                                        End If
                                    End If
                                End If
                                If CheckTimeRecord(EmpID, LastProcessTimeStamp.Date, BranchId) = False Then Return False
                                ProcessLastProcessDate(LastProcessTimeStamp.Date)
                            End If
                        Else
                            ' Reached only when the last processed day lies after today.
                            Throw New Exception("AuxBranch Transfer Date is 1900 :- EmpId :" & EmpID & " From Date: " & LastProcessTimeStamp.Date & "  LastProcessTimeStamp is Greater then currentdate")
                        End If
                    End If

                    ' The main loop resumes the day after the last processed day, because that day
                    ' and possibly the one before it were just re-run.
                    CurrentProcessDate = LastProcessTimeStamp.Date.AddDays(1)
                Else
                    'CASE 2-
                    'Leftbranch, Aux Branch and Rehire branch(Rehire Date is Available)
                    'NewEnrollment,ReHire,leftbranch first day on aux branch but left branch and rehire branch are different(Rehire date available)
                    If LastProcessTimeStamp.Date < TRDate.Date Then
                        CurrentProcessDate = TRDate
                    Else
                        Dim DtPlusDayShifts() As DataRow
                        DtPlusDayShifts = tblShifts.Select("PlusDay='1'")
                        ' Same window as in case 1 (D-1 and D when plus-day shifts exist), except
                        ' that days before TRDate are also skipped.
                        If DtPlusDayShifts.Length > 0 Then
                            Dim FromDate As Date = LastProcessTimeStamp.Date.AddDays(-1)
                            Dim ToDate As Date = LastProcessTimeStamp.Date.AddDays(1)
                            While (Not FromDate.Date.Equals(ToDate.Date))
                                If FromDate.Date <= Now.Date Then
                                    ' Example: with the last processed day D and TRDate equal to
                                    ' D, the window {D-1, D} re-runs only D, because D-1 falls
                                    ' before the transfer.
                                    If FromDate.Date >= TRDate.Date Then
                                        If FromDate.Date >= DOJDate.Date Then
                                            Dim PreEmpTime As Date = GetEmpLastTimeRecord(EmpID, FromDate.Date)
                                            If PreEmpTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                                                If vErrorFlag = True Then
                                                    Throw New Exception(vErrorLog)
                                                End If
                                            End If

                                            If HWapprovestatus = 1 Then
                                                If FPPwdApprovalStatus = 1 Then
                                                    If GetTimeLogForAxBranchLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                        Return False
                                                    End If
                                                Else
                                                    If GetTimeLogForAxBranchFPHWLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                        Return False
                                                    End If
                                                End If
                                            Else
                                                If FPPwdApprovalStatus = 1 Then
                                                    If GetTimeLogForAxBranchFPPWDLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                        Return False
                                                    End If
                                                Else
                                                    If GetTimeLogForAxBranchFPLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                        Return False
                                                    End If
                                                End If
                                            End If
                                            If CheckTimeRecord(EmpID, FromDate.Date, BranchId) = False Then Return False
                                            ProcessLastProcessDate(FromDate.Date)

                                        End If
                                    End If

                                    ' Skipped days (before TRDate or DOJDate) still advance
                                    ' FromDate so the loop can end.
                                    FromDate = FromDate.Date.AddDays(1)
                                Else
                                    Throw New Exception("AuxBranch Transfer Date is available and Plus Day Shift :- EmpId :" & EmpID & " From Date: " & FromDate.Date & " ToDate: " & ToDate.Date & " PreLastProcessdate is Greater then currentdate")
                                End If
                            End While


                        Else
                            If LastProcessTimeStamp.Date <= Now.Date Then
                                ' The last processed day is re-run only if it falls on or after
                                ' both TRDate and DOJDate; otherwise nothing is re-run and the
                                ' main loop still starts the next day.
                                If LastProcessTimeStamp.Date >= TRDate.Date Then
                                    If LastProcessTimeStamp.Date >= DOJDate.Date Then
                                        Dim PreEmpTime As Date = GetEmpLastTimeRecord(EmpID, LastProcessTimeStamp.Date)
                                        If PreEmpTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                                            If vErrorFlag = True Then
                                                Throw New Exception(vErrorLog)
                                            End If
                                        End If
                                        If HWapprovestatus = 1 Then
                                            If FPPwdApprovalStatus = 1 Then
                                                If GetTimeLogForAxBranchLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                    Return False
                                                End If
                                            Else
                                                If GetTimeLogForAxBranchFPHWLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                    Return False
                                                End If
                                            End If
                                        Else
                                            If FPPwdApprovalStatus = 1 Then
                                                If GetTimeLogForAxBranchFPPWDLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                    Return False
                                                End If
                                            Else
                                                If GetTimeLogForAxBranchFPLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                                    Return False
                                                End If
                                            End If
                                        End If
                                        If CheckTimeRecord(EmpID, LastProcessTimeStamp.Date, BranchId) = False Then Return False
                                        ProcessLastProcessDate(LastProcessTimeStamp.Date)
                                    End If

                                End If
                            Else
                                ' Reached only when the last processed day lies after today.
                                Throw New Exception("AuxBranch Transfer Date is available :- EmpId :" & EmpID & " From Date: " & LastProcessTimeStamp.Date & "  LastProcessTimeStamp is Greater then currentdate")
                            End If
                        End If

                        ' The main loop starts the day after the last processed day, as in case 1.
                        CurrentProcessDate = LastProcessTimeStamp.Date.AddDays(1)
                    End If

                End If
            End If
            '-------Process for Rehire Aux Branch Transfer-------

            '-------Process for Aux Branch Transfer-------
            Dim ToProcessDate As Date = ProcDate.Date.AddDays(1)
            ' ToProcessDate is an exclusive end (ProcDate plus one day), so ProcDate itself is
            ' processed. The loop below stops only on equality, so a start past that end could
            ' never meet it. Example: start D-2 with ProcDate D processes D-2, D-1 and D; a start
            ' of D+1 processes nothing.
            If CurrentProcessDate.Date > ToProcessDate.Date Then
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToProcessDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            While (Not CurrentProcessDate.Date.Equals(ToProcessDate.Date))
                If CurrentProcessDate.Date <= Now.Date Then
                    If CurrentProcessDate.Date >= DOJDate.Date Then
                        ' In this main loop, the employee's previous time record is fed to the
                        ' branch loader. Then getProcessedRecords and processDate run, with no
                        ' CheckTimeRecord step, unlike the other two entry points.
                        Dim PreEmpTime As Date = GetEmpLastTimeRecord(EmpID, CurrentProcessDate.Date)
                        If PreEmpTime.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                            If vErrorFlag = True Then
                                Throw New Exception(vErrorLog)
                            End If
                        End If
                        If HWapprovestatus = 1 Then
                            If FPPwdApprovalStatus = 1 Then
                                If GetTimeLogForAxBranchLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                    Return False
                                End If
                            Else
                                If GetTimeLogForAxBranchFPHWLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                    Return False
                                End If
                            End If
                        Else
                            If FPPwdApprovalStatus = 1 Then
                                If GetTimeLogForAxBranchFPPWDLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                    Return False
                                End If
                            Else
                                If GetTimeLogForAxBranchFPLastTR(PreEmpTime, vBranchId, DUID) = False Then
                                    Return False
                                End If
                            End If
                        End If
                        ' getProcessedRecords runs after the loader here, whereas AddStart and
                        ' StartMultiDevice call it before loading the day's time log.
                        getProcessedRecords(CurrentProcessDate.Date)
                        processDate(CurrentProcessDate.Date)
                    End If

                    ' The date is advanced for skipped days too, which keeps the equality-based
                    ' loop ending at ToProcessDate.
                    CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                Else
                    ' A day after today aborts the run. Days already processed earlier in the loop
                    ' are not undone here.
                    Throw New Exception("AuxBranch Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                End If
            End While

            '-------Process for Aux Branch Transfer-------

            Return True
        Catch ex As Exception
            ' vErrorLog keeps only the exception message. The objerr entry adds the function name
            ' and employee id, and it is keyed by vAccountId.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : AuxBranchStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Processes the explicit inclusive range from vStartDate to vEndDate. There are no branch
    ''' timestamp checks and no transfer lookup, so the range is processed even when nothing new was
    ''' downloaded.
    ''' </summary>
    Public Function AddStart(ByVal vEmpId As Integer, ByVal vStartDate As Date, ByVal vEndDate As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ' AddStartFlag is set before any other step and is not reset in this function.
            AddStartFlag = 1
            BranchId = vBranchId
            Dim RecentDate As Date = Date.Parse("1/1/1900", CultureInfo.InvariantCulture)
            EmpID = vEmpId
            ' The time part of vStartDate is dropped, so the loop compares whole days only.
            CurrentProcessDate = vStartDate.Date

            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' DOJDate from GetEmpDOJ decides which days in the range are skipped.
            If GetVariableByBranch(BranchId) = False Then
                Return False
            End If
            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If

            Dim FPPwdApprovalStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(vEmpId)
            If FPPwdApprovalStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim HWapprovestatus As Integer = objFenrotoDataHalper.GetHWapproveStatus(vEmpId)
            If HWapprovestatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            '-------Process for Aux Branch Transfer-------
            Dim ToProcessDate As Date = vEndDate.Date.AddDays(1)
            ' If the start is one day after vEndDate, the loop runs zero times and the function
            ' returns True. Any later start throws, because the equality test would never be met.
            If CurrentProcessDate.Date > ToProcessDate.Date Then
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToProcessDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            While (Not CurrentProcessDate.Date.Equals(ToProcessDate.Date))
                ' A day after today throws and aborts the rest of the range.
                If CurrentProcessDate.Date <= Now.Date Then
                    If CurrentProcessDate.Date >= DOJDate.Date Then
                        ' Per-day order: load the processed records, then the day's time log
                        ' (passed as a yyyy-MM-dd string), then CheckTimeRecord, which must pass
                        ' before processDate runs.
                        getProcessedRecords(CurrentProcessDate.Date)

                        ' Uses the same status-to-loader mapping as AuxBranchStart, but with the
                        ' per-date loaders: GetEmployeeTimeLog, FPHW, FPPWD or FP.
                        If HWapprovestatus = 1 Then
                            If FPPwdApprovalStatus = 1 Then
                                If GetEmployeeTimeLog(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    Return False
                                End If
                            Else
                                If GetEmployeeTimeLogFPHW(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    Return False
                                End If
                            End If
                        Else
                            If FPPwdApprovalStatus = 1 Then
                                If GetEmployeeTimeLogFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    Return False
                                End If
                            Else
                                If GetEmployeeTimeLogFP(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    Return False
                                End If
                            End If
                        End If
                        ' A failed check stops the whole range with False. Days before this one
                        ' have already been processed.
                        If CheckTimeRecord(EmpID, CurrentProcessDate.Date, BranchId) = False Then
                            Return False
                        End If
                        processDate(CurrentProcessDate.Date)
                    End If

                    ' The date advances for days before DOJDate too, so the loop still reaches the
                    ' exclusive end.
                    CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                Else
                    Throw New Exception("AddStart Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                End If
            End While
            '-------Process for Aux Branch Transfer-------

            Return True
        Catch ex As Exception
            vErrorFlag = True
            ' Unlike the other two functions, vErrorLog here is prefixed with the function name
            ' and suffixed with the employee id.
            vErrorLog = "clsVisiblilityProcess - AddStart :" & ex.Message & " EmployeeID :" & vEmpId
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : AddStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' First undoes attendance built from records for procdate-1 and procdate, then recomputes
    ''' every day from the derived start date through procdate. It returns False on a failed step or
    ''' a caught exception.
    ''' </summary>
    Public Function StartMultiDevice(ByVal EmployeeID As ULong, ByVal procdate As Date, ByVal vBranchId As Integer) As Boolean
        Try
            BranchId = vBranchId
            Dim RecentDate As Date = Date.Parse("1/1/1900", CultureInfo.InvariantCulture)
            Dim RecentTimeStamp As Date
            EmpID = EmployeeID

            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' Records are fetched for the two-day span from procdate-1 to procdate. Nothing
            ' signals a failed query, while an empty table just means there is nothing to undo.
            Dim dtTr As DataTable = objFenrotoDataHalper.GetTRCurrentTSInPrevious(EmpID, procdate.AddDays(-1).ToString("yyyy-MM-dd"), procdate.ToString("yyyy-MM-dd"), vBranchId)
            If dtTr Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If
            If dtTr.Rows.Count > 0 Then
                For Each drrTR As DataRow In dtTr.Rows
                    Dim CurrentTRID As Integer = Convert.ToInt32(drrTR.Item("TRId"))
                    Dim TR_AttendanceRegId As Integer = Convert.ToInt32(drrTR.Item("AttRegId"))
                    Dim TrAttDate As Date = Convert.ToDateTime(drrTR.Item("AttDate")).ToString("yyyy-MM-dd")
                    Dim Trintime As Date = Convert.ToDateTime(drrTR.Item("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                    Dim TrOutTime As Date = Convert.ToDateTime(drrTR.Item("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")

                    ' The record's out time is updated for each returned row, and a failed update
                    ' aborts the run through an exception.
                    Dim bRes As Boolean = objFenrotoDataHalper.UpdateTrOutTime(CurrentTRID, TR_AttendanceRegId, TrAttDate.ToString("yyyy-MM-dd"))
                    If bRes = False Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If

                    ' DeductAllEntry runs only for rows linked to an attendance register (non-zero
                    ' AttRegId). It is always dated procdate-1 and takes an empty last argument.
                    If TR_AttendanceRegId <> 0 Then
                        Dim bRes2 As Boolean = DeductAllEntry(EmpID, TR_AttendanceRegId, vBranchId, procdate.AddDays(-1).ToString("yyyy-MM-dd"), "")
                        If bRes2 = False Then Return False
                    End If
                Next
            End If

            ' A result of 0 without ErrorFlag means procdate has no attendance register yet, so
            ' there is nothing to deduct.
            Dim ExistAttendanceRegId As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, procdate.ToString("yyyy-MM-dd"), vBranchId)
            If ExistAttendanceRegId = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            If ExistAttendanceRegId <> 0 Then
                ' The existing register for procdate itself is deducted with "NewPair" as the last
                ' argument, unlike the previous-day deductions above.
                Dim bRes3 As Boolean = DeductAllEntry(EmpID, ExistAttendanceRegId, vBranchId, procdate.ToString("yyyy-MM-dd"), "NewPair")
                If bRes3 = False Then Return False
            End If

            ' These checks come after the deductions, so when the function returns False below,
            ' the deductions have already been made.
            If GetBranchLastDownloadTimeStamp(BranchId) = False Then
                Return False
            End If
            If GetBranchLastProcessTimeStamp(BranchId) = False Then
                Return False
            End If
            Dim FPPwdApprovalStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If FPPwdApprovalStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            Dim HWapprovestatus As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWapprovestatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' Same "nothing new downloaded" stop as in AuxBranchStart.
            If LastDownloadedTimeStamp.Date.Equals(RecentDate) Or LastDownloadedTimeStamp = LastProcessTimeStamp Then
                Return False
            End If
            If GetVariableByBranch(BranchId) = False Then
                Return False
            End If
            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If

            ' A branch that has never been processed takes its start from the transfer details, as
            ' in AuxBranchStart. Otherwise the start is the later of the last processed day and
            ' TRDate.
            If LastProcessTimeStamp.Date.Equals(RecentDate) Then
                GetBranchCreatedTS(BranchId)
                If GetEmpTransferDetails(EmpID, BranchId, CurrentProcessDate, procdate) = False Then
                    Return False
                End If
                If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                    CurrentProcessDate = TRDate
                End If
            Else
                If GetEmpTransferDetails(EmpID, BranchId, LastProcessTimeStamp.Date, procdate) = False Then
                    Return False
                End If
                ' Example: with the last processed day D, a TRDate of D-5 gives a start of D,
                ' while a TRDate of D+2 gives a start of D+2. The last processed day is re-run
                ' inside the main loop instead of in a separate pass.
                If LastProcessTimeStamp.Date < TRDate.Date Then
                    CurrentProcessDate = TRDate
                Else
                    CurrentProcessDate = LastProcessTimeStamp.Date
                End If
            End If
            '-------Process for Rehire Aux Branch Transfer-------

            '-------Process for Aux Branch Transfer-------
            Dim ToProcessDate As Date = procdate.Date.AddDays(1)
            ' ToProcessDate is procdate plus one day and is exclusive. A start beyond it throws,
            ' because the equality-based loop could never end.
            If CurrentProcessDate.Date > ToProcessDate.Date Then
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToProcessDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            ' Each day follows AddStart's order: processed records, then the status-selected time
            ' log, then CheckTimeRecord, then processDate. Days before DOJDate are skipped, and a
            ' day after today throws.
            While (Not CurrentProcessDate.Date.Equals(ToProcessDate.Date))
                If CurrentProcessDate.Date <= Now.Date Then
                    If CurrentProcessDate.Date >= DOJDate.Date Then
                        getProcessedRecords(CurrentProcessDate.Date)
                        If HWapprovestatus = 1 Then
                            If FPPwdApprovalStatus = 1 Then
                                If GetEmployeeTimeLog(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    Return False
                                End If
                            Else
                                If GetEmployeeTimeLogFPHW(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    Return False
                                End If
                            End If
                        Else
                            If FPPwdApprovalStatus = 1 Then
                                If GetEmployeeTimeLogFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    Return False
                                End If
                            Else
                                If GetEmployeeTimeLogFP(CurrentProcessDate.ToString("yyyy-MM-dd")) = False Then
                                    Return False
                                End If
                            End If
                        End If
                        If CheckTimeRecord(EmpID, CurrentProcessDate.Date, BranchId) = False Then
                            Return False
                        End If
                        processDate(CurrentProcessDate.Date)
                    End If
                    CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                Else
                    Throw New Exception("StartMultiDevice Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                End If
            End While

            '-------Process for Aux Branch Transfer-------
            Return True
        Catch ex As Exception
            ' vErrorLog holds the bare exception message. The objerr entry names StartMultiDevice
            ' and the employee id.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : StartMultiDevice :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

End Class
