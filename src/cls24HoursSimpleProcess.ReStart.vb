' Re-runs attendance processing for one employee over a date range through three entry points.
' They share class fields such as EmpID, BranchId, CurrentProcessDate, IGNORE_COUNT and the two
' timestamps, rather than passing state as arguments. Each entry point loads employee and branch
' flags from objFenrotoDataHalper, then moves CurrentProcessDate forward one day at a time through
' ToDate inclusive. For each day it calls getProcessedRecords, one of four GetEmpTimeLog variants,
' CheckTimeRecord and processDate, in that relative order. ReStart also reworks the day before
' FromDate and filters extra branches, LeaveStart handles every listed branch, and TransferStart
' handles one branch. Exceptions are logged through objerr and returned as False.
Imports ErrorHandler
Imports System.Globalization

Partial Public Class cls24HoursSimpleProcess

    ''' <summary>
    ''' Rebuilds attendance for EmployeeID from FromDate to ToDate in three stages. First it resets
    ''' records of the day before FromDate and recalculates that day's deductions. Next it re-runs
    ''' DeductAllEntry with "NewPair" for each day in the range. Last it runs the full per-day,
    ''' per-branch processing from FromDate, or from TRDate when one is set. It returns True only if
    ''' every stage completes.
    ''' </summary>
    Public Function ReStart(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ' ReStart sets ReProFlag and LeaveStart sets LProFlag, while TransferStart sets
            ' neither, so code reading these fields can tell which entry point is running.
            ReProFlag = 1
            BranchId = vBranchId
            Dim vFromDate As Date = DateTime.Parse("1/1/1900", CultureInfo.InvariantCulture)
            EmpID = EmployeeID
            ' The result is used only as the argument to GetTimeZoneTime. A zero result counts as
            ' a failure only when the helper's ErrorFlag is set, because zero is also a valid
            ' value.
            Dim MultiBranchWOSFlag As Integer = objFenrotoDataHalper.GetTimezoneByBranchId(vBranchId)
            If MultiBranchWOSFlag = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' If the helper yields the 1900 sentinel date, the branch time is unknown and the
            ' machine's local clock is used instead.
            Dim vCurTimeUse = GetTimeZoneTime(MultiBranchWOSFlag)
            If vCurTimeUse.ToString("yyyy-MM-dd") = "1900-01-01" Then
                vCurTimeUse = DateTime.Now
            End If

            ' This extends the range by one day, but never past the branch's current date. If
            ' ToDate is yesterday it becomes today. If ToDate is today, tomorrow is greater than
            ' today, so it goes back to today. A future ToDate keeps its value and later reaches
            ' the exception in the main loop.
            ToDate = ToDate.AddDays(1)
            If (ToDate.Date > vCurTimeUse.Date) Then
                ToDate = ToDate.AddDays(-1)
            End If

            ' IGNORE_COUNT is a shared field set here for the methods called later. The same rule
            ' applies: zero is an error only when ErrorFlag is set.
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' The result is passed unchanged to every processDate call below, even when a row of
            ' tblDisBrID names another branch.
            Dim MultiBranchWOSFlag1 As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If MultiBranchWOSFlag1 = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' These are time records of the day before FromDate whose out time is miss-punched: on
            ' FromDate, beyond the branch's visibility hours. Their out time is reset and that
            ' earlier day's deductions are recalculated; night pairs within those hours stay whole.
            Dim TblCurTSinPrevious As DataTable = objFenrotoDataHalper.GetTRCurrentTSInPrevious(EmpID, FromDate.AddDays(-1).ToString("yyyy-MM-dd"), FromDate.ToString("yyyy-MM-dd"), vBranchId)
            ' The helper returns Nothing on failure, and its ErrorLog becomes the exception
            ' message.
            If TblCurTSinPrevious Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Else

                ' When the previous day has manual attendance for this employee, its records are
                ' left exactly as they are.
                If TblCurTSinPrevious.Rows.Count > 0 Then
                    Dim CheckEmployeeManualAtt As DataTable = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, FromDate.AddDays(-1).ToString("yyyy-MM-dd"))
                    If (CheckEmployeeManualAtt Is Nothing) Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    If CheckEmployeeManualAtt.Rows.Count = 0 Then
                        For Each ctr As DataRow In TblCurTSinPrevious.Rows
                            Dim TRId = Convert.ToInt32(ctr("TRId"))
                            Dim AttRegId As Integer = Convert.ToInt32(ctr("AttRegId"))
                            ' Each value is formatted to text and then converted back to Date
                            ' through VB's implicit conversion. Only the date part of AttDate
                            ' survives the conversion.
                            Dim AttDate As Date = Convert.ToDateTime(ctr("AttDate")).ToString("yyyy-MM-dd")
                            Dim InT As DateTime = Convert.ToDateTime(ctr("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                            Dim OutT As DateTime = Convert.ToDateTime(ctr("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")

                            ' The record's own AttDate goes to UpdateTrOutTime, but the deduction
                            ' below always uses FromDate minus one day.
                            Dim ret As Boolean = objFenrotoDataHalper.UpdateTrOutTime(TRId, AttRegId, AttDate.ToString("yyyy-MM-dd"))

                            If ret = False Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                            ' A zero AttRegId means no attendance register entry is linked, so no
                            ' deduction is recalculated for that record.
                            If AttRegId <> 0 Then
                                Dim vDeduct As Boolean = DeductAllEntry(EmpID, AttRegId, vBranchId, FromDate.AddDays(-1).ToString("yyyy-MM-dd"), "")
                                If vDeduct = False Then
                                    ' A failed deduction returns False at once without the catch
                                    ' block, so vErrorFlag and vErrorLog are not set by this
                                    ' method on this path.
                                    Return False
                                End If
                            End If

                        Next
                    End If
                End If

            End If

            ' This is a second pass over the previous day, using a different query for the same
            ' two-day window and branch. Its rows are handled by UpdateTMRecStatusRemark instead
            ' of the out-time update.
            Dim TblCurTSinOutPrevious As DataTable = objFenrotoDataHalper.GetTRCurrentTSInOutPreviousDate(EmpID, FromDate.AddDays(-1).ToString("yyyy-MM-dd"), FromDate.ToString("yyyy-MM-dd"), vBranchId)
            If TblCurTSinOutPrevious Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            Else

                If TblCurTSinOutPrevious.Rows.Count > 0 Then
                    ' The manual-attendance check is repeated for the previous day because this
                    ' block does not depend on the first one having run.
                    Dim CheckEmployeeManualAtt As DataTable = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, FromDate.AddDays(-1).ToString("yyyy-MM-dd"))
                    If (CheckEmployeeManualAtt Is Nothing) Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                    If CheckEmployeeManualAtt.Rows.Count = 0 Then
                        For Each ctr As DataRow In TblCurTSinOutPrevious.Rows
                            Dim TRId = Convert.ToInt32(ctr("TRId"))
                            Dim AttRegId As Integer = Convert.ToInt32(ctr("AttRegId"))
                            Dim AttDate As Date = Convert.ToDateTime(ctr("AttDate")).ToString("yyyy-MM-dd")
                            Dim InT As DateTime = Convert.ToDateTime(ctr("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                            Dim OutT As DateTime = Convert.ToDateTime(ctr("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")

                            ' Every matching row gets the same arguments: 1, 0 and an empty
                            ' remark.
                            Dim ret As Boolean = objFenrotoDataHalper.UpdateTMRecStatusRemark(TRId, 1, 0, "")
                            If ret = False Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                            If AttRegId <> 0 Then
                                Dim vDeduct As Boolean = DeductAllEntry(EmpID, AttRegId, vBranchId, FromDate.AddDays(-1).ToString("yyyy-MM-dd"), "")
                                If vDeduct = False Then
                                    Return False
                                End If
                            End If

                        Next
                    End If
                End If

            End If


            ' Steps from FromDate through the adjusted ToDate inclusive, because the condition is
            ' less than ToDate plus one. For example, FromDate = D and ToDate = D+2 visits D, D+1
            ' and D+2.
            Dim nextTSDate As Date = FromDate.Date
            While nextTSDate.Date < ToDate.AddDays(1).Date
                Dim CheckEmployeeManualAtt As DataTable = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, nextTSDate.ToString("yyyy-MM-dd"))
                If (CheckEmployeeManualAtt Is Nothing) Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
                If CheckEmployeeManualAtt.Rows.Count = 0 Then
                    Dim AttrID As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, nextTSDate.ToString("yyyy-MM-dd"), vBranchId)
                    ' Zero can mean either no register entry for the day or a helper failure, so
                    ' ErrorFlag decides which one applies.
                    If AttrID = 0 Then
                        If objFenrotoDataHalper.ErrorFlag = True Then
                            Throw New Exception(objFenrotoDataHalper.ErrorLog)
                        End If
                    End If
                    If AttrID <> 0 Then
                        ' The loop below reads tblDisBrID as it stands after this call for the
                        ' same date. Each listed branch then gets its own DeductAllEntry call.
                        Dim vUniqBrID As Boolean = GetUniqueBrIDTS(nextTSDate.Date)
                        If vUniqBrID = False Then
                            Return False
                        End If
                        For Each row As DataRow In tblDisBrID.Rows
                            Dim vRowBranchId As Integer = Convert.ToInt32(row("BranchId"))
                            ' The "NewPair" argument separates this call from the empty-string
                            ' calls that handle the previous day above.
                            Dim vDeduct As Boolean = DeductAllEntry(EmpID, AttrID, vRowBranchId, nextTSDate.ToString("yyyy-MM-dd"), "NewPair")
                            If vDeduct = False Then
                                Return False
                            End If
                        Next

                    End If
                End If
                ' The date is advanced whether or not the day was skipped for manual attendance,
                ' so the loop always ends.
                nextTSDate = nextTSDate.AddDays(1).Date
            End While

            ' These are set only after both preparation passes. LastDownloadedTimeStamp holds the
            ' adjusted ToDate, and both values are assigned as yyyy-MM-dd text.
            LastDownloadedTimeStamp = ToDate.ToString("yyyy-MM-dd")
            LastProcessTimeStamp = FromDate.ToString("yyyy-MM-dd")

            ' The status is read once per call and, together with vFirstIsHW, picks the time-log
            ' variant for every day in the loop.
            Dim PWDapproveStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWDapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim vFirstIsHW As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If vFirstIsHW = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' DOJDate is read in the loop after this call, and days before it are skipped without
            ' processing.
            Dim vDOJ As Boolean = GetEmpDOJ(EmpID)
            If vDOJ = False Then
                Return False
            End If

            ' The loop below reads tblEmpMultiBranch after this call to decide which extra
            ' branches may be processed.
            Dim vAuxBr As Boolean = GetEmpAuxBranchDetails(EmpID)
            If vAuxBr = False Then
                Return False
            End If
            ' With no multi-branch rows, the requested branch is added to tblDisBrID so that a
            ' branch list exists before the loop.
            If tblEmpMultiBranch.Rows.Count = 0 Then
                tblDisBrID.Rows.Add(vBranchId)
            End If
            ' CurrentProcessDate is assigned as text, and VB converts that text to a Date.
            CurrentProcessDate = FromDate.ToString("yyyy-MM-dd")
            Dim vTr As Boolean = GetEmpTransferDetails(EmpID, BranchId, FromDate, ToDate)
            If vTr = False Then
                Return False
            End If
            ' A transfer date other than the 1900 sentinel replaces FromDate as the start of the
            ' main loop. Days from FromDate up to TRDate therefore get only the DeductAllEntry
            ' pass above.
            If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                CurrentProcessDate = TRDate
            End If
            ' The guard is needed because the loop only stops on equality. Since the date rises by
            ' one day each pass, a start at or before ToDate plus one always reaches it. A later
            ' start would never reach it, so it throws instead.
            If CurrentProcessDate.Date <= ToDate.Date.AddDays(1).Date Then
                While (CurrentProcessDate.Date <> ToDate.Date.AddDays(1).Date)
                    ' This is called every day, before the branch loop, and the loop then reads
                    ' tblDisBrID for that date.
                    Dim vUniqBrID As Boolean = GetUniqueBrIDTS(CurrentProcessDate.Date)
                    If vUniqBrID = False Then
                        Return False
                    End If
                    ' This compares against the machine's local date, while the range was trimmed
                    ' by the branch time-zone date. The two can differ by one day near midnight.
                    If CurrentProcessDate.Date <= Now.Date Then
                        If CurrentProcessDate.Date >= DOJDate.Date Then
                            Dim CheckEmployeeManualAtt As DataTable = objFenrotoDataHalper.CheckEmployeeManualAtt(EmployeeID, CurrentProcessDate.ToString("yyyy-MM-dd"))
                            If (CheckEmployeeManualAtt Is Nothing) Then
                                Throw New Exception(objFenrotoDataHalper.ErrorLog)
                            End If
                            If CheckEmployeeManualAtt.Rows.Count = 0 Then
                                For Each row As DataRow In tblDisBrID.Rows
                                    Dim vRowBranchId As Integer = Convert.ToInt32(row("BranchId"))
                                    ' The requested branch is always processed. Another branch is
                                    ' processed only if tblEmpMultiBranch has a row for this
                                    ' employee and branch that meets one of three conditions. The
                                    ' row's ToDate can be the 1900 value, the 2100 value, or a
                                    ' date earlier than the day being processed. Otherwise the
                                    ' branch is skipped for that day.
                                    If (vBranchId <> vRowBranchId) Then
                                        ' These filters use DataTable.Select expression syntax,
                                        ' with the values quoted as text and compared against the
                                        ' column types.
                                        Dim row1900 = tblEmpMultiBranch.Select("EmpId='" & EmpID & "' And BranchId='" & vRowBranchId & "' And ToDate='1900-01-01 00:00:00'")
                                        If row1900.Length = 0 Then
                                            Dim row2100 = tblEmpMultiBranch.Select("EmpId='" & EmpID & "' And BranchId='" & vRowBranchId & "' And ToDate='2100-01-01 00:00:00'")
                                            If row2100.Length = 0 Then
                                                Dim rowEnded = tblEmpMultiBranch.Select("EmpId='" & EmpID & "' And BranchId='" & vRowBranchId & "' And ToDate<'" & CurrentProcessDate.ToString("yyyy-MM-dd") & "'")
                                                If rowEnded.Length = 0 Then
                                                    Continue For
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' BranchId is a shared field reassigned for each branch row.
                                    ' After the loop it keeps the last branch processed, not the
                                    ' requested one.
                                    BranchId = vRowBranchId
                                    getProcessedRecords(CurrentProcessDate.Date)
                                    ' Deduction hours are recalculated before the time logs are
                                    ' rebuilt, and a failure stops the whole run.
                                    Dim vDeduct As Boolean = objDeduHour.DeductDayCalculation(EmpID, CurrentProcessDate.Date)
                                    If vDeduct = False Then
                                        Return False
                                    End If
                                    ' The two flags pick one of four variants. HW 1 with PWD 1
                                    ' calls GetEmpTimeLogForTra, and HW 1 alone calls the FPHW
                                    ' variant. PWD 1 alone calls the FPPWD variant, and neither
                                    ' flag calls the FP variant. Only the value 1 counts as set.
                                    If vFirstIsHW = 1 Then
                                        If PWDapproveStatus = 1 Then
                                            Dim vTimeLogTra As Boolean = GetEmpTimeLogForTra(CurrentProcessDate.ToString("yyyy-MM-dd"), vRowBranchId)
                                            If vTimeLogTra = False Then
                                                Return False
                                            End If
                                        Else
                                            Dim vTimeLogTra As Boolean = GetEmpTimeLogForTraFPHW(CurrentProcessDate.ToString("yyyy-MM-dd"), vRowBranchId)
                                            If vTimeLogTra = False Then
                                                Return False
                                            End If
                                        End If
                                    Else
                                        If PWDapproveStatus = 1 Then
                                            Dim vTimeLogTra As Boolean = GetEmpTimeLogForTraFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd"), vRowBranchId)
                                            If vTimeLogTra = False Then
                                                Return False
                                            End If
                                        Else
                                            Dim vTimeLogTra As Boolean = GetEmpTimeLogForTraFP(CurrentProcessDate.ToString("yyyy-MM-dd"), vRowBranchId)
                                            If vTimeLogTra = False Then
                                                Return False
                                            End If
                                        End If
                                    End If

                                    ' For account 232, branch variables are always loaded for the
                                    ' requested branch. For any other account they are loaded for
                                    ' the branch of the current row.
                                    If vAccountId = 232 Then
                                        If GetVariableByBranch(vBranchId) = False Then
                                            Return False
                                        End If
                                    Else
                                        If GetVariableByBranch(vRowBranchId) = False Then
                                            Return False
                                        End If
                                    End If

                                    ' CheckTimeRecord runs after the time logs and branch
                                    ' variables are loaded, and just before processDate uses them.
                                    Dim vChkRec As Boolean = CheckTimeRecord(EmpID, CurrentProcessDate.Date, vRowBranchId)
                                    If vChkRec = False Then
                                        Return False
                                    End If

                                    ' processDate returns nothing that is checked here, so the
                                    ' branch loop continues whatever it did.
                                    processDate(CurrentProcessDate.Date, MultiBranchWOSFlag1)
                                Next

                            End If
                        End If
                        ' The day advances only after a day not in the future, including days
                        ' skipped for the join date or manual attendance.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        ' A future day aborts the run after all earlier days were already
                        ' processed and saved by the calls above, so the work is partly done.
                        Throw New Exception("Restart Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                End While
            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate.Date.AddDays(1).Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If
            Return True
        Catch ex As Exception
            ' Only exceptions reach this block. The early Return False paths leave vErrorFlag and
            ' vErrorLog as they were.
            vErrorFlag = True
            vErrorLog = ex.Message
            ' EmpID is used here instead of the parameter, so if the failure happens before EmpID
            ' is assigned, the log shows the previous employee's ID.
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : ReStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reprocesses FromDate through ToDate for every branch that GetUniqueBrIDTS lists each day. It
    ''' does no time-zone trimming, previous-day repair, manual-attendance checks or transfer-date
    ''' shift. ToDate is used as given.
    ''' </summary>
    Public Function LeaveStart(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        Try
            LProFlag = 1
            BranchId = vBranchId
            Dim vFromDate As Date = DateTime.Parse("1/1/1900", CultureInfo.InvariantCulture)
            EmpID = EmployeeID
            ' IGNORE_COUNT and the branch flag are loaded the same way as in ReStart, where zero
            ' is an error only when ErrorFlag is set.
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim MultiBranchWOSFlag1 As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If MultiBranchWOSFlag1 = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' These are set before the loop, and LastProcessTimeStamp is FromDate as text.
            ' LeaveStart starts from CurrentProcessDate, which is set separately from the same
            ' FromDate.
            LastDownloadedTimeStamp = ToDate.ToString("yyyy-MM-dd")
            LastProcessTimeStamp = FromDate.ToString("yyyy-MM-dd")

            CurrentProcessDate = FromDate.ToString("yyyy-MM-dd")
            Dim vDOJ As Boolean = GetEmpDOJ(EmpID)
            If vDOJ = False Then
                Return False
            End If

            Dim PWDapproveStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWDapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim vFirstIsHW As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If vFirstIsHW = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' Do Until stops on equality, so this guard keeps the loop from running forever when
            ' the start is after ToDate plus one. For example, FromDate = D and ToDate = D
            ' processes only D.
            If CurrentProcessDate.Date <= ToDate.Date.AddDays(1).Date Then
                Do Until CurrentProcessDate.Date = ToDate.Date.AddDays(1).Date
                    Dim vUniqBrID As Boolean = GetUniqueBrIDTS(CurrentProcessDate.Date)
                    If vUniqBrID = False Then
                        Return False
                    End If
                    If CurrentProcessDate.Date <= Now.Date Then
                        If CurrentProcessDate.Date >= DOJDate.Date Then
                            ' Every branch in tblDisBrID is processed, with no tblEmpMultiBranch
                            ' filtering and no account special case.
                            For Each row As DataRow In tblDisBrID.Rows
                                Dim vRowBranchId As Integer = Convert.ToInt32(row("BranchId"))
                                BranchId = vRowBranchId
                                getProcessedRecords(CurrentProcessDate.Date)
                                Dim vDeduct As Boolean = objDeduHour.DeductDayCalculation(EmpID, CurrentProcessDate.Date)
                                If vDeduct = False Then
                                    Return False
                                End If
                                ' Unlike ReStart, branch variables are loaded before the time-log
                                ' variant runs, always for the current row's branch.
                                Dim vGetVB As Boolean = GetVariableByBranch(vRowBranchId)
                                If vGetVB = False Then
                                    Return False
                                End If

                                If vFirstIsHW = 1 Then
                                    If PWDapproveStatus = 1 Then
                                        Dim vTimeLogTra As Boolean = GetEmpTimeLogForTra(CurrentProcessDate.ToString("yyyy-MM-dd"), vRowBranchId)
                                        If vTimeLogTra = False Then
                                            Return False
                                        End If
                                    Else
                                        Dim vTimeLogTra As Boolean = GetEmpTimeLogForTraFPHW(CurrentProcessDate.ToString("yyyy-MM-dd"), vRowBranchId)
                                        If vTimeLogTra = False Then
                                            Return False
                                        End If

                                    End If
                                Else
                                    If PWDapproveStatus = 1 Then
                                        Dim vTimeLogTra As Boolean = GetEmpTimeLogForTraFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd"), vRowBranchId)
                                        If vTimeLogTra = False Then
                                            Return False
                                        End If
                                    Else
                                        Dim vTimeLogTra As Boolean = GetEmpTimeLogForTraFP(CurrentProcessDate.ToString("yyyy-MM-dd"), vRowBranchId)
                                        If vTimeLogTra = False Then
                                            Return False
                                        End If
                                    End If
                                End If
                                Dim vChkRec As Boolean = CheckTimeRecord(EmpID, CurrentProcessDate.Date, vRowBranchId)
                                If vChkRec = False Then
                                    Return False
                                End If

                                processDate(CurrentProcessDate.Date, MultiBranchWOSFlag1)

                            Next
                        End If
                        ' The same day-advance and future-date rules apply as in ReStart: a future
                        ' day throws after earlier days have been processed.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("Leave Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                Loop
            Else
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate.Date.AddDays(1).Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If
            Return True
        Catch ex As Exception
            vErrorFlag = True
            vErrorLog = ex.Message
            ' Failures are reported the same way as in ReStart, with the function name in the
            ' logged message.
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : LeaveStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reprocesses one employee on a single branch, from FromDate through ToDate, after transfer
    ''' details are loaded. Branch variables are loaded once up front rather than per day. No branch
    ''' list, deduction-day calculation or manual-attendance check is involved.
    ''' </summary>
    Public Function TransferStart(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        Try
            BranchId = vBranchId
            Dim vFromDate As Date = DateTime.Parse("1/1/1900", CultureInfo.InvariantCulture)
            EmpID = EmployeeID
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim MultiBranchWOSFlag1 As Integer = objFenrotoDataHalper.GetBranchPWOSFlag(vBranchId)
            If MultiBranchWOSFlag1 = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            LastDownloadedTimeStamp = ToDate.ToString("yyyy-MM-dd")
            LastProcessTimeStamp = FromDate.ToString("yyyy-MM-dd")
            ' Branch variables are loaded once, for the requested branch, before the transfer
            ' details are read, and they are not reloaded inside the loop.
            Dim vGetVB As Boolean = GetVariableByBranch(BranchId)
            If vGetVB = False Then
                Return False
            End If

            Dim vDOJ As Boolean = GetEmpDOJ(EmpID)
            If vDOJ = False Then
                Return False
            End If

            Dim PWDapproveStatus As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If PWDapproveStatus = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim vFirstIsHW As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If vFirstIsHW = 0 Then
                If objFenrotoDataHalper.ErrorFlag = True Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ' Every call below uses the shared BranchId as it stands after this call, not the
            ' vBranchId argument.
            Dim vTr As Boolean = GetEmpTransferDetails(EmpID, BranchId, FromDate, ToDate)
            If vTr = False Then
                Return False
            End If

            ' LastProcessTimeStamp was just set from FromDate, so the loop starts at FromDate. It
            ' ignores TRDate, which ReStart would use instead.
            CurrentProcessDate = LastProcessTimeStamp.Date
            ' The guard keeps the equality-terminated Do Until from running past ToDate plus one
            ' when the start is later.
            If (CurrentProcessDate.Date <= ToDate.Date.AddDays(1).Date) Then
                Do Until CurrentProcessDate.Date = ToDate.Date.AddDays(1).Date
                    If (CurrentProcessDate.Date <= Now.Date) Then
                        If CurrentProcessDate.Date >= DOJDate.Date Then
                            ' Only BranchId is processed, because this method never calls
                            ' GetUniqueBrIDTS or reads tblDisBrID.
                            getProcessedRecords(CurrentProcessDate.Date)
                            ' The two flags pick the time-log variant by the same four-way mapping
                            ' as ReStart.
                            If vFirstIsHW = 1 Then
                                If PWDapproveStatus = 1 Then
                                    Dim vTimeLogTra As Boolean = GetEmpTimeLogForTra(CurrentProcessDate.ToString("yyyy-MM-dd"), BranchId)
                                    If vTimeLogTra = False Then
                                        Return False
                                    End If
                                Else
                                    Dim vTimeLogTra As Boolean = GetEmpTimeLogForTraFPHW(CurrentProcessDate.ToString("yyyy-MM-dd"), BranchId)
                                    If vTimeLogTra = False Then
                                        Return False
                                    End If
                                End If
                            Else
                                If PWDapproveStatus = 1 Then
                                    Dim vTimeLogTra As Boolean = GetEmpTimeLogForTraFPPWD(CurrentProcessDate.ToString("yyyy-MM-dd"), BranchId)
                                    If vTimeLogTra = False Then
                                        Return False
                                    End If
                                Else
                                    Dim vTimeLogTra As Boolean = GetEmpTimeLogForTraFP(CurrentProcessDate.ToString("yyyy-MM-dd"), BranchId)
                                    If vTimeLogTra = False Then
                                        Return False
                                    End If
                                End If
                            End If

                            Dim vChkRec As Boolean = CheckTimeRecord(EmpID, CurrentProcessDate.Date, BranchId)
                            If vChkRec = False Then
                                Return False
                            End If
                            processDate(CurrentProcessDate.Date, MultiBranchWOSFlag1)
                        End If
                        ' The day advances only when it is not in the future. A future day throws,
                        ' but days already processed stay processed.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("Transfer Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  CurrentProcessDate is Greater then currentdate")
                    End If
                Loop
            Else
                ' This message reports ToDate itself, while the check compares against ToDate plus
                ' one.
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & ToDate.Date & " FromDate is Greater then ToDate")
            End If

            Return True
        Catch ex As Exception
            ' Only exceptions reach this block. The Return False paths above leave the error
            ' fields untouched by this method.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("cls24HoursSimpleProcess : Function : TransferStart :-EmployeeId='" & EmpID & "' Error :" & ex.Message, vAccountId)
            Return False
        End Try
    End Function

End Class
