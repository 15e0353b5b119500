' Reprocesses one employee's attendance for a date range across branches. It first closes the
' previous day's time-record pairs returned by the data helper and deducts their register entries.
' It then deducts every attendance register entry from FromDate to ToDate. Finally it walks day by
' day from FromDate, or from the transfer date, through ToDate, running the log fetch, branch
' variables, record check and processDate for each branch row of that day. Helpers share state
' through class fields such as EmpID, BranchId, CurrentProcessDate, tblDisBrID, DOJDate, TRDate,
' vErrorFlag and vErrorLog, so this call order matters.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Security.Cryptography
Imports System.Globalization
Imports System.Math
Imports ErrorHandler.ErrorHandlerClass
Imports TimeStampRC.clsMySql
Partial Public Class clsVisiblilityProcess

    Private Enum ShiftProcessMode

        TimeStamp
        Absent
        Leave
        Holiday
        WorkOff
        PresentOnHoliday
        PresentOnWorkOff
        NoShift
        Defaulter
        HalfLeave
    End Enum

#Region "clsVisiblilityProcess Variables"

#End Region

#Region "Main Process"

    ''' <summary>
    ''' Returns True only when every step for every day succeeds; a helper returning False stops the
    ''' run at once, and exceptions are caught below, logged and turned into False.
    ''' </summary>
    Public Function ReStartMultiDevice(ByVal EmployeeID As ULong, ByVal FromDate As Date, ByVal ToDate As Date, ByVal vBranchId As Integer) As Boolean
        Try
            ReProFlag = 1
            BranchId = vBranchId

            Dim DefaultDate As DateTime = DateTime.Parse("1/1/1900", System.Globalization.CultureInfo.InvariantCulture)
            Dim AttDate As Date
            EmpID = EmployeeID

            ' A zero count is ambiguous, so it is treated as a failure only when the helper's
            ' ErrorFlag is set; the same check recurs for the register id and both approval
            ' statuses.
            IGNORE_COUNT = objFenrotoDataHalper.GetIgnoreCount()
            If IGNORE_COUNT = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            '' Change Status Of All Time Record IN Previous Date which is Not a Current Shift of that Date
            Dim tblTRL As DataTable
            ' The window runs from the day before FromDate to FromDate. Pairs of the previous day
            ' whose out is miss-punched (beyond the visibility hours) are closed first.
            tblTRL = objFenrotoDataHalper.GetTRCurrentTSInPrevious(EmpID, CDate(FromDate.AddDays(-1).ToString("yyyy-MM-dd")), CDate(FromDate.ToString("yyyy-MM-dd")), vBranchId)

            ' Nothing signals a failed query, unlike an empty table, which simply skips the loop.
            If tblTRL Is Nothing Then
                Throw New Exception(objFenrotoDataHalper.ErrorLog)
            End If

            If tblTRL.Rows.Count > 0 Then
                For Each objRow As DataRow In tblTRL.Rows
                    Dim TRId As Int32 = Convert.ToInt32(objRow("TRId"))
                    Dim AttRegId As Int32 = Convert.ToInt32(objRow("AttRegId"))
                    ' The round trip through a "yyyy-MM-dd" string drops the time part, so the
                    ' register date passed on is midnight of the attendance day.
                    Dim TRAttDate As Date = Convert.ToDateTime(objRow("AttDate")).ToString("yyyy-MM-dd")
                    Dim InTime As DateTime = Convert.ToDateTime(objRow("InTime")).ToString("yyyy-MM-dd HH:mm:ss")
                    Dim OutTime As DateTime = Convert.ToDateTime(objRow("OutTime")).ToString("yyyy-MM-dd HH:mm:ss")

                    ' The out time must be updated before the entry is deducted; a False result is
                    ' raised as an exception with the helper's log.
                    Dim FlgHLD As Boolean = objFenrotoDataHalper.UpdateTrOutTime(TRId, AttRegId, TRAttDate.ToString("yyyy-MM-dd"))
                    If FlgHLD = False Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If

                    ' An AttRegId of 0 means no register row is linked, so nothing is deducted;
                    ' deduction uses the previous day and an empty mode, whereas the range loop
                    ' passes "NewPair".
                    If AttRegId <> 0 Then

                        If DeductAllEntry(EmpID, AttRegId, vBranchId, CDate(FromDate.AddDays(-1).ToString("yyyy-MM-dd")), "") = False Then
                            Return False
                        End If
                    End If
                Next
            End If

            '' Delete Entry if any Exit at on attendance Date between FromDate - Todate
            AttDate = FromDate.Date
            ' Inclusive of ToDate: FromDate 3 Mar and ToDate 5 Mar deduct entries for 3, 4 and 5
            ' Mar.
            While (AttDate.Date <= ToDate.Date)
                Dim intAttendanceRegId As Integer = objFenrotoDataHalper.GetAttendanceRegId(EmpID, CDate(AttDate.ToString("yyyy-MM-dd")), vBranchId)
                If intAttendanceRegId = 0 Then
                    If objFenrotoDataHalper.ErrorFlag Then
                        Throw New Exception(objFenrotoDataHalper.ErrorLog)
                    End If
                End If

                If intAttendanceRegId <> 0 Then
                    If DeductAllEntry(EmpID, intAttendanceRegId, vBranchId, CDate(AttDate.ToString("yyyy-MM-dd")), "NewPair") = False Then
                        Return False
                    End If
                End If
                AttDate = AttDate.AddDays(1).Date
            End While
            '' =================================================================================

            LastDownloadedTimeStamp = (ToDate.ToString("yyyy-MM-dd"))
            ' Both stamps are stored as date-only strings before the day loop reads the class
            ' state.
            LastProcessTimeStamp = FromDate.ToString("yyyy-MM-dd")

            ' The two approval statuses pick which time-log fetch runs for every branch and day
            ' below; any value other than 1 counts as not approved.
            Dim Whpapprove As Integer = objFenrotoDataHalper.GetPWDapproveStatus(EmployeeID)
            If Whpapprove = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            Dim hwapprove As Integer = objFenrotoDataHalper.GetHWapproveStatus(EmployeeID)
            If hwapprove = 0 Then
                If objFenrotoDataHalper.ErrorFlag Then
                    Throw New Exception(objFenrotoDataHalper.ErrorLog)
                End If
            End If

            ''Get Employee Join Date
            If (GetEmpDOJ(EmpID) = False) Then
                Return False
            End If

            ' Processing starts at FromDate unless a transfer date was found.
            CurrentProcessDate = FromDate.ToString("yyyy-MM-dd")

            ''Get Transfer date 
            If (GetEmpTransferDetails(EmpID, BranchId, FromDate, ToDate) = False) Then
                Return False
            End If
            ' 1900-01-01 is the "no transfer" value, so only a real transfer date moves the start.
            If TRDate.ToString("yyyy-MM-dd") <> "1900-01-01" Then
                CurrentProcessDate = TRDate
            End If

            ' LastProcDate is the day after ToDate, so the loop stops on equality: FromDate 3 Mar,
            ' ToDate 5 Mar gives LastProcDate 6 Mar and processes 3, 4 and 5 Mar.
            Dim LastProcDate As DateTime = ToDate.Date.AddDays(1)

            ' This guard keeps a start past LastProcDate out of the equality loop, which advances
            ' one day at a time.
            If CurrentProcessDate.Date <= LastProcDate.Date Then
                While CurrentProcessDate.Date.Equals(LastProcDate.Date) = False
                    ' The branch rows iterated below come from tblDisBrID for the current day.
                    If GetUniqueBrIDTS(CurrentProcessDate.Date) = False Then
                        Return False
                    End If

                    ''Change brunch ID Which have no TS in TimeRecord and TimeLog Today

                    If CurrentProcessDate.Date <= Now.Date Then
                        If CurrentProcessDate.Date >= DOJDate.Date Then
                            For Each drr As DataRow In tblDisBrID.Rows
                                Dim BranchIdBrTS As Int32
                                BranchIdBrTS = Convert.ToInt32(drr("BranchId"))
                                ' The shared BranchId field is overwritten for each branch, so
                                ' after the loop it holds the last branch processed rather than
                                ' vBranchId.
                                BranchId = BranchIdBrTS
                                ''Get Id for delete process --- case When no TS in Timelog but have some update timerecords 
                                getProcessedRecords(CurrentProcessDate.Date)
                                ''Get Last record from Timelog if vTimeIntervalChecked is true to false
                                Dim lastrecordTS As DateTime
                                lastrecordTS = GetEmpLastTimeRecord(EmpID, CurrentProcessDate.Date)
                                ' 1900-01-01 00:00:00 means no earlier record was found; it is an
                                ' error only if vErrorFlag was set.
                                If lastrecordTS.ToString("yyyy-MM-dd HH:mm:ss") = "1900-01-01 00:00:00" Then
                                    If vErrorFlag Then
                                        Throw New Exception(vErrorLog)
                                    End If
                                End If

                                ' Both approvals use GetEmpTimeLogForLastTR, only HW uses the FPHW
                                ' variant, only PWD uses the FPPWD variant, and neither uses
                                ' GetEmpTimeLogForLastTRFP.
                                If hwapprove = 1 AndAlso Whpapprove = 1 Then
                                    ''Get Emplog if vTimeIntervalChecked is true to false
                                    If GetEmpTimeLogForLastTR(lastrecordTS, BranchIdBrTS) = False Then
                                        Return False
                                    End If
                                ElseIf hwapprove = 1 AndAlso Whpapprove <> 1 Then
                                    ''Get Emplog if vTimeIntervalChecked is true to false
                                    If GetEmpTimeLogForLastTRFPHW(lastrecordTS, BranchIdBrTS) = False Then
                                        Return False
                                    End If
                                Else
                                    If Whpapprove = 1 Then
                                        ''Get Emplog if vTimeIntervalChecked is true to false
                                        If GetEmpTimeLogForLastTRFPPWD(lastrecordTS, BranchIdBrTS) = False Then
                                            Return False
                                        End If
                                    Else
                                        If GetEmpTimeLogForLastTRFP(lastrecordTS, BranchIdBrTS) = False Then
                                            Return False
                                        End If
                                    End If
                                End If
                                ' Branch settings are loaded after the log fetch and before the
                                ' record check and processDate that follow.
                                If GetVariableByBranch(BranchIdBrTS) = False Then
                                    Return False
                                End If

                                ''Checking TimeRecord Data existence and Deleting Records 
                                If CheckTimeRecord(EmpID, CurrentProcessDate.Date, BranchIdBrTS) = False Then
                                    Return False
                                End If

                                ''Checking Ignoring Employee
                                processDate(CurrentProcessDate.Date)
                            Next
                        End If
                        ' The date advances only on this path; the Else branch throws instead, so
                        ' the loop cannot spin on a future date.
                        CurrentProcessDate = CurrentProcessDate.Date.AddDays(1)
                    Else
                        Throw New Exception("ReStartMultiDevice Main Process :- EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & "  LastProcessTimeStamp is Greater then currentdate")
                    End If
                End While
            Else
                ' Reached when the transfer date lies beyond the day after ToDate.
                Throw New Exception("EmpId :" & EmpID & " From Date: " & CurrentProcessDate.Date & " ToDate: " & LastProcDate.Date & " CurrentProcessDate is Greater then Lastprocdate")
            End If

            Return True
        Catch ex As Exception
            ' Errors are recorded in the shared fields, logged with the account id and reported as
            ' False, so callers see no exception.
            vErrorFlag = True
            vErrorLog = ex.Message
            objerr.GetErrorMessage("clsVisiblilityProcess : Function : ReStartMultiDevice :-EmployeeId='" & EmpID & "' Error :" & ex.Message, Convert.ToString(vAccountId))
            Return False
        End Try
    End Function


#End Region

End Class
