' Recomputes attendance for one employee over a date range, day by day, after a branch transfer.
' TransferStart first reads shared state through objFenrotoDataHalper and the class's loaders: the
' ignore count, the branch Sunday flag, transfer details, the joining date and two approval flags.
' It then handles FromDate in a separate first-day block; when a plus-day shift exists, that block
' also takes the day before. A main loop then walks the remaining days through ToDate. For each
' day it picks a shift source by account, loads time logs through one of four loaders, and hands
' the day to ProcessLastProcessDate or processDate.
Partial Public Class clsVariablePattern


    ''' <summary>
    ''' Returns True only when every day in the range was handled. It returns False as soon as any
    ''' loader returns False or any exception is raised. FromDate and ToDate are used only as dates;
    ''' their time of day is dropped below.
    ''' </summary>
    Public Function TransferStart(ByVal EmployeeID As UInt64, ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal vBranchId As Integer) As Boolean
        Try
            ' BranchId and EmpID are stored on the instance first, because every later call in
            ' this method passes these fields rather than the parameters.
            Me.BranchId = vBranchId
            Dim strTRD As DateTime = Date.Parse("1/1/1900", Globalization.CultureInfo.InvariantCulture)
            EmpID = EmployeeID
            ' Account 218 at branch 37 is handed whole to cls24HoursSimpleProcess with the same
            ' arguments. None of the steps below run for it, and its Boolean result is returned
            ' unchanged.
            If vAccountId = 218 Then
                If BranchId = 37 Then
                    Dim obj24Hours As New cls24HoursSimpleProcess(vAccountId)
                    Dim result As Boolean = obj24Hours.TransferStart(EmployeeID, FromDate, ToDate, vBranchId)
                    If result = False Then
                        Return False
                    End If
                    Return True
                End If
            End If
            ' A zero result is ambiguous, so the helper's ErrorFlag decides whether zero is a real
            ' value or a failed read. The same zero-then-ErrorFlag check repeats for the Sunday
            ' flag and both approval flags below.
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' The Sunday flag is not tested here; it is only passed on to ProcessLastProcessDate
            ' and processDate for each day.
            Dim iPauseWorkingOnSunday As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If iPauseWorkingOnSunday = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            ' Formatting to yyyy-MM-dd and parsing back with CDate keeps only the date part. For
            ' example, a FromDate at 14:30 becomes midnight of the same day.
            LastDownloadedTimeStamp = CDate(ToDate.ToString("yyyy-MM-dd"))
            LastProcessTimeStamp = CDate(FromDate.ToString("yyyy-MM-dd"))
            ' TRDate is tested only after GetEmpTransferDetails has run, and DOJDate is read only
            ' after GetEmpDOJ has run. A False from either ends the method before any day is
            ' processed.
            If Not GetEmpTransferDetails(EmpID, BranchId, FromDate, ToDate) Then
                Return False
            End If

            If Not GetEmpDOJ(EmpID) Then
                Return False
            End If

            ' Both approval statuses are read once and reused for every day. Only the value 1
            ' counts in the dispatch below; any other value takes the else branch.
            Dim iPresentWOPermission As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If iPresentWOPermission = 0 Then

                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If
            Dim iGetHW As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If iGetHW = 0 Then

                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' A TRDate of 1900-01-01 is treated as "no transfer date". In that case the first day
            ' is bounded only by today and the joining date, with no TRDate lower bound.
            If TRDate.ToString("yyyy-MM-dd") = "1900-01-01" Then
                ' tblShifts must already be filled when this runs. Any row with PlusDay='1' widens
                ' the first-day block from one day to two.
                Dim PlusdayRows As DataRow() = tblShifts.Select("PlusDay='1'")
                If PlusdayRows.Length > 0 Then
                    ' The loop runs from the day before LastProcessTimeStamp up to, but not
                    ' including, the day after it, so it covers exactly two days. For example,
                    ' FromDate on day 10 handles day 9 and then day 10.
                    Dim preProcessDate As Date = LastProcessTimeStamp.Date.AddDays(-1)
                    Dim nextProcessDate As Date = LastProcessTimeStamp.Date.AddDays(+1)
                    While Not preProcessDate.Date.Equals(nextProcessDate.Date)
                        ' A day later than today aborts the whole run with an exception rather
                        ' than being skipped.
                        If preProcessDate.Date <= Now.Date Then
                            ' Days before the joining date are skipped without error, and the loop
                            ' still advances past them.
                            If preProcessDate.Date >= DOJDate.Date Then
                                ' Account 232 uses the employee's own shift for that date when one
                                ' exists, and falls back to GetBranchDayShift only when the table
                                ' is empty. A Nothing table counts as a helper failure and is
                                ' thrown with its ErrorLog. Every other account loads shifts with
                                ' GetVariableByBranch for the branch.
                                If vAccountId = 232 Then
                                    Dim dt232 As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CDate(preProcessDate.ToString("yyyy-MM-dd")))
                                    If dt232 Is Nothing Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    Else
                                        If dt232.Rows.Count > 0 Then
                                            ' Select with no filter returns every row of the
                                            ' employee's shift table as an array.
                                            rowAvailableShifts = dt232.Select()
                                        Else
                                            If Not GetBranchDayShift(BranchId, CDate(preProcessDate.ToString("yyyy-MM-dd"))) Then
                                                Return False
                                            End If
                                        End If
                                    End If
                                Else
                                    If Not GetVariableByBranch(BranchId) Then
                                        Return False
                                    End If
                                End If

                                ' Four time-log loaders cover the combinations of the two flags.
                                ' Both set to 1 uses GetEmpTimeLogForTra; HW alone uses
                                ' GetEmpTimeLogForTraFPHW; PWD alone uses
                                ' GetEmpTimeLogForTraFPPWD; neither uses GetEmpTimeLogForTraFP.
                                ' This dispatch is repeated in every day block of this method, so
                                ' a change to it must be made in each of them.
                                If iGetHW = 1 Then
                                    If iPresentWOPermission = 1 Then
                                        If Not GetEmpTimeLogForTra(CDate(preProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                            Return False
                                        End If
                                    Else
                                        If Not GetEmpTimeLogForTraFPHW(CDate(preProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                            Return False
                                        End If
                                    End If
                                Else
                                    If iPresentWOPermission = 1 Then
                                        If Not GetEmpTimeLogForTraFPPWD(CDate(preProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                            Return False
                                        End If
                                    Else
                                        If Not GetEmpTimeLogForTraFP(CDate(preProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                            Return False
                                        End If
                                    End If
                                End If
                                ' First-day blocks hand the day to ProcessLastProcessDate; only
                                ' the main loop further down uses processDate.
                                ProcessLastProcessDate(preProcessDate.Date, iPauseWorkingOnSunday)
                            End If
                        Else
                            Throw New Exception("Transfer Date is 1900 and Plus Day Shift :- EmpId :" & EmpID & " From Date: " & preProcessDate.Date & " ToDate: " & nextProcessDate.Date & " PreLastProcessdate is Greater then currentdate")
                        End If
                        ' The loop only moves forward one day at a time, and equality with
                        ' nextProcessDate is its only exit.
                        preProcessDate = preProcessDate.Date.AddDays(1)
                    End While
                Else
                    ' Without a plus-day shift, only the single day LastProcessTimeStamp is
                    ' handled. It is subject to the same today and joining-date bounds as the
                    ' two-day window above.
                    If LastProcessTimeStamp.Date <= Now.Date Then
                        If LastProcessTimeStamp.Date >= DOJDate.Date Then
                            If vAccountId = 232 Then
                                Dim dt232 As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")))
                                If dt232 Is Nothing Then
                                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                Else
                                    If dt232.Rows.Count > 0 Then
                                        rowAvailableShifts = dt232.Select()
                                    Else
                                        If Not GetBranchDayShift(BranchId, CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd"))) Then
                                            Return False
                                        End If
                                    End If
                                End If
                            Else
                                If Not GetVariableByBranch(BranchId) Then
                                    Return False
                                End If
                            End If

                            If iGetHW = 1 Then
                                If iPresentWOPermission = 1 Then
                                    If Not GetEmpTimeLogForTra(CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")), BranchId) Then
                                        Return False
                                    End If
                                Else
                                    If Not GetEmpTimeLogForTraFPHW(CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")), BranchId) Then
                                        Return False
                                    End If
                                End If
                            Else
                                If iPresentWOPermission = 1 Then
                                    If Not GetEmpTimeLogForTraFPPWD(CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")), BranchId) Then
                                        Return False
                                    End If
                                Else
                                    If Not GetEmpTimeLogForTraFP(CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")), BranchId) Then
                                        Return False
                                    End If
                                End If
                            End If
                            ' As in the two-day window, this single first day goes to
                            ' ProcessLastProcessDate, not processDate.
                            ProcessLastProcessDate(LastProcessTimeStamp.Date, iPauseWorkingOnSunday)

                        End If
                    Else
                        Throw New Exception("Transfer Date is 1900 :- EmpId :" & EmpID & " From Date: " & LastProcessTimeStamp.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                End If
                ' The main loop starts the day after FromDate, because FromDate has already been
                ' handled by the block above.
                CurrentProcessDate = LastProcessTimeStamp.Date.AddDays(1)
            Else
                ' With a real TRDate, the same two shapes repeat: a two-day window when a plus-day
                ' shift exists, otherwise FromDate alone.
                Dim PlusdayRows As DataRow() = tblShifts.Select("PlusDay='1'")
                If PlusdayRows.Length > 0 Then
                    ' This is the same window as in the no-transfer branch, the day before
                    ' FromDate and FromDate itself, with the extra TRDate check on each of the two
                    ' days.
                    Dim preProcessDate As Date = LastProcessTimeStamp.Date.AddDays(-1)
                    Dim nextProcessDate As Date = LastProcessTimeStamp.Date.AddDays(+1)
                    While Not preProcessDate.Date.Equals(nextProcessDate.Date)
                        If preProcessDate.Date <= Now.Date Then
                            ' With a transfer date set, the first-day block only handles days
                            ' on or after TRDate. Days before it are skipped without error.
                            If preProcessDate.Date >= TRDate.Date Then
                                If preProcessDate.Date >= DOJDate.Date Then
                                    If vAccountId = 232 Then
                                        Dim dt232 As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CDate(preProcessDate.ToString("yyyy-MM-dd")))
                                        If dt232 Is Nothing Then
                                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                        Else
                                            If dt232.Rows.Count > 0 Then
                                                rowAvailableShifts = dt232.Select()
                                            Else
                                                If Not GetBranchDayShift(BranchId, CDate(preProcessDate.ToString("yyyy-MM-dd"))) Then
                                                    Return False
                                                End If
                                            End If
                                        End If
                                    Else
                                        If Not GetVariableByBranch(BranchId) Then
                                            Return False
                                        End If
                                    End If

                                    If iGetHW = 1 Then
                                        If iPresentWOPermission = 1 Then
                                            If Not GetEmpTimeLogForTra(CDate(preProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                                Return False
                                            End If
                                        Else
                                            If Not GetEmpTimeLogForTraFPHW(CDate(preProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                                Return False
                                            End If
                                        End If
                                    Else
                                        If iPresentWOPermission = 1 Then
                                            If Not GetEmpTimeLogForTraFPPWD(CDate(preProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                                Return False
                                            End If
                                        Else
                                            If Not GetEmpTimeLogForTraFP(CDate(preProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                                Return False
                                            End If
                                        End If
                                    End If
                                    ProcessLastProcessDate(preProcessDate.Date, iPauseWorkingOnSunday)
                                End If
                            End If
                        Else
                            Throw New Exception("Transfer Date is Available and Plus Day Shift :- EmpId :" & EmpID & " From Date: " & preProcessDate.Date & " ToDate: " & nextProcessDate.Date & " PreLastProcessdate is Greater then currentdate")
                        End If
                        preProcessDate = preProcessDate.Date.AddDays(1)
                    End While
                Else
                    If LastProcessTimeStamp.Date <= Now.Date Then
                        ' If FromDate falls before TRDate, nothing is processed for it here, yet
                        ' CurrentProcessDate still moves on to the next day at the end of this
                        ' branch.
                        If LastProcessTimeStamp.Date >= TRDate.Date Then
                            If LastProcessTimeStamp.Date >= DOJDate.Date Then
                                If vAccountId = 232 Then
                                    Dim dt232 As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")))
                                    If dt232 Is Nothing Then
                                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                    Else
                                        If dt232.Rows.Count > 0 Then
                                            rowAvailableShifts = dt232.Select()
                                        Else
                                            If Not GetBranchDayShift(BranchId, CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd"))) Then
                                                Return False
                                            End If
                                        End If
                                    End If
                                Else
                                    If Not GetVariableByBranch(BranchId) Then
                                        Return False
                                    End If
                                End If

                                If iGetHW = 1 Then
                                    If iPresentWOPermission = 1 Then
                                        If Not GetEmpTimeLogForTra(CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")), BranchId) Then
                                            Return False
                                        End If
                                    Else
                                        If Not GetEmpTimeLogForTraFPHW(CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")), BranchId) Then
                                            Return False
                                        End If
                                    End If
                                Else
                                    If iPresentWOPermission = 1 Then
                                        If Not GetEmpTimeLogForTraFPPWD(CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")), BranchId) Then
                                            Return False
                                        End If
                                    Else
                                        If Not GetEmpTimeLogForTraFP(CDate(LastProcessTimeStamp.ToString("yyyy-MM-dd")), BranchId) Then
                                            Return False
                                        End If
                                    End If
                                End If
                                ' The first day with a real transfer date also goes to
                                ' ProcessLastProcessDate, which is the same handler as in the
                                ' no-transfer branch.
                                ProcessLastProcessDate(LastProcessTimeStamp.Date, iPauseWorkingOnSunday)

                            End If
                        End If
                    Else
                        Throw New Exception("Transfer Date is Available :- EmpId :" & EmpID & " From Date: " & LastProcessTimeStamp.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                End If
                ' The main loop below applies no TRDate check. Days after FromDate are bounded
                ' only by today and the joining date, whichever branch ran above.
                CurrentProcessDate = LastProcessTimeStamp.Date.AddDays(1)

            End If
            ' nextDay is an exclusive end: the loop stops when CurrentProcessDate reaches it, so
            ' ToDate itself is included.
            Dim nextDay As Date = ToDate.Date.AddDays(1)
            ' Example: FromDate day 5 and ToDate day 8 give CurrentProcessDate day 6 and nextDay
            ' day 9, so days 6, 7 and 8 run. FromDate equal to ToDate makes CurrentProcessDate
            ' equal nextDay, so the loop is skipped and True is returned. FromDate later than
            ' ToDate makes CurrentProcessDate greater than nextDay and leads to the exception
            ' below.
            If CurrentProcessDate.Date <= nextDay.Date Then
                While Not CurrentProcessDate.Date.Equals(nextDay.Date)
                    ' A future day throws here, after earlier days in the range have already been
                    ' passed to processDate. So a ToDate later than today ends the run with False
                    ' partway through the range.
                    If CurrentProcessDate.Date <= Now.Date Then
                        ' Days before DOJDate are skipped, but CurrentProcessDate is still
                        ' advanced after this If.
                        If CurrentProcessDate.Date >= DOJDate.Date Then
                            If vAccountId = 232 Then
                                Dim dt232 As DataTable = objFenrotoDataHalper.GetEmployeeShiftByDate232(EmployeeID, CDate(CurrentProcessDate.ToString("yyyy-MM-dd")))
                                If dt232 Is Nothing Then
                                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                                Else
                                    If dt232.Rows.Count > 0 Then
                                        rowAvailableShifts = dt232.Select()
                                    Else
                                        If Not GetBranchDayShift(BranchId, CDate(CurrentProcessDate.ToString("yyyy-MM-dd"))) Then
                                            Return False
                                        End If
                                    End If
                                End If
                            Else
                                If Not GetVariableByBranch(BranchId) Then
                                    Return False
                                End If
                            End If
                            If iGetHW = 1 Then
                                If iPresentWOPermission = 1 Then
                                    If Not GetEmpTimeLogForTra(CDate(CurrentProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                        Return False
                                    End If
                                Else
                                    If Not GetEmpTimeLogForTraFPHW(CDate(CurrentProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                        Return False
                                    End If
                                End If
                            Else
                                If iPresentWOPermission = 1 Then
                                    If Not GetEmpTimeLogForTraFPPWD(CDate(CurrentProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                        Return False
                                    End If
                                Else
                                    If Not GetEmpTimeLogForTraFP(CDate(CurrentProcessDate.ToString("yyyy-MM-dd")), BranchId) Then
                                        Return False
                                    End If
                                End If
                            End If
                            ' processDate is reached for a day only after that day's shift source
                            ' and time-log loader have both returned True.
                            processDate(CurrentProcessDate.Date, iPauseWorkingOnSunday)
                        End If
                        ' The date advances only on the non-throwing path, which keeps every
                        ' iteration moving toward nextDay.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("Transfer Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  CurrentProcessDate is Greater then currentdate")
                    End If
                End While
            Else
                ' This is reached only when FromDate is one or more days later than ToDate, as
                ' traced above.
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate.Date & " FromDate is Greater then ToDate")
            End If
            ' Reaching this point means every day in the range was either processed or skipped by
            ' the joining-date or TRDate bounds.
            Return True
        Catch ex As Exception
            ' A False returned by a loader leaves vErrorFlag and vErrorLog untouched in this
            ' method; only caught exceptions set them. The caller therefore cannot tell the two
            ' kinds of False apart from these fields alone.
            vErrorFlag = True
            vErrorLog = ex.Message
            ' The message names the function and employee, and the account id is passed as a
            ' string for the error record.
            objerr.GetErrorMessage("Variable Class : Function : TransferStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function

End Class
