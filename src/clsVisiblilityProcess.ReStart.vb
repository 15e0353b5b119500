' Three public entry points of clsVisiblilityProcess re-run an employee's timesheet processing day
' by day over an inclusive date range: ReStart, LeaveStart and TransferStart. Each one stores the
' employee, branch and range in class-level fields (EmpID, BranchId, LastProcessTimeStamp,
' LastDownloadedTimeStamp, CurrentProcessDate) before the per-day helpers run, so those fields are
' set before the day loop starts. For each day in the range that is neither later than today nor
' before DOJDate, the methods fetch processed records, pick one of four time-log methods from the
' PWD and HW approve statuses, check the time record, and finally call processDate. ReStart first
' rebuilds deductions from the day before FromDate onward. ReStart and LeaveStart repeat each
' day's work for every branch row in tblDisBrID, while TransferStart works only on the branch
' passed in. A failure ends in a False result, and thrown errors are logged through objerr in each
' Catch block.
Imports TimeSheet
Imports TimeSheet.RuleAssociateDAL

Partial Public Class clsVisiblilityProcess

    ''' <summary>
    ''' Works in two phases. First it re-runs DeductAllEntry for the day before FromDate and for
    ''' every day in the range. Then it does the full per-day, per-branch processing. Example:
    ''' FromDate 3 Mar and ToDate 5 Mar give deductions for 2 Mar (mode "") and for 3, 4 and 5 Mar
    ''' (mode "NewPair"), then processing of 3, 4 and 5 Mar. Returns True only when every step
    ''' succeeded.
    ''' </summary>
    Public Function ReStart(ByVal EmployeeID As ULong, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal vBranchId As Integer) As Boolean

        Try

            ' Marks the shared state as a ReStart run. The flag stays 1 after the method returns,
            ' whatever the outcome.
            ReProFlag = 1
            BranchId = vBranchId

            Dim CheckDOl As DateTime = DateTime.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)
            EmpID = EmployeeID
            ' GetIgnoreCount returns 0 both as a real count and on failure, so a zero counts as an
            ' error only when the helper's ErrorFlag is set. The approve-status calls below use
            ' the same pattern.
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()

            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If


            ' Each date goes through ToString("yyyy-MM-dd") and CDate to drop the time of day, so
            ' the helper receives the day before FromDate and FromDate itself, both at midnight.
            Dim tblTR As DataTable = objFenrotoDataHalper.GetTRCurrentTSInPrevious(EmpID, CDate(FromDate.AddDays(-1).ToString("yyyy-MM-dd")),
                                                                                 CDate(FromDate.ToString("yyyy-MM-dd")), vBranchId)
            ' Nothing, rather than an empty table, signals a failed query. An empty table just
            ' skips the previous-day fix-up.
            If tblTR Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            If tblTR.Rows.Count > 0 Then

                For Each drtblTR As DataRow In tblTR.Rows

                    ' Convert.ToInt32 and Convert.ToDateTime throw on DBNull column values, and
                    ' the Catch block turns that into a False result.
                    Dim TRId As Integer = Convert.ToInt32(drtblTR("TRId"))
                    Dim AttRgId As Integer = Convert.ToInt32(drtblTR("AttRegId"))
                    Dim AttDate As DateTime = CDate(Convert.ToDateTime(drtblTR("AttDate")).ToString("yyyy-MM-dd"))
                    Dim Intime As DateTime = CDate(Convert.ToDateTime(drtblTR("InTime")).ToString("yyyy-MM-dd HH:mm:ss"))
                    Dim Outime As DateTime = CDate(Convert.ToDateTime(drtblTR("OutTime")).ToString("yyyy-MM-dd HH:mm:ss"))

                    ' Each returned row gets UpdateTrOutTime with its own AttDate. A False result
                    ' aborts the whole restart through the Catch block, carrying the helper's
                    ' error text.
                    Dim Flag As Boolean = objFenrotoDataHalper.UpdateTrOutTime(TRId, AttRgId, CDate(AttDate.ToString("yyyy-MM-dd")))
                    If Flag = False Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If


                    ' When AttRegId is 0, only the out-time update runs for that row. For each row
                    ' with a nonzero id, deductions are redone for the day before FromDate with an
                    ' empty mode string.
                    If AttRgId <> 0 Then
                        Dim CheckPrevious As Boolean = DeductAllEntry(EmpID, AttRgId, vBranchId, CDate(FromDate.AddDays(-1).ToString("yyyy-MM-dd")), "")
                        If CheckPrevious = False Then
                            Return False
                        End If
                    End If

                Next

            End If

            ' Inclusive loop that stops when CurrentDate reaches the day after ToDate. The loop
            ' can only end if FromDate is no later than the day after ToDate.
            Dim CurrentDate As Date = FromDate.Date
            While CurrentDate.Date <> ToDate.AddDays(1).Date


                ' A zero id is a failure only when the helper's ErrorFlag is set. Otherwise the
                ' day has no register and no deductions are run for it.
                Dim ChkAttRegId As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, CDate(CurrentDate.ToString("yyyy-MM-dd")), vBranchId)
                If ChkAttRegId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag = True Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If

                End If
                If ChkAttRegId <> 0 Then
                    ' Days inside the range use the "NewPair" mode, unlike the previous-day call
                    ' above.
                    Dim Check As Boolean = DeductAllEntry(EmpID, ChkAttRegId, vBranchId, CDate(CurrentDate.ToString("yyyy-MM-dd")), "NewPair")
                    If Check = False Then
                        Return False
                    End If
                End If
                CurrentDate = CurrentDate.AddDays(1).Date
            End While

            ' These shared fields are set to the range end and start at midnight before the
            ' helpers in the loop below run.
            LastDownloadedTimeStamp = CDate(ToDate.ToString("yyyy-MM-dd"))
            LastProcessTimeStamp = CDate(FromDate.ToString("yyyy-MM-dd"))

            ' Both statuses are read once per call and reused for every day and branch. Only the
            ' value 1 selects the first variant in the branching below; any other value selects
            ' the alternative.
            Dim PwdStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)

            If PwdStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim HWstatus As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWstatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' This runs before the loop, where DOJDate decides which days get processed.
            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If
            ' The processing start defaults to FromDate and can be moved to TRDate below.
            CurrentProcessDate = CDate(FromDate.ToString("yyyy-MM-dd"))
            ''Check Transfer FromDate
            Dim istrfrdateExist As Boolean = GetEmpTransferDetails(EmpID, BranchId, FromDate, ToDate)
            If istrfrdateExist = False Then
                Return False
            End If
            ' TRDate, read after GetEmpTransferDetails, replaces the start date unless it holds
            ' the 1900-01-01 default. Example: FromDate 3 Mar with TRDate 4 Mar processes from 4
            ' Mar only. A TRDate later than the day after ToDate fails the range check below.
            If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                CurrentProcessDate = TRDate
            End If

            ' This guard keeps the not-equal loop finite. A start later than the day after ToDate
            ' throws instead. A start equal to that day processes nothing, and the method returns
            ' True.
            If CurrentProcessDate.Date <= ToDate.Date.AddDays(1).Date Then
                While CurrentProcessDate.Date <> ToDate.Date.AddDays(1).Date
                    ' Runs once per day, before the day's branch rows in tblDisBrID are walked.
                    Dim IsUniqueBrid As Boolean = GetUniqueBrIDTS(CurrentProcessDate.Date)
                    If IsUniqueBrid = False Then
                        Return False
                    End If
                    ' A day later than today stops the run with an exception, after earlier days
                    ' in the range have already gone through processDate.
                    If CurrentProcessDate.Date <= Now.Date Then
                        ' Days before DOJDate are skipped, but the date still advances below.
                        If CurrentProcessDate.Date >= DOJDate.Date Then
                            For Each drow As DataRow In tblDisBrID.Rows
                                Dim FBranchId As Integer = Convert.ToInt32(drow("BranchId"))
                                ' The shared BranchId is overwritten with each row's branch for
                                ' the helpers that follow. After the loop it keeps the last row's
                                ' value.
                                BranchId = FBranchId
                                Call getProcessedRecords(CurrentProcessDate.Date)

                                ' Day deductions are recalculated for every branch row before the
                                ' last time record is read.
                                Dim CheckDeductDayCalc As Boolean = objDeduHour.DeductDayCalculation(EmpID, CurrentProcessDate.Date)
                                If CheckDeductDayCalc = False Then
                                    Return False
                                End If

                                Dim lastTimeToday As DateTime = GetEmpLastTimeRecord(EmpID, CurrentProcessDate.Date)
                                ' The 1900-01-01 00:00:00 value is an error only when vErrorFlag
                                ' is set. Otherwise that value is passed on unchanged to the
                                ' chosen time-log method.
                                If lastTimeToday.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                                    If vErrorFlag = True Then
                                        Throw New Exception(vErrorLog)
                                    End If
                                End If

                                ' The two statuses pick one of four methods. Both 1 calls
                                ' GetEmpTimeLogForLastTR, only HW at 1 calls
                                ' GetEmpTimeLogForLastTRFPHW, only PWD at 1 calls
                                ' GetEmpTimeLogForLastTRFPPWD, and neither calls
                                ' GetEmpTimeLogForLastTRFP.
                                If HWstatus = 1 Then
                                    If PwdStatus = 1 Then
                                        Dim flagTL As Boolean = GetEmpTimeLogForLastTR(lastTimeToday, FBranchId)
                                        If flagTL = False Then
                                            Return False
                                        End If
                                    Else
                                        Dim flagTL As Boolean = GetEmpTimeLogForLastTRFPHW(lastTimeToday, FBranchId)
                                        If flagTL = False Then
                                            Return False
                                        End If
                                    End If
                                Else
                                    If PwdStatus = 1 Then
                                        Dim flagTL As Boolean = GetEmpTimeLogForLastTRFPPWD(lastTimeToday, FBranchId)
                                        If flagTL = False Then
                                            Return False
                                        End If
                                    Else
                                        Dim flagTL As Boolean = GetEmpTimeLogForLastTRFP(lastTimeToday, FBranchId)
                                        If flagTL = False Then
                                            Return False
                                        End If
                                    End If
                                End If

                                ' In this method the branch variables load after the time-log
                                ' call, while LeaveStart loads them before reading the last time
                                ' record.
                                Dim IsgetVar As Boolean = GetVariableByBranch(FBranchId)
                                If IsgetVar = False Then
                                    Return False
                                End If

                                ' A False from CheckTimeRecord stops the run before processDate is
                                ' reached for this day and branch.
                                Dim CheckTR As Boolean = CheckTimeRecord(EmpID, CurrentProcessDate.Date, FBranchId)
                                If CheckTR = False Then
                                    Return False
                                End If


                                ' processDate runs last for the day and branch, only after every
                                ' check above has succeeded.
                                processDate(CurrentProcessDate.Date)

                            Next
                        End If

                        ' The date advances even when the day was before DOJDate or tblDisBrID had
                        ' no rows.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("Restart Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                End While
            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate.Date.AddDays(1).Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            Return True

        Catch ex As Exception
            ' Every exception, whether thrown above or raised by a helper, is stored in vErrorFlag
            ' and vErrorLog and logged with the employee id and vAccountId before False is
            ' returned.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : ReStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Runs the same per-day, per-branch processing as ReStart's second phase. It starts directly
    ''' at FromDate, with no deduction rebuild and no transfer-date adjustment.
    ''' </summary>
    Public Function LeaveStart(ByVal EmployeeID As ULong, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            ' LProFlag stays 1 after the call, just as ReProFlag does in ReStart.
            LProFlag = 1
            BranchId = vBranchId

            Dim CheckDOl As DateTime = DateTime.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)
            EmpID = EmployeeID
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()

            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            LastDownloadedTimeStamp = CDate(ToDate.ToString("yyyy-MM-dd"))
            LastProcessTimeStamp = CDate(FromDate.ToString("yyyy-MM-dd"))

            ' Unlike ReStart, the start date here is always FromDate at midnight.
            CurrentProcessDate = CDate(FromDate.ToString("yyyy-MM-dd"))

            ' This runs before the loop, where DOJDate bounds the days that get processed.
            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If


            Dim PwdStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)

            If PwdStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim HWstatus As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWstatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' Same inclusive-range guard as ReStart. Example: FromDate 3 Mar and ToDate 3 Mar run
            ' exactly one day and stop when CurrentProcessDate reaches 4 Mar.
            If CurrentProcessDate.Date <= ToDate.Date.AddDays(1).Date Then
                While CurrentProcessDate.Date <> ToDate.Date.AddDays(1).Date
                    Dim IsUniqueBrid As Boolean = GetUniqueBrIDTS(CurrentProcessDate.Date)
                    If IsUniqueBrid = False Then
                        Return False
                    End If
                    ' A future day throws, after earlier days in the range have already been
                    ' processed.
                    If CurrentProcessDate.Date <= Now.Date Then
                        If CurrentProcessDate.Date >= DOJDate.Date Then
                            For Each drow As DataRow In tblDisBrID.Rows
                                Dim FBranchId As Integer = Convert.ToInt32(drow("BranchId"))
                                ' Each tblDisBrID row overwrites the shared BranchId before that
                                ' branch's helpers run.
                                BranchId = FBranchId
                                Call getProcessedRecords(CurrentProcessDate.Date)

                                Dim CheckDeductDayCalc As Boolean = objDeduHour.DeductDayCalculation(EmpID, CurrentProcessDate.Date)
                                If CheckDeductDayCalc = False Then
                                    Return False
                                End If

                                ' Branch variables are loaded before the last time record is read,
                                ' the reverse of ReStart's order.
                                Dim IsgetVar As Boolean = GetVariableByBranch(FBranchId)
                                If IsgetVar = False Then
                                    Return False
                                End If

                                Dim lastTimeToday As DateTime = GetEmpLastTimeRecord(EmpID, CurrentProcessDate.Date)
                                ' The 1900-01-01 value is an error only when vErrorFlag is set.
                                ' Otherwise it is passed on to the time-log method.
                                If lastTimeToday.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                                    If vErrorFlag = True Then
                                        Throw New Exception(vErrorLog)
                                    End If
                                End If

                                ' Same four-way choice as in ReStart, driven by whether HWstatus
                                ' and PwdStatus equal 1.
                                If HWstatus = 1 Then
                                    If PwdStatus = 1 Then
                                        Dim flagTL As Boolean = GetEmpTimeLogForLastTR(lastTimeToday, FBranchId)
                                        If flagTL = False Then
                                            Return False
                                        End If
                                    Else
                                        Dim flagTL As Boolean = GetEmpTimeLogForLastTRFPHW(lastTimeToday, FBranchId)
                                        If flagTL = False Then
                                            Return False
                                        End If
                                    End If
                                Else
                                    If PwdStatus = 1 Then
                                        Dim flagTL As Boolean = GetEmpTimeLogForLastTRFPPWD(lastTimeToday, FBranchId)
                                        If flagTL = False Then
                                            Return False
                                        End If
                                    Else
                                        Dim flagTL As Boolean = GetEmpTimeLogForLastTRFP(lastTimeToday, FBranchId)
                                        If flagTL = False Then
                                            Return False
                                        End If
                                    End If
                                End If

                                Dim CheckTR As Boolean = CheckTimeRecord(EmpID, CurrentProcessDate.Date, FBranchId)
                                If CheckTR = False Then
                                    Return False
                                End If
                                ' Reached only after CheckTimeRecord succeeded for this day and
                                ' branch.
                                processDate(CurrentProcessDate.Date)
                            Next
                        End If

                        ' The date advances even when the day was before DOJDate or had no branch
                        ' rows.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("Leave Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                End While
            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate.Date.AddDays(1).Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            Return True

        Catch ex As Exception
            ' Errors are recorded and logged the same way as in ReStart, with LeaveStart named in
            ' the message.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : LeaveStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Processes only the branch passed in. There is no GetUniqueBrIDTS call, no loop over
    ''' tblDisBrID, no DeductDayCalculation, and no run flag is set.
    ''' </summary>
    Public Function TransferStart(ByVal EmployeeID As ULong, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            BranchId = vBranchId

            Dim CheckDOl As DateTime = DateTime.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)
            EmpID = EmployeeID
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()

            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            LastDownloadedTimeStamp = CDate(ToDate.ToString("yyyy-MM-dd"))
            LastProcessTimeStamp = CDate(FromDate.ToString("yyyy-MM-dd"))
            ' Branch variables are loaded once for vBranchId before the loop, because the branch
            ' stays the same for every day.
            If GetVariableByBranch(BranchId) = False Then
                Return False
            End If
            If GetEmpDOJ(EmpID) = False Then
                Return False
            End If

            Dim PwdStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)

            If PwdStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim HWstatus As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If HWstatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If


            ' Unlike ReStart, no TRDate adjustment follows this call, so processing starts from
            ' LastProcessTimeStamp.
            If GetEmpTransferDetails(EmpID, BranchId, FromDate, ToDate) = False Then
                Return False
            End If

            ' LastProcessTimeStamp was set to FromDate at midnight above, so the loop starts on
            ' FromDate's date.
            CurrentProcessDate = LastProcessTimeStamp.Date

            ' Same inclusive guard as the other entry points. A start later than the day after
            ' ToDate throws rather than looping.
            If CurrentProcessDate.Date <= ToDate.Date.AddDays(1).Date Then
                While CurrentProcessDate.Date <> ToDate.Date.AddDays(1).Date
                    If CurrentProcessDate.Date <= Now.Date Then
                        If CurrentProcessDate.Date >= DOJDate.Date Then
                            Call getProcessedRecords(CurrentProcessDate.Date)
                            Dim lastTimeToday As DateTime = GetEmpLastTimeRecord(EmpID, CurrentProcessDate.Date)

                            ' The 1900-01-01 value is an error only when vErrorFlag is set.
                            ' Otherwise it reaches the time-log method as is.
                            If lastTimeToday.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                                If vErrorFlag = True Then
                                    Throw New Exception(vErrorLog)
                                End If
                            End If

                            ' Same four-way time-log choice as in ReStart, always for the single
                            ' BranchId.
                            If HWstatus = 1 Then
                                If PwdStatus = 1 Then
                                    Dim flagTL As Boolean = GetEmpTimeLogForLastTR(lastTimeToday, BranchId)
                                    If flagTL = False Then
                                        Return False
                                    End If
                                Else
                                    Dim flagTL As Boolean = GetEmpTimeLogForLastTRFPHW(lastTimeToday, BranchId)
                                    If flagTL = False Then
                                        Return False
                                    End If
                                End If
                            Else
                                If PwdStatus = 1 Then
                                    Dim flagTL As Boolean = GetEmpTimeLogForLastTRFPPWD(lastTimeToday, BranchId)
                                    If flagTL = False Then
                                        Return False
                                    End If
                                Else
                                    Dim flagTL As Boolean = GetEmpTimeLogForLastTRFP(lastTimeToday, BranchId)
                                    If flagTL = False Then
                                        Return False
                                    End If
                                End If
                            End If

                            ' CheckTimeRecord's result decides whether processDate runs for the
                            ' day.
                            Dim IsgetVar As Boolean = CheckTimeRecord(EmpID, CurrentProcessDate.Date, BranchId)
                            If IsgetVar = False Then
                                Return False
                            End If

                            processDate(CurrentProcessDate.Date)
                        End If

                        ' The date advances for days skipped because of DOJDate too.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("Transfer Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  CurrentProcessDate is Greater then currentdate")
                    End If
                End While
            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate.Date & " FromDate is Greater then ToDate")
            End If

            Return True

        Catch ex As Exception
            ' Errors are recorded and logged as in the other entry points, with TransferStart
            ' named in the message.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : TransferStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try

    End Function

End Class
